Imports System.IO

''' <summary>
''' Keeps each employee's cost and revenue rates in a cache keyed by employee ID. Each employee's
''' table is loaded on first use from an XML file named after the ID padded to five digits. Reads
''' are answered from the cache. Save changes the cached table and then rewrites that employee's
''' whole file.
''' </summary>
Public Class CostiRicavi

  Private _ConfigurazioniSoftware As ConfigurazioniSoftware

#Region " Dichiarazioni "

  Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
  Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

  'Key DipendenteID
  'DataTable ROW[ID, DataDa, CommessaID, OrarioID, Costo, Ricavo]
  Dim dtCostiRicavi As New Dictionary(Of Integer, DataTable)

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
  ''' Apre il database e memorizza la DataTable in memoria.
  ''' </summary>
  ''' <param name="ForceOpening">as boolean.</param>
  Public Sub OpenDataBase(DipendenteID As Integer, Optional ForceOpening As Boolean = False)

    ' For example, DipendenteID 42 loads PercorsoFilesCostiRicavi & "00042.xml".
    Dim FileToLoad As String = ConfigurazioniSoftware.PercorsoFilesCostiRicavi & DipendenteID.ToString.PadLeft(5, "0") & ".xml"

    ' A table already in the cache is kept unless ForceOpening is True. Forcing replaces the table
    ' and discards any unsaved in-memory rows.
    If (ForceOpening) OrElse Not dtCostiRicavi.ContainsKey(DipendenteID) Then

      dtCostiRicavi(DipendenteID) = New DataTable

      With dtCostiRicavi(DipendenteID).Columns
        ' The table was created just above, so this check always passes and the schema is always
        ' added.
        If .Count = 0 Then
          .Add("ID", GetType(Integer))
          .Add("DataDa", GetType(Date))
          .Add("CommessaID", GetType(Integer))
          .Add("OrarioID", GetType(Double))
          .Add("Costo", GetType(Double))
          .Add("Ricavo", GetType(Double))
        End If
      End With

      ' If the file is missing, an empty table stays in the cache, so the employee counts as
      ' loaded from then on.
      If FunzioniFiles.File.TestaEsistenza(FileToLoad) Then
        ConfigurazioniSoftware.FastOpenXml(New List(Of DataTable)({dtCostiRicavi(DipendenteID)}), FileToLoad)
      End If

    End If

  End Sub

  ''' <summary>
  ''' Effettua il caricamento di tutti i costi e ricavi per ogni dipendente.
  ''' </summary>
  Public Sub LoadAllCostiRicaviDipendenti()
    For Each Filename In System.IO.Directory.GetFiles(ConfigurazioniSoftware.PercorsoFilesCostiRicavi)
      ' The file name without its extension is converted implicitly to the Integer parameter, so
      ' "00042.xml" becomes employee 42. Loading is not forced, so tables already in the cache
      ' keep their in-memory state.
      OpenDataBase(Path.GetFileNameWithoutExtension(Filename), False)
    Next
  End Sub

  ''' <summary>
  ''' Restituisce i Costi e Ricavi per il Dipendente e Data indicati.
  ''' </summary>
  ''' <param name="DataValidita">as date.</param>
  ''' <returns>The costi ricavi.</returns>
  Public Function GetCostiRicavi_ForDipendente(DipendenteID As Integer, Optional DataValidita As Date = Nothing) As List(Of CostoRicavoClass)

    OpenDataBase(DipendenteID, False)

    Dim Output As New List(Of CostoRicavoClass)

    If dtCostiRicavi.ContainsKey(DipendenteID) Then

      ' Returns every row, whatever its date, ordered newest DataDa first and then by ID and
      ' CommessaID.
      Dim dvCostiRicavi As New DataView(dtCostiRicavi(DipendenteID), String.Empty, "DataDa DESC, ID, CommessaID", DataViewRowState.CurrentRows)

      For Each drv As DataRowView In dvCostiRicavi

        Dim itm As New CostoRicavoClass

        With drv

          itm.DipendenteID = DipendenteID
          itm.ID = .Item("ID")
          itm.DataDa = .Item("DataDa")
          itm.CommessaID = .Item("CommessaID")
          ' A column holding DBNull leaves the value the item was created with, which is 0.
          If .Item("OrarioID") IsNot DBNull.Value Then itm.OrarioID = .Item("OrarioID")
          If .Item("Costo") IsNot DBNull.Value Then itm.Costo = .Item("Costo")
          If .Item("Ricavo") IsNot DBNull.Value Then itm.Ricavo = .Item("Ricavo")

        End With

        Output.Add(itm)

      Next
      dvCostiRicavi.Dispose()

    End If

    Return Output

  End Function

  ''' <summary>
  ''' Restituisce il Costo e il Ricavo per l'orario e la data indicati
  ''' </summary>
  ''' <param name="OrarioID">as double.</param>
  ''' <returns>The costo ricavo for date.</returns>
  Public Function GetCostoRicavo_ForDate(DipendenteID As Integer, OrarioID As Double, DataValidita As Date, Optional CommessaID As Integer = -1) As OrariTotaliClass

    OpenDataBase(DipendenteID, False)

    Dim Output As New OrariTotaliClass

    If dtCostiRicavi.ContainsKey(DipendenteID) Then

      ' Keeps the rows that took effect on or before DataValidita, for the requested job or for
      ' the generic job -1, and for the given schedule. The date is written in MM/dd/yyyy form
      ' inside # marks, as DataColumn expressions require.
      Dim Filtro As String = "DataDa <= #" & DataValidita.ToString("MM/dd/yyyy") & "# AND (CommessaID = " & CommessaID & " OR CommessaID = -1) AND OrarioID = " & OrarioID
      ' Sorting CommessaID DESC puts a job-specific row ahead of the generic -1 row, even when the
      ' generic row is newer. For example, with job 7 priced from January 1 and job -1 priced from
      ' March 1, a query for job 7 on April 1 returns the job 7 row. When CommessaID is -1, only
      ' generic rows match.
      Dim dvCostiRicavi As New DataView(dtCostiRicavi(DipendenteID), Filtro, "CommessaID DESC, DataDa DESC, ID", DataViewRowState.CurrentRows)

      ' When nothing matches, Output is returned just as it was constructed.
      If dvCostiRicavi.Count > 0 Then

        If dvCostiRicavi(0)("Costo") IsNot DBNull.Value Then Output.Costo = dvCostiRicavi(0)("Costo")
        If dvCostiRicavi(0)("Ricavo") IsNot DBNull.Value Then Output.Ricavo = dvCostiRicavi(0)("Ricavo")

      End If
      dvCostiRicavi.Dispose()

    End If

    Return Output

  End Function

  ''' <summary>
  ''' Save the specified costi ricavi to save.
  ''' </summary>
  ''' <param name="CostiRicaviToSave">The costi ricavi to save.</param>
  Public Sub Save(CostiRicaviToSave As List(Of CostoRicavoClass))

    ' IDsDipendenteSaved lists the employees whose files must be rewritten. DifferentIDsSaved
    ' lists the employee and ID pairs whose old rows have already been removed during this call;
    ' IDs are numbered per employee, so the same ID of another employee is still replaced.
    Dim IDsDipendenteSaved As New List(Of Integer)
    Dim DifferentIDsSaved As New List(Of Tuple(Of Integer, Integer))

    For Each CostoRicavo In CostiRicaviToSave

      If Not dtCostiRicavi.ContainsKey(CostoRicavo.DipendenteID) Then OpenDataBase(CostoRicavo.DipendenteID, False)
      If Not IDsDipendenteSaved.Contains(CostoRicavo.DipendenteID) Then IDsDipendenteSaved.Add(CostoRicavo.DipendenteID)

      With dtCostiRicavi(CostoRicavo.DipendenteID)

        ' The first time an employee's ID appears in the list, every existing row with that ID in
        ' that employee's table is removed, so the list's entries replace it. Later entries with
        ' the same ID are simply appended, which lets one ID hold several rows. An ID of 0 or less
        ' never removes anything.
        If Not DifferentIDsSaved.Contains(Tuple.Create(CostoRicavo.DipendenteID, CostoRicavo.ID)) AndAlso .Rows.Count > 0 AndAlso CostoRicavo.ID > 0 Then

          ' The loop runs backwards so that removing a row does not shift rows that have not been
          ' checked yet.
          For i As Integer = .Rows.Count - 1 To 0 Step -1
            Dim ItemRow = .Rows(i)
            If CInt(ItemRow("ID")) = CostoRicavo.ID Then .Rows.Remove(ItemRow)
          Next

          DifferentIDsSaved.Add(Tuple.Create(CostoRicavo.DipendenteID, CostoRicavo.ID))

        End If

      End With

      ' An entry marked Elimina only causes its ID's old rows to be removed; no new row is added
      ' for it.
      If Not CostoRicavo.Elimina Then

        With dtCostiRicavi(CostoRicavo.DipendenteID).Rows.Add

          .Item("ID") = CostoRicavo.ID
          .Item("DataDa") = CostoRicavo.DataDa
          .Item("CommessaID") = CostoRicavo.CommessaID
          .Item("OrarioID") = CostoRicavo.OrarioID
          .Item("Costo") = CostoRicavo.Costo
          .Item("Ricavo") = CostoRicavo.Ricavo

        End With

      End If

    Next

    ' Each employee touched by the list is written once, after all changes have been applied.
    For Each DipID In IDsDipendenteSaved
      SaveTable(DipID)
    Next

  End Sub

  Private Sub SaveTable(DipendenteID As Integer)
    Dim dsSave As New DataSet
    ' Detaching the table afterwards lets it be added to a new DataSet on the next save.
    dsSave.Tables.Add(dtCostiRicavi(DipendenteID))
    Try
      dsSave.WriteXml(ConfigurazioniSoftware.PercorsoFilesCostiRicavi & DipendenteID.ToString.PadLeft(5, "0") & ".xml", XmlWriteMode.WriteSchema)
    Finally
      dsSave.Tables.Clear()
      dsSave.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' Elimina tutti i costi e ricavi legati al dipendente.
  ''' </summary>
  Public Sub DeleteForDipendente(DipendenteID As Integer)

    ' Loads all the employee's rows, marks each one for deletion, and saves. Save then leaves the
    ' table empty and rewrites the file before the file is deleted.
    Dim CostiRicaviToDelete = GetCostiRicavi_ForDipendente(DipendenteID)

    For Each cr As CostoRicavoClass In CostiRicaviToDelete
      cr.Elimina = True
    Next

    Save(CostiRicaviToDelete)

    If dtCostiRicavi.ContainsKey(DipendenteID) Then dtCostiRicavi(DipendenteID).Dispose()

    FunzioniFiles.File.Delete(ConfigurazioniSoftware.PercorsoFilesCostiRicavi & DipendenteID.ToString.PadLeft(5, "0") & ".xml")

  End Sub

  ''' <summary>
  ''' Effettua il calcolo del primo Codice libero.
  ''' </summary>
  ''' <param name="DipendenteID">as integer.</param>
  ''' <returns>The find free code.</returns>
  Public Function FindFreeCode(DipendenteID As Integer) As Integer

    ' Reads only the cache and does not call OpenDataBase, so an employee not yet loaded gets 1.
    ' Otherwise the result is the highest ID plus one; for example, IDs 1, 2 and 5 give 6, and
    ' gaps are not reused.
    If dtCostiRicavi.ContainsKey(DipendenteID) AndAlso dtCostiRicavi(DipendenteID).Rows.Count > 0 Then
      Dim dvCostiRicavi As New DataView(dtCostiRicavi(DipendenteID), String.Empty, "ID DESC", DataViewRowState.CurrentRows)
      Return CInt(dvCostiRicavi(0).Row("ID")) + 1
    Else
      Return 1
    End If

  End Function

