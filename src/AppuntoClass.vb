''' <summary>
''' Holds one note record for an employee: an ID, the owning employee's ID, two dates, the note text
''' and two flags. It is a plain data holder with no logic of its own. Each setter stores the value,
''' and the equality checks in the setters only skip assigning a value that is already held, with no
''' other effect.
''' </summary>
Public Class AppuntoClass

#Region "ENUM Funzioni"

#End Region

#Region " DICHIARAZIONE DELLE VARIABILI "


#End Region

#Region " PROPRIETA' DELL'OGGETTO "

    Private _ID As Integer
    Public Property ID() As Integer
        Get
            Return Me._ID
        End Get

        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays 0 until a caller assigns an employee.
    ''' </summary>
    Private _DipendenteID As Integer = 0
    Public Property DipendenteID() As Integer
        Get
            Return Me._DipendenteID
        End Get

        Set(ByVal Value As Integer)
            Me._DipendenteID = Value
        End Set
    End Property

    Private _DataSegnalazioneOld As Date
    Public Property DataSegnalazioneOld() As Date
        Get
            Return Me._DataSegnalazioneOld
        End Get

        Set(ByVal Value As Date)
            If Value <> Me._DataSegnalazioneOld Then
                Me._DataSegnalazioneOld = Value
            End If
        End Set
    End Property

    Private _DataSegnalazione As Date
    Public Property DataSegnalazione() As Date
        Get
            Return Me._DataSegnalazione
        End Get

        Set(ByVal Value As Date)
            If Value <> Me._DataSegnalazione Then
                Me._DataSegnalazione = Value
            End If
        End Set
    End Property

    Private _Nota As String = String.Empty
    Public Property Nota() As String
        Get
            Return Me._Nota
        End Get

        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and an empty string as equal. Assigning Nothing
            ' while the note is empty therefore keeps String.Empty, while assigning Nothing to a
            ' non-empty note stores Nothing.
            If Value <> Me._Nota Then
                Me._Nota = Value
            End If
        End Set
    End Property

    Private _DaSegnalare As Boolean = False
    ''' <summary>
    ''' Memorizza lo Stato della Segnalazione: FALSE: E' stata Segnalata, TRUE: E' ancora da Segnalare
    ''' </summary>
    Public Property DaSegnalare() As Boolean
        Get
            Return Me._DaSegnalare
        End Get

        Set(ByVal Value As Boolean)
            If Value <> Me._DaSegnalare Then
                Me._DaSegnalare = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False; nothing in this class reads the flag, it is only stored.
    ''' </summary>
    Private _Elimina As Boolean = False
    Public Property Elimina() As Boolean
        Get
            Return Me._Elimina
        End Get

        Set(ByVal Value As Boolean)
            If Value <> Me._Elimina Then
                Me._Elimina = Value
            End If
        End Set
    End Property

#End Region

End Class
