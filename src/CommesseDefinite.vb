''' <summary>
''' Stores the jobs assigned to each employee on each day. Data is kept as one XML file per month in
''' a year subfolder of PercorsoFilesDB. ConfigurazioniSoftware must be set before any method is
''' called, because every path is built from it.
''' </summary>
Public Class CommesseDefinite

  Private _ConfigurazioniSoftware As ConfigurazioniSoftware

#Region " Dichiarazioni "

  Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

#End Region

#Region " Properties "

  ''' <summary>
  ''' Setta o restituisce l'oggetto di configurazione.
  ''' </summary>
  ''' <value>The configurazioni software.</value>
  ''' <returns>The configurazioni software.</returns>
  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Get
      Return _ConfigurazioniSoftware
    End Get
    Set(value As ConfigurazioniSoftware)
      _ConfigurazioniSoftware = value
    End Set
  End Property

#End Region

#Region " Methods "

  ''' <summary>
  ''' Restituisce una datatable vuota
  ''' </summary>
  ''' <returns>The load table.</returns>
  Private Function LoadTable(Anno As Integer, Mese As Integer) As DataTable

    ' The three Integer columns are created before loading, so FastOpenXml fills a table with a
    ' known shape. When the month file does not exist, the returned table is empty but still has
    ' these columns.
    Dim dtOutput As New DataTable

    With dtOutput.Columns
      .Add("Dipendente", GetType(Integer))
      .Add("Commessa", GetType(Integer))
      .Add("Giorno", GetType(Integer))
    End With

    ' PercorsoFilesDB is concatenated directly, so it must end with a path separator. For Anno
    ' 2023 and Mese 3 the file is PercorsoFilesDB & "2023\CommesseDefinite 03.xml", with the month
    ' padded to two digits.
    If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & Anno & "\" & "CommesseDefinite " & Mese.ToString.PadLeft(2, "0") & ".xml") Then
      ConfigurazioniSoftware.FastOpenXml(New List(Of DataTable)({dtOutput}), ConfigurazioniSoftware.PercorsoFilesDB & Anno & "\" & "CommesseDefinite " & Mese.ToString.PadLeft(2, "0") & ".xml")
    End If

    Return dtOutput

  End Function

  ''' <summary>
  ''' Carica le commesse definite come Chiave String.Format("gg#idDipendente#IDCommessa") e Data (gg/mm/aaaa) nel Mese e Anno indicati
  ''' </summary>
  ''' <param name="Anno">An integer expression specifying the actual year.</param>
  ''' <param name="Mese">An integer expression specifying the actual month.</param>
  ''' <returns>Found commessa key.</returns>
  Public Function Load(Anno As Integer, Mese As Integer) As List(Of String)

    Dim Output As New List(Of String)
    Dim dtCommesseDefinite As DataTable = LoadTable(Anno, Mese)

    For Each dr As DataRow In dtCommesseDefinite.Rows
      ' Each key has the form Giorno#Dipendente#Commessa, for example "5#12#7". SaveOneDay instead
      ' expects strings without the day, so these keys cannot be passed back to it as they are.
      Output.Add(dr("Giorno").ToString.Trim & "#" & dr("Dipendente").ToString.Trim & "#" & dr("Commessa").ToString.Trim)
    Next

    Return Output

  End Function

  ''' <summary>
  ''' Salva la CommessaDefinita
  ''' </summary>
  ''' <param name="Data">as date.</param>
  ''' <param name="CommesseDefinite">The commesse definite.</param>
  Public Sub SaveOneDay(Data As Date, CommesseDefinite As List(Of String))

    ' Reloads the whole month from disk, so the rows for other days are kept and written back
    ' unchanged.
    Dim dtCommesseDefinite As DataTable = LoadTable(Data.Year, Data.Month)

    Dim dvCommesseDefinite As New DataView(dtCommesseDefinite, "Giorno = " & Data.Day.ToString, "Dipendente, Commessa", DataViewRowState.CurrentRows)

    'Verifica se posso salvare

    For Each CommessaDefinita In CommesseDefinite

      ' Each entry must read "Dipendente#Commessa". For example, "12#7" on the 5th gives the
      ' filter Giorno = 5 AND Dipendente = 12 AND Commessa = 7.
      dvCommesseDefinite.RowFilter = "Giorno = " & Data.Day.ToString & " AND Dipendente = " & CommessaDefinita.Split("#")(0) & " AND Commessa = " & CommessaDefinita.Split("#")(1)

      ' A row is added only when no matching row exists, so duplicates in the list or pairs
      ' already saved are not doubled. Rows already on file for that day are never removed here.
      If dvCommesseDefinite.Count = 0 Then
        Dim output = dtCommesseDefinite.Rows.Add
        output("Giorno") = Data.Day
        ' Integer.Parse throws a FormatException if either part of the entry is not numeric. In
        ' that case the method stops before anything is written.
        output("Dipendente") = Integer.Parse(CommessaDefinita.Split("#")(0))
        output("Commessa") = Integer.Parse(CommessaDefinita.Split("#")(1))
      End If

    Next

    ' WriteXml does not create directories, so the year folder has to exist before the file is
    ' written.
    FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesDB & Data.Year)
    Dim dsSave As New DataSet

    dsSave.Tables.Add(dtCommesseDefinite)
    ' Writing the schema as well keeps the Integer column types when FastOpenXml reads the file
    ' back.
    dsSave.WriteXml(ConfigurazioniSoftware.PercorsoFilesDB & Data.Year & "\" & "CommesseDefinite " & Data.Month.ToString.PadLeft(2, "0") & ".xml", XmlWriteMode.WriteSchema)
    ' A DataTable can belong to only one DataSet, so the table is detached before the set is
    ' disposed.
    dsSave.Tables.Clear()
    dsSave.Dispose()

  End Sub

#End Region

End Class