#End Region

End Class

''' <summary>
''' One rate row as moved between the cache and callers. Elimina tells Save to drop the row's ID
''' without adding a row in its place.
''' </summary>
Public Class CostoRicavoClass

  Private _DipendenteID As Integer = 0
  Private _ID As Integer = 0
  Private _DataDa As Date = Nothing
  ''' <summary>
  ''' The default of -1 is the job value that GetCostoRicavo_ForDate matches for any job.
  ''' </summary>
  Private _CommessaID As Integer = -1
  Private _OrarioID As Double = 0
  Private _Costo As Double = 0
  Private _Ricavo As Double = 0
  Private _Elimina As Boolean = False

  Public Property DipendenteID As Integer
    Get
      Return _DipendenteID
    End Get
    Set(value As Integer)
      If value <> _DipendenteID Then _DipendenteID = value
    End Set
  End Property

  Public Property ID As Integer
    Get
      Return _ID
    End Get
    Set(value As Integer)
      _ID = value
    End Set
  End Property

  Public Property DataDa As Date
    Get
      Return _DataDa
    End Get
    Set(value As Date)
      _DataDa = value
    End Set
  End Property

  Public Property CommessaID As Integer
    Get
      Return _CommessaID
    End Get
    Set(value As Integer)
      _CommessaID = value
    End Set
  End Property

  Public Property OrarioID As Double
    Get
      Return _OrarioID
    End Get
    Set(value As Double)
      _OrarioID = value
    End Set
  End Property

  Public Property Costo As Double
    Get
      Return _Costo
    End Get
    Set(value As Double)
      _Costo = value
    End Set
  End Property

  Public Property Ricavo As Double
    Get
      Return _Ricavo
    End Get
    Set(value As Double)
      _Ricavo = value
    End Set
  End Property

  Public Property Elimina As Boolean
    Get
      Return _Elimina
    End Get
    Set(value As Boolean)
      If value <> _Elimina Then _Elimina = value
    End Set
  End Property

End Class
