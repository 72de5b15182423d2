''' <summary>
''' Manages the job archive kept in an XML file under the database path, plus a separate attachments
''' file. LoadTable builds the DataTable schema and fills it from disk. Load, GetCommessaRow,
''' GetCommessa_ByCodice and GetClienti reload the table when it is empty and turn rows into
''' CommessaClass objects, while SaveTable writes the in-memory table back. ConfigurazioniSoftware
''' must be set before any file path is used. Attachments are not cached: each call rebuilds their
''' table from the file, and saving replaces a job's rows by deleting and re-adding them.
''' </summary>
Public Class Commesse

#Region " DICHIARAZIONE DELLE VARIABILI "

    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly NomeXml As String = "Commesse.xml"

#End Region

#Region " PROPRIETA' DELLA Classe "

    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
    Public ReadOnly Property FileArchivio() As String
        Get
            Return Me.ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property
    Private ReadOnly Property NomeFileCommesseAllegati() As String
        Get
            Return Me.ConfigurazioniSoftware.PercorsoFilesDB & "CommesseAllegati.xml"
        End Get
    End Property

    ''' <summary>
    ''' Filled by Load and keyed by Codice; Add throws on a repeated key, so a stored code of -1,
    ''' -99 or 0 alongside the matching placeholder entry would fail.
    ''' </summary>
    Public ReadOnly Commesse_List As New Dictionary(Of Double, CommessaClass)
    Public Property dtArchivio() As DataTable = New DataTable

#End Region

