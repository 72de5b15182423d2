''' <summary>
''' Holds one employee's personal, contact and contract data as plain properties, plus two read-only
''' values computed from them: a full name and whether the employee is active on a given date. Most
''' Integer and String setters skip the write when the new value equals the stored one, while the
''' three Date setters always assign. Dates left unset stay at Date.MinValue, and IsAttivo reads
''' that value as no limit on the hire or dismissal side, so an unset date widens the active range
''' instead of narrowing it.
''' </summary>
Public Class DipendenteClass

    Private _Codice As Integer = 0
    ''' <summary>
    ''' String fields start as String.Empty. Because VB's = treats Nothing and an empty string as
    ''' equal, assigning Nothing to a still-empty field is skipped and the field stays empty, while
    ''' assigning Nothing over a non-empty value does store Nothing.
    ''' </summary>
    Private _Cognome As String = String.Empty
    Private _Nome As String = String.Empty
    Private _Squadra As String = String.Empty
    Private _Telefono As String = String.Empty
    Private _Cellulare As String = String.Empty
    Private _Email As String = String.Empty
    Private _Indirizzo As String = String.Empty
    Private _Cap As String = String.Empty
    Private _Citta As String = String.Empty
    Private _Provincia As String = String.Empty
    Private _Foto As String = String.Empty
    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, and IsAttivo compares against that same value to mean
    ''' the hire date is unset.
    ''' </summary>
    Private _DataAssunzione As Date = Nothing
    Private _DataLicenziamento As Date = Nothing
    ''' <summary>
    ''' This time-only literal also evaluates to Date.MinValue, so all three date fields start
    ''' equal.
    ''' </summary>
    Private _DataNascita As Date = #12:00:00 AM#
    Private _TipoAssunzione As Integer = 0
    Private _Matricola As String = String.Empty
    Private _Livello As String = String.Empty
    Private _Qualifica As String = String.Empty
    Private _ContrattoDescrizione As String = String.Empty
    Private _ContrattoNote As String = String.Empty

    Private _AutorizzazioneSubAppalto As String = String.Empty
    Private _GeneralitaCommittente As String = String.Empty

    Private _Note As String = String.Empty

    Property Codice As Integer
        Get
            Return _Codice
        End Get
        Set(value As Integer)
            ' An equal value returns early and the field keeps its contents; no event is raised
            ' either way, so the guard only avoids a redundant write.
            If value = _Codice Then Exit Property
            _Codice = value
        End Set
    End Property
    Property Cognome As String
        Get
            Return _Cognome
        End Get
        Set(value As String)
            If value = _Cognome Then Exit Property
            _Cognome = value
        End Set
    End Property
    Property Nome As String
        Get
            Return _Nome
        End Get
        Set(value As String)
            If value = _Nome Then Exit Property
            _Nome = value
        End Set
    End Property
    ReadOnly Property NomeCompleto As String
        Get
            ' Surname first with one space: Cognome "A" and Nome "B" give "A B". With both empty
            ' the result is a single space, and a part holding Nothing counts as empty in VB
            ' concatenation.
            Return _Cognome & " " & _Nome
        End Get
    End Property
    Property Squadra As String
        Get
            Return _Squadra
        End Get
        Set(value As String)
            If value = _Squadra Then Exit Property
            _Squadra = value
        End Set
    End Property
    Property Telefono As String
        Get
            Return _Telefono
        End Get
        Set(value As String)
            If value = _Telefono Then Exit Property
            _Telefono = value
        End Set
    End Property
    Property Cellulare As String
        Get
            Return _Cellulare
        End Get
        Set(value As String)
            If value = _Cellulare Then Exit Property
            _Cellulare = value
        End Set
    End Property
    Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            If value = _Email Then Exit Property
            _Email = value
        End Set
    End Property
    Property Indirizzo As String
        Get
            Return _Indirizzo
        End Get
        Set(value As String)
            If value = _Indirizzo Then Exit Property
            _Indirizzo = value
        End Set
    End Property
    Property Cap As String
        Get
            Return _Cap
        End Get
        Set(value As String)
            If value = _Cap Then Exit Property
            _Cap = value
        End Set
    End Property
    Property Citta As String
        Get
            Return _Citta
        End Get
        Set(value As String)
            If value = _Citta Then Exit Property
            _Citta = value
        End Set
    End Property
    Property Provincia As String
        Get
            Return _Provincia
        End Get
        Set(value As String)
            If value = _Provincia Then Exit Property
            _Provincia = value
        End Set
    End Property
    Property Foto As String
        Get
            Return _Foto
        End Get
        Set(value As String)
            If value = _Foto Then Exit Property
            _Foto = value
        End Set
    End Property
    Property DataAssunzione As Date
        Get
            Return _DataAssunzione
        End Get
        Set(value As Date)
            ' Date setters have no equality guard and accept any value, including a dismissal date
            ' earlier than the hire date.
            _DataAssunzione = value
        End Set
    End Property
    Property DataLicenziamento As Date
        Get
            Return _DataLicenziamento
        End Get
        Set(value As Date)
            _DataLicenziamento = value
        End Set
    End Property
    Property DataNascita As Date
        Get
            Return _DataNascita
        End Get
        Set(value As Date)
            _DataNascita = value
        End Set
    End Property
    Property TipoAssunzione As Integer
        Get
            Return _TipoAssunzione
        End Get
        Set(value As Integer)
            ' Any Integer is stored; 0 is the default, and nothing here checks the value against a
            ' list of hiring types.
            If value = _TipoAssunzione Then Exit Property
            _TipoAssunzione = value
        End Set
    End Property
    Property Matricola As String
        Get
            Return _Matricola
        End Get
        Set(value As String)
            If value = _Matricola Then Exit Property
            _Matricola = value
        End Set
    End Property
    Property Livello As String
        Get
            Return _Livello
        End Get
        Set(value As String)
            If value = _Livello Then Exit Property
            _Livello = value
        End Set
    End Property
    Property Qualifica As String
        Get
            Return _Qualifica
        End Get
        Set(value As String)
            If value = _Qualifica Then Exit Property
            _Qualifica = value
        End Set
    End Property
    Property ContrattoDescrizione As String
        Get
            Return _ContrattoDescrizione
        End Get
        Set(value As String)
            If value = _ContrattoDescrizione Then Exit Property
            _ContrattoDescrizione = value
        End Set
    End Property
    Property ContrattoNote As String
        Get
            Return _ContrattoNote
        End Get
        Set(value As String)
            If value = _ContrattoNote Then Exit Property
            _ContrattoNote = value
        End Set
    End Property
    Property AutorizzazioneSubAppalto As String
        Get
            Return _AutorizzazioneSubAppalto
        End Get
        Set(value As String)
            If value = _AutorizzazioneSubAppalto Then Exit Property
            _AutorizzazioneSubAppalto = value
        End Set
    End Property
    Property GeneralitaCommittente As String
        Get
            Return _GeneralitaCommittente
        End Get
        Set(value As String)
            If value = _GeneralitaCommittente Then Exit Property
            _GeneralitaCommittente = value
        End Set
    End Property
    ''' <summary>
    ''' Both bounds are inclusive and the comparison includes the time part, so a dismissal stored
    ''' at midnight ends activity before any later time on that same day.
    ''' </summary>
    ReadOnly Property IsAttivo(ByVal DataConsiderata As Date) As Boolean
        Get
            ' AndAlso binds tighter than OrElse, so this reads (hire unset or hire <= date) and
            ' (dismissal unset or dismissal >= date), or hire equals dismissal on that very day.
            ' Example: hired on day 1 and dismissed on day 31 of a month, the date day 31 gives
            ' True and the following day gives False. When hire and dismissal hold the same value,
            ' the last clause returns True at any time of that day only, and with both unset every
            ' date is active.
            If (DataAssunzione = Nothing OrElse DataAssunzione <= DataConsiderata) AndAlso (DataLicenziamento = Nothing OrElse DataLicenziamento >= DataConsiderata) OrElse DataAssunzione = DataLicenziamento AndAlso DataAssunzione.Date = DataConsiderata.Date Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Property Note As String
        Get
            Return _Note
        End Get
        Set(value As String)
            If value = _Note Then Exit Property
            _Note = value
        End Set
    End Property

End Class
