Public Class OrariConfigurazione
    ''' <summary>
    ''' Supplies PercorsoFilesDB, FastOpenXml, DescrizioniInLingua and CurrentOptions, and every
    ''' loading method uses it, so it must be assigned before any call.
    ''' </summary>
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Public ReadOnly NomeXml As String = "OrariConfigura.xml"
    ''' <summary>
    ''' Rebuilt on every Load call and keyed by Codice. A repeated code makes Dictionary.Add throw,
    ''' and so does a row coded -99 or 999999999 when the matching extra entry is requested. The
    ''' blank -1 entry is never stored here.
    ''' </summary>
    Public ReadOnly OrariConfigura_List As New Dictionary(Of Integer, OrarioConfigurazioneClass)

    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Set(ByVal value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
        Get
            Return _ConfigurazioniSoftware
        End Get
    End Property

    ''' <summary>
    ''' Path of the archive file inside the database folder; LoadTable reads it and SaveTable
    ''' overwrites it.
    ''' </summary>
    Public ReadOnly Property FileArchivio() As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property

    ''' <summary>
    ''' In-memory copy of the archive. Once it holds rows the loaders stop rereading the file, so
    ''' edits made on the table, or on rows from GetOrarioConfiguraRow, are what SaveTable writes.
    ''' </summary>
    Private _dtArchivio As New DataTable
    Public Property dtArchivio() As DataTable
        Get
            Return _dtArchivio
        End Get
        Set(ByVal value As DataTable)
            _dtArchivio = value
        End Set
    End Property

    ''' <summary>
    ''' Defines the schema on the first call only, so repeated calls never add the columns twice;
    ''' a table set to Nothing is first replaced by a new, empty one. When the file exists, the
    ''' table is passed with its path to FastOpenXml; otherwise the table stays empty.
    ''' </summary>
    Private Sub LoadTable()
        If dtArchivio Is Nothing Then dtArchivio = New DataTable
        With dtArchivio.Columns
            If .Count = 0 Then
                .Add("Codice", GetType(Integer))
                .Add("Descrizione", GetType(String))
                .Add("ColoreSfondo", GetType(String))
                .Add("ColoreTesto", GetType(String))
                .Add("HasDefault", GetType(Boolean))
                .Add("DefinisciGiorni", GetType(Boolean))
                .Add("HasResiduo", GetType(Boolean))
            End If
        End With

        If FunzioniFiles.File.TestaEsistenza(FileArchivio) Then
            Dim ListaTabelle As New List(Of DataTable)
            ListaTabelle.Add(dtArchivio)
            ConfigurazioniSoftware.FastOpenXml(ListaTabelle, FileArchivio)

            ' Flags absent from the file arrive as DBNull; filling them here lets Load use
            ' DirectCast on them. A row with Codice 0 and no HasDefault becomes True, and a row
            ' with Codice 4 becomes False.
            For Each RigaCorrente As DataRow In dtArchivio.Rows
                If RigaCorrente.Item("HasDefault") Is DBNull.Value Then
                    If DirectCast(RigaCorrente.Item("Codice"), Integer) = 0 Then
                        RigaCorrente.Item("HasDefault") = True
                    Else
                        RigaCorrente.Item("HasDefault") = False
                    End If
                End If
                If RigaCorrente.Item("DefinisciGiorni") Is DBNull.Value Then
                    RigaCorrente.Item("DefinisciGiorni") = False
                End If

                If RigaCorrente.Item("HasResiduo") Is DBNull.Value Then
                    RigaCorrente.Item("HasResiduo") = False
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Builds the list in this order: the blank -1 entry when ShowEmpty, the -99 sum entry when
    ''' ShowSumOfAll, the table rows, then the 999999999 total entry when GetOrarioTotale. The same
    ''' objects, except the blank one, are stored in OrariConfigura_List.
    ''' </summary>
    Public Function Load(Optional ByVal OrderBy As String = "", Optional ByVal OnlyWithResiduo As Boolean = False, Optional ByVal GetOrarioTotale As Boolean = False _
                         , Optional ByVal ShowEmpty As Boolean = False, Optional ByVal ShowSumOfAll As Boolean = False) As List(Of OrarioConfigurazioneClass)

        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then
            LoadTable()
        End If

        OrariConfigura_List.Clear()

        Dim _Ritorno As New List(Of OrarioConfigurazioneClass)
        If ShowEmpty = True Then
            Dim _Vuoto As New OrarioConfigurazioneClass With {.Codice = -1, .Descrizione = String.Empty}
            _Ritorno.Add(_Vuoto)
        End If

        If ShowSumOfAll Then
            Dim TuttiGliOrari As New OrarioConfigurazioneClass
            TuttiGliOrari.Codice = -99
            TuttiGliOrari.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(908)
            _Ritorno.Add(TuttiGliOrari)
            OrariConfigura_List.Add(TuttiGliOrari.Codice, TuttiGliOrari)
        End If

        ' An empty OrderBy falls back to the OrariOrdineVisualizza option. The text is handed
        ' straight to DataTable.Select as a sort expression, for example "Descrizione DESC".
        If OrderBy.Length = 0 Then
            OrderBy = ConfigurazioniSoftware.CurrentOptions.OrariOrdineVisualizza
        End If

        Dim _Filtra As String = String.Empty
        ' As a filter expression, a bare Boolean column name keeps only rows whose HasResiduo is
        ' True; the empty string keeps every row.
        If OnlyWithResiduo Then
            _Filtra = "HasResiduo"
        End If

        For Each RigaCorrente As DataRow In dtArchivio.Select(_Filtra, OrderBy)
            Dim _OrarioConfigura As New OrarioConfigurazioneClass
            ' DirectCast needs non-null values of the exact column type, which LoadTable ensures
            ' only for rows read from the file.
            _OrarioConfigura.Codice = DirectCast(RigaCorrente.Item("Codice"), Integer)
            _OrarioConfigura.Descrizione = RigaCorrente.Item("Descrizione").ToString
            _OrarioConfigura.ColoreSfondo = RigaCorrente.Item("ColoreSfondo").ToString
            _OrarioConfigura.ColoreTesto = RigaCorrente.Item("ColoreTesto").ToString
            _OrarioConfigura.HasDefault = DirectCast(RigaCorrente.Item("HasDefault"), Boolean)
            _OrarioConfigura.HasGiorniDefinition = DirectCast(RigaCorrente.Item("DefinisciGiorni"), Boolean)
            _OrarioConfigura.HasResiduo = DirectCast(RigaCorrente.Item("HasResiduo"), Boolean)

            _Ritorno.Add(_OrarioConfigura)
            OrariConfigura_List.Add(_OrarioConfigura.Codice, _OrarioConfigura)
        Next

        If GetOrarioTotale = True Then
            Dim _Totale As New OrarioConfigurazioneClass
            _Totale.Codice = 999999999
            _Totale.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(860)

            _Ritorno.Add(_Totale)
            OrariConfigura_List.Add(_Totale.Codice, _Totale)
        End If

        Return _Ritorno
    End Function

    ''' <summary>
    ''' Returns the live row from dtArchivio, so changing it alters the table that SaveTable writes;
    ''' returns Nothing when no row has that code. Like the other loaders, it loads when the table
    ''' is Nothing or empty.
    ''' </summary>
    Public Function GetOrarioConfiguraRow(ByVal CodiceOrarioConfigura As Integer) As DataRow
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then
            LoadTable()
        End If

        Dim _Dv As New DataView(dtArchivio, "Codice = " & CodiceOrarioConfigura.ToString, String.Empty, DataViewRowState.CurrentRows)
        If _Dv.Count > 0 Then
            Return _Dv.Item(0).Row
        End If
        _Dv.Dispose()

        Return Nothing
    End Function

    ''' <summary>
    ''' Never returns Nothing: an unknown ID yields a new object with Codice 0 and empty fields.
    ''' Only Codice, Descrizione, DefinisciGiorni and HasResiduo are copied, and DBNull values are
    ''' skipped rather than cast. Colours and HasDefault keep their defaults.
    ''' </summary>
    Public Function GetOrarioConfigura_ByID(ByVal ID As Integer) As OrarioConfigurazioneClass
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then
            LoadTable()
        End If

        Dim _Ritorno As New OrarioConfigurazioneClass
        Dim _Dv As New DataView(dtArchivio, "Codice = " & ID, String.Empty, DataViewRowState.CurrentRows)
        If _Dv.Count > 0 Then
            With _Ritorno
                .Codice = DirectCast(_Dv.Item(0).Item("Codice"), Integer)
                If _Dv.Item(0).Item("Descrizione") IsNot DBNull.Value Then .Descrizione = _Dv.Item(0).Item("Descrizione").ToString
                If _Dv.Item(0).Item("DefinisciGiorni") IsNot DBNull.Value Then .HasGiorniDefinition = DirectCast(_Dv.Item(0).Item("DefinisciGiorni"), Boolean)
                If _Dv.Item(0).Item("HasResiduo") IsNot DBNull.Value Then .HasResiduo = DirectCast(_Dv.Item(0).Item("HasResiduo"), Boolean)
            End With
        End If
        _Dv.Dispose()

        Return _Ritorno
    End Function

    ''' <summary>
    ''' The next code is the highest existing Codice plus one, so codes 0, 3 and 7 give 8, and gaps
    ''' are not reused; an empty table gives 1. The table is not loaded here, so Load or another
    ''' loader must run first.
    ''' </summary>
    Public Function GetFreeNumber() As Integer
        If dtArchivio.Rows.Count > 0 Then
            Dim _Dv As New DataView(dtArchivio, String.Empty, "Codice DESC", DataViewRowState.CurrentRows)
            Return DirectCast(_Dv.Item(0).Row.Item("Codice"), Integer) + 1
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' The table is added to a temporary DataSet only so it can be written with its schema, which
    ''' keeps column types across the round trip. Clearing the tables before Dispose, even when the
    ''' write fails, detaches dtArchivio, so the next save can add it again.
    ''' </summary>
    Public Sub SaveTable()

        Dim ds As New DataSet
        With ds
            .Tables.Add(dtArchivio)
            Try
                .WriteXml(FileArchivio, XmlWriteMode.WriteSchema)
            Finally
                .Tables.Clear()
                .Dispose()
            End Try
        End With
    End Sub

End Class

''' <summary>
''' Plain data holder for one working-hour type as returned by OrariConfigurazione. The string
''' setters assign only when the value differs, which has the same result as assigning directly.
''' </summary>
Public Class OrarioConfigurazioneClass
    Private _Codice As Integer = 0
    Private _Descrizione As String = String.Empty
    Private _HasGiorniDefinition As Boolean = False
    Private _HasDefault As Boolean = False
    Private _HasResiduo As Boolean = False
    Private _ColoreSfondo As String = String.Empty
    Private _ColoreTesto As String = String.Empty

    Public Property Codice() As Integer
        Set(ByVal value As Integer)
            _Codice = value
        End Set
        Get
            Return _Codice
        End Get
    End Property

    Public Property Descrizione() As String
        Set(ByVal value As String)
            If value <> _Descrizione Then
                _Descrizione = value
            End If
        End Set
        Get
            Return _Descrizione
        End Get
    End Property

    Public Property HasGiorniDefinition() As Boolean
        Set(ByVal value As Boolean)
            _HasGiorniDefinition = value
        End Set
        Get
            Return _HasGiorniDefinition
        End Get
    End Property

    Public Property HasDefault() As Boolean
        Set(ByVal value As Boolean)
            _HasDefault = value
        End Set
        Get
            Return _HasDefault
        End Get
    End Property

    Public Property HasResiduo() As Boolean
        Set(ByVal value As Boolean)
            _HasResiduo = value
        End Set
        Get
            Return _HasResiduo
        End Get
    End Property

    Public Property ColoreSfondo() As String
        Set(ByVal value As String)
            If value <> _ColoreSfondo Then
                _ColoreSfondo = value
            End If
        End Set
        Get
            Return _ColoreSfondo
        End Get
    End Property
    Public Property ColoreTesto() As String
        Set(ByVal value As String)
            If value <> _ColoreTesto Then
                _ColoreTesto = value
            End If
        End Set
        Get
            Return _ColoreTesto
        End Get
    End Property


End Class