#Region " METODI DELLA CLASSE "

    Public Sub LoadTable()

        If dtArchivio Is Nothing Then dtArchivio = New DataTable
        With dtArchivio.Columns
            ' The schema is added only once, and later calls reuse the columns. If the file is
            ' missing, rows already in the table are kept.
            If .Count = 0 Then
                .Add("Codice", GetType(Integer))
                .Add("Descrizione", GetType(String))
                .Add("Cliente", GetType(String))
                .Add("OrariValidi", GetType(String))
                .Add("DipendentiValidi", GetType(String))
                .Add("DataInizio", GetType(Date))
                .Add("DataFine", GetType(Date))
                .Add("Note", GetType(String))
                dtArchivio.AcceptChanges()
            End If
        End With

        If FunzioniFiles.File.TestaEsistenza(FileArchivio) Then
            dtArchivio.Rows.Clear()
            Dim lstTables As New List(Of DataTable)
            lstTables.Add(dtArchivio)
            Me.ConfigurazioniSoftware.FastOpenXml(lstTables, FileArchivio)
        End If

    End Sub

    ''' <summary>
    ''' Leaving OnlyAttiveAtDate at its default (Nothing, midnight of the minimum date) disables the
    ''' date filter; any other date keeps only items whose IsAttiva returns True for it.
    ''' Placeholders come first: empty (-1), sum of all (-99), then the Sede entry (0) when that
    ''' option is on, followed by the archive rows.
    ''' </summary>
    Public Function Load(Optional ByVal OrderBy As String = "", Optional ByVal ShowSede As Boolean = False, Optional ByVal ShowEmpty As Boolean = False, Optional ByVal OnlyAttiveAtDate As Date = Nothing, Optional ByVal ShowSumOfAll As Boolean = False) As List(Of CommessaClass)

        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Commesse_List.Clear()

        Dim MyList As New List(Of CommessaClass)

        If ShowEmpty Then
            Dim Commessa As New CommessaClass
            Commessa.Codice = -1
            Commessa.Descrizione = String.Empty
            MyList.Add(Commessa)
            Commesse_List.Add(Commessa.Codice, Commessa)
        End If

        If ShowSumOfAll Then
            Dim Commessa As New CommessaClass
            Commessa.Codice = -99
            Commessa.Descrizione = Me.ConfigurazioniSoftware.DescrizioniInLingua(904)
            MyList.Add(Commessa)
            Commesse_List.Add(Commessa.Codice, Commessa)
        End If

        If ShowSede AndAlso Me.ConfigurazioniSoftware.CurrentOptions.HasGestioneSede Then
            Dim CommessaSede As New CommessaClass
            CommessaSede.Codice = 0
            CommessaSede.Descrizione = Me.ConfigurazioniSoftware.DescrizioniInLingua(791)
            MyList.Add(CommessaSede)
            Commesse_List.Add(CommessaSede.Codice, CommessaSede)
        End If

        ' An empty OrderBy falls back to the sort stored in the current options.
        If OrderBy.Length = 0 Then OrderBy = Me.ConfigurazioniSoftware.CurrentOptions.CommesseOrdineVisualizza

        Dim TabellaArchivio As New DataView(dtArchivio, String.Empty, OrderBy, DataViewRowState.CurrentRows)
        For Each dw As DataRowView In TabellaArchivio
            Dim item As New CommessaClass
            With dw
                item.Codice = Integer.Parse(CStr(.Item("Codice")))
                If .Item("Descrizione") IsNot DBNull.Value Then item.Descrizione = .Item("Descrizione").ToString
                If .Item("Cliente") IsNot DBNull.Value Then item.Cliente = .Item("Cliente").ToString
                If .Item("DataInizio") IsNot DBNull.Value Then item.DataInizio = CDate(.Item("DataInizio"))
                If .Item("DataFine") IsNot DBNull.Value Then item.DataFine = CDate(.Item("DataFine"))
                If .Item("Note") IsNot DBNull.Value Then item.Note = .Item("Note").ToString

                Dim Orari As New List(Of Integer)
                ' OrariValidi and DipendentiValidi are stored as comma-separated integers. Blank
                ' pieces are skipped and surrounding spaces are accepted, so "3, 5," gives 3 and
                ' 5, while a non-numeric piece throws FormatException.
                For Each s As String In .Item("OrariValidi").ToString.Split(","c)
                    If s.Trim.Length > 0 Then Orari.Add(Integer.Parse(s))
                Next
                item.OrariValidi = Orari

                Dim Dipendenti As New List(Of Integer)
                For Each s As String In .Item("DipendentiValidi").ToString.Split(","c)
                    If s.Trim.Length > 0 Then Dipendenti.Add(Integer.Parse(s))
                Next
                item.DipendentiValidi = Dipendenti
            End With
            If OnlyAttiveAtDate = #12:00:00 AM# OrElse item.IsAttiva(OnlyAttiveAtDate) Then
                MyList.Add(item)
                Commesse_List.Add(item.Codice, item)
            End If
        Next
        TabellaArchivio.Dispose()

        Return MyList
    End Function

    Public Function GetCommessaRow(ByVal CodiceCommessa As Integer) As DataRow

        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        ' Returns the first row with that code, or Nothing when none matches.
        For Each r As DataRow In dtArchivio.Select("Codice = " & CodiceCommessa.ToString)
            Return r
        Next
        Return Nothing

    End Function

    Public Sub SaveTable()

        ' A DataTable can belong to only one DataSet, so the table is attached just for the write
        ' and detached in Finally; otherwise the next save could not add it again.
        Dim ds As New DataSet
        ds.Tables.Add(dtArchivio)
        Try
            ds.WriteXml(FileArchivio, XmlWriteMode.WriteSchema)
        Finally
            ds.Tables.Clear()
            ds.Dispose()
        End Try

    End Sub

    Public Function GetCommessa_ByCodice(ByVal Codice As Integer) As CommessaClass
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        ' When no row matches, a new CommessaClass with default values is returned rather than
        ' Nothing.
        Dim Commessa As New CommessaClass
        Dim TabellaArchivio As New DataView(dtArchivio, "Codice = " & Codice, String.Empty, DataViewRowState.CurrentRows)
        If TabellaArchivio.Count > 0 Then
            With Commessa
                .Codice = Integer.Parse(CStr(TabellaArchivio.Item(0).Item("Codice")))
                If TabellaArchivio.Item(0).Item("Descrizione") IsNot DBNull.Value Then .Descrizione = TabellaArchivio.Item(0).Item("Descrizione").ToString
                If TabellaArchivio.Item(0).Item("Cliente") IsNot DBNull.Value Then .Cliente = TabellaArchivio.Item(0).Item("Cliente").ToString
                If TabellaArchivio.Item(0).Item("DataInizio") IsNot DBNull.Value Then .DataInizio = CDate(TabellaArchivio.Item(0).Item("DataInizio"))
                If TabellaArchivio.Item(0).Item("DataFine") IsNot DBNull.Value Then .DataFine = CDate(TabellaArchivio.Item(0).Item("DataFine"))
                If TabellaArchivio.Item(0).Item("Note") IsNot DBNull.Value Then .Note = TabellaArchivio.Item(0).Item("Note").ToString

                Dim Orari As New List(Of Integer)
                For Each s As String In TabellaArchivio.Item(0).Item("OrariValidi").ToString.Split(","c)
                    If s.Trim.Length > 0 Then Orari.Add(Integer.Parse(s))
                Next
                .OrariValidi = Orari

                Dim Dipendenti As New List(Of Integer)
                For Each s As String In TabellaArchivio.Item(0).Item("DipendentiValidi").ToString.Split(","c)
                    If s.Trim.Length > 0 Then Dipendenti.Add(Integer.Parse(s))
                Next
                .DipendentiValidi = Dipendenti
            End With
        End If
        TabellaArchivio.Dispose()

        Return Commessa
    End Function

    ''' <summary>
    ''' Returns the highest Codice plus one, so gaps are not reused: codes 1, 4 and 7 give 8, and an
    ''' empty table gives 1. It does not load the table first, so it reflects only rows already in
    ''' memory.
    ''' </summary>
    Public Function GetFreeNumber() As Integer

        Dim Number As Integer
        If dtArchivio.Rows.Count > 0 Then
            Dim CommesseView As New DataView(dtArchivio, String.Empty, "Codice DESC", DataViewRowState.CurrentRows)
            Number = DirectCast(CommesseView.Item(0).Row.Item("Codice"), Integer) + 1
        Else
            Number = 1
        End If
        Return Number

    End Function

    Public Function GetClienti(Optional ByVal ShowAll As Boolean = False) As Specialized.StringCollection
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim Clienti As New Specialized.StringCollection
        ' Rows are sorted by Cliente, and a name is added only when its trimmed upper-case form
        ' differs from the previous row's. Names differing only in case or spaces therefore appear
        ' once, with the first spelling met. Blank or missing names are skipped because the
        ' comparison starts from an empty string.
        Dim TabellaArchivio As New DataView(dtArchivio, String.Empty, "Cliente", DataViewRowState.CurrentRows)
        Dim Lastcustomer As String = String.Empty
        For Each dw As DataRowView In TabellaArchivio
            If dw.Item("Cliente").ToString.Trim.ToUpper <> Lastcustomer Then Clienti.Add(dw.Item("Cliente").ToString.Trim)
            Lastcustomer = dw.Item("Cliente").ToString.Trim.ToUpper
        Next
        Return Clienti

    End Function

    ''' <summary>
    ''' Builds a new table with the attachment columns on every call and fills it from the
    ''' attachments file when it exists, so each caller gets its own copy.
    ''' </summary>
    Private Function LoadAllegatiTable() As DataTable
        Dim dtCommesse As New DataTable
        With dtCommesse.Columns
            .Add("CommessaCodice", GetType(Integer))
            .Add("Descrizione", GetType(String))
            .Add("FileName", GetType(String))
        End With

        If FunzioniFiles.File.TestaEsistenza(NomeFileCommesseAllegati) Then
            Dim lstTables As New List(Of DataTable)
            lstTables.Add(dtCommesse)
            Me.ConfigurazioniSoftware.FastOpenXml(lstTables, NomeFileCommesseAllegati)
        End If

        Return dtCommesse
    End Function

    Public Function LoadAllegati(ByVal CommessaCodice As Integer) As List(Of AllegatoCommessaClass)
        Dim mList As New List(Of AllegatoCommessaClass)

        Dim dtTable As DataTable = LoadAllegatiTable()
        Dim CommessaView As New DataView(dtTable, "CommessaCodice = " & CommessaCodice, String.Empty, DataViewRowState.CurrentRows)
        For Each dw As DataRowView In CommessaView
            Dim AllegatoCommessa As New AllegatoCommessaClass
            With AllegatoCommessa
                If dw.Item("Descrizione") IsNot DBNull.Value Then .Descrizione = dw.Item("Descrizione").ToString
                If dw.Item("FileName") IsNot DBNull.Value Then .FileName = dw.Item("FileName").ToString
            End With
            mList.Add(AllegatoCommessa)
        Next

        If CommessaView IsNot Nothing Then CommessaView.Dispose()
        ' The view and the table were built only for this call, so both are disposed here.
        If dtTable IsNot Nothing Then dtTable.Dispose()

        Return mList
    End Function

    Public Function SaveAllegati(ByVal CommessaCodice As Integer, ByVal Allegati As List(Of AllegatoCommessaClass)) As Boolean

        ' Removing this job's rows first makes the save a replacement: the file ends with exactly
        ' the given attachments for the code, and an empty list just deletes them. The file is
        ' written twice, and the method returns True unless an exception propagates.
        DeleteAllegati(CommessaCodice)
        Dim mExit As Boolean

        Dim dtTable As DataTable = LoadAllegatiTable()
        For Each AllegatoCommessa As AllegatoCommessaClass In Allegati
            With dtTable.Rows.Add
                .Item("CommessaCodice") = CommessaCodice
                .Item("Descrizione") = AllegatoCommessa.Descrizione
                .Item("FileName") = AllegatoCommessa.FileName
            End With
        Next

        Dim ds As New DataSet
        ds.Tables.Add(dtTable)
        ds.WriteXml(NomeFileCommesseAllegati, XmlWriteMode.WriteSchema)
        ds.Tables.Clear()
        ds.Dispose()
        mExit = True

        Return mExit

    End Function

    ''' <summary>
    ''' Always rewrites the attachments file, even when no row matched.
    ''' </summary>
    Public Function DeleteAllegati(ByVal CommessaCodice As Double) As Boolean

        Dim dtAllegati As DataTable = LoadAllegatiTable()
        With dtAllegati
            ' Iterating backwards keeps the indexes of rows still to visit valid while rows are
            ' removed.
            For iCount As Integer = .Rows.Count - 1 To 0 Step -1
                Dim Riga As DataRow = .Rows(iCount)
                If DirectCast(Riga.Item("CommessaCodice"), Integer) = CommessaCodice Then .Rows.Remove(Riga)
            Next
        End With

        Dim ds As New DataSet
        ds.Tables.Add(dtAllegati)
        ds.WriteXml(NomeFileCommesseAllegati, XmlWriteMode.WriteSchema)
        ds.Tables.Clear()
        ds.Dispose()

        Return True

    End Function

#End Region

End Class
