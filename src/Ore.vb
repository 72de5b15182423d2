Imports System.Data
Imports FunzioniComuni

''' <summary>
''' Reads and writes the monthly time files. Each month has its own file inside a folder named after
''' the year under PercorsoFilesDB. ConfigurazioniSoftware must be set before any method is called,
''' because every path and the XML reader come from it.
''' </summary>
Public Class Ore
    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware

    Private ReadOnly FunzioniFiles As GestioneFiles
    Public Sub New()
        FunzioniFiles = New GestioneFiles
    End Sub

    ''' <summary>
    ''' Builds an empty table with the fixed eight-column schema and fills it through FastOpenXml
    ''' only if the file exists. A missing month therefore yields an empty table, which SaveOneDay
    ''' fills and writes as a new month file.
    ''' </summary>
    Private Function LoadTable(ByVal NomeFile As String) As DataTable
        Dim Tabella As New DataTable
        With Tabella.Columns
            .Add("Dipendente", GetType(Integer))
            .Add("Commessa", GetType(Integer))
            .Add("Giorno", GetType(Integer))
            .Add("CodiceOrario", GetType(Integer))
            .Add("Giorni", GetType(Double))
            .Add("Ore", GetType(Integer))
            .Add("Minuti", GetType(Integer))
            .Add("Note", GetType(String))
        End With

        If FunzioniFiles.File.TestaEsistenza(NomeFile) Then
            Dim TDaScrivere As New List(Of DataTable)
            TDaScrivere.Add(Tabella)
            ConfigurazioniSoftware.FastOpenXml(TDaScrivere, NomeFile)
            For Each riga As DataRow In Tabella.Rows
                ' Null Giorni and Commessa become 0 here so callers can cast them directly; Load
                ' reads Commessa with DirectCast and no null check, relying on this.
                If riga("Giorni") Is DBNull.Value Then riga("Giorni") = 0
                If riga("Commessa") Is DBNull.Value Then riga("Commessa") = 0
            Next
        End If
        Return Tabella
    End Function

#Region "Carica Orari"
    ''' <summary>
    ''' Walks every month from DataDa to DataA, loads each month file that exists and turns matching
    ''' rows into OraClass items. Anno and Mese come from the file, not from the row. A Dipendente
    ''' or OrarioCodice of 0 means no filter on that column. With OnlyMoreThanZero, rows with no
    ''' days, hours, minutes or note are skipped.
    ''' </summary>
    Public Function Load(DataDa As Date, DataA As Date, Optional OnlyMoreThanZero As Boolean = True, Optional Dipendente As Integer = 0, Optional OrarioCodice As Integer = 0) As List(Of OraClass)
        Dim OreInArchivio As New List(Of OraClass)
        Dim MeseDa As Integer
        Dim MeseA As Integer
        ' Month range per year, for example from day 15 of month 11 in year Y to day 10 of month 2
        ' in year Y+2: year Y gives months 11 to 12, Y+1 gives 1 to 12 and Y+2 gives 1 to 2.
        ' Within a single year it runs from DataDa.Month to DataA.Month.
        For Anno As Integer = DataDa.Year To DataA.Year
            MeseDa = DataDa.Month
            MeseA = DataA.Month
            If Anno <> DataA.Year Then
                If Anno > DataDa.Year Then MeseDa = 1
                MeseA = 12
            ElseIf DataDa.Year <> DataA.Year Then
                MeseDa = 1
            End If
            For Mese As Integer = MeseDa To MeseA
                ' Path is the year folder plus "GestioneOrari " and a two-digit month, so month 3
                ' gives "GestioneOrari 03.xml". SaveOneDay builds the same path, so both must
                ' change together.
                Dim NomeFile As String = ConfigurazioniSoftware.PercorsoFilesDB & Anno & "\GestioneOrari " & Mese.ToString.PadLeft(2, "0"c) & ".xml"
                If FunzioniFiles.File.TestaEsistenza(NomeFile) Then

                    Dim dtGestioneOrari As DataTable = LoadTable(NomeFile)
                    Dim Where As String = String.Empty
                    ' Day bounds apply only in the first and last month of the range; months in
                    ' between are taken whole. Each condition ends with " AND ", and the next
                    ' lines strip the last five characters. An empty Where makes Select return
                    ' every row.
                    If Anno = DataDa.Year AndAlso Mese = DataDa.Month Then Where &= "Giorno >= " & DataDa.Day & " AND "
                    If Anno = DataA.Year AndAlso Mese = DataA.Month Then Where &= "Giorno <= " & DataA.Day & " AND "
                    If Dipendente > 0 Then Where &= "Dipendente = " & Dipendente & " AND "
                    If OrarioCodice > 0 Then Where &= "CodiceOrario = " & OrarioCodice & " AND "
                    If Where.Length > 0 Then Where = Where.Substring(0, Where.Length - 5)

                    Using dtGestioneOrari
                        Dim OreFiltrate As DataRow() = dtGestioneOrari.Select(Where)
                        For Each refOra As DataRow In OreFiltrate
                            Dim Giorni As Double = 0
                            Dim Ore As Integer = 0
                            Dim Minuti As Integer = 0
                            Dim Note As String = String.Empty
                            If refOra("Giorni") IsNot DBNull.Value Then Giorni = DirectCast(refOra("Giorni"), Double)
                            If refOra("Ore") IsNot DBNull.Value Then Ore = DirectCast(refOra("Ore"), Integer)
                            If refOra("Minuti") IsNot DBNull.Value Then Minuti = DirectCast(refOra("Minuti"), Integer)
                            If refOra("Note") IsNot DBNull.Value Then Note = refOra("Note").ToString
                            If OnlyMoreThanZero AndAlso Giorni <= 0 AndAlso Ore <= 0 AndAlso Minuti <= 0 AndAlso Note.Length <= 0 Then Continue For
                            Dim NuovaOra As New OraClass
                            With NuovaOra
                                .Anno = Anno
                                .Mese = Mese
                                If refOra("Dipendente") IsNot DBNull.Value Then .Dipendente = DirectCast(refOra("Dipendente"), Integer)
                                ' Commessa and Giorno are cast without a null check: LoadTable has
                                ' already replaced null Commessa with 0, and Giorno is the day key
                                ' every saved row carries.
                                .Commessa = DirectCast(refOra("Commessa"), Integer)
                                .Giorno = DirectCast(refOra("Giorno"), Integer)
                                If refOra("CodiceOrario") IsNot DBNull.Value Then .CodiceOrario = DirectCast(refOra("CodiceOrario"), Integer)
                                .Giorni = Giorni
                                .Ore = Ore
                                .Minuti = Minuti
                                .Note = Note
                            End With
                            OreInArchivio.Add(NuovaOra)

                        Next
                    End Using
                End If
            Next
        Next
        Return OreInArchivio
    End Function
#End Region

#Region "Totali Dipendente/Commessa"
    ''' <summary>
    ''' Sums entries into totals, one per CodiceOrario. With only Dipendente given (Commessa -1),
    ''' that employee's entries are taken; with only Commessa given (Dipendente 0), that job's
    ''' entries are taken; otherwise both must match. DataDa and DataA left as Nothing are open
    ''' bounds, and both bounds are inclusive.
    ''' </summary>
    Public Function GetTotaliForDipendenteCommessa(OreInArchivio As List(Of OraClass), Optional Dipendente As Integer = 0, Optional Commessa As Integer = -1, Optional DataDa As Date = Nothing, Optional DataA As Date = Nothing, Optional OrarioCodice As Integer = 0, Optional GetCostoRicavo As Boolean = False) As Dictionary(Of String, OrariTotaliClass)
        Dim CostoRicavo As New CostiRicavi
        CostoRicavo.ConfigurazioniSoftware = ConfigurazioniSoftware
        Dim Totali As New Dictionary(Of String, OrariTotaliClass)
        For Each Ora As OraClass In OreInArchivio
            If (Commessa = -1 AndAlso Dipendente > 0 AndAlso Ora.Dipendente = Dipendente) OrElse
               (Dipendente = 0 AndAlso Commessa > -1 AndAlso Ora.Commessa = Commessa) OrElse
                    (Ora.Dipendente = Dipendente AndAlso Ora.Commessa = Commessa) Then
                Dim DataOra As New Date(Ora.Anno, Ora.Mese, Ora.Giorno)
                If (DataDa = Nothing OrElse DataOra >= DataDa) AndAlso (DataA = Nothing OrElse DataOra <= DataA) Then
                    If OrarioCodice = 0 OrElse Ora.CodiceOrario = OrarioCodice Then
                        Dim IdDictionary As String = Ora.CodiceOrario.ToString
                        ' With both employee and job given, code 5, employee 12 and job 3 give the
                        ' key "5_12_3". Otherwise the key is just "5", so all matching entries
                        ' with that code share one total.
                        If Dipendente > 0 AndAlso Commessa > -1 Then IdDictionary &= "_" & Ora.Dipendente.ToString & "_" & Ora.Commessa.ToString
                        Dim refOrari As OrariTotaliClass
                        If Totali.ContainsKey(IdDictionary) Then
                            refOrari = Totali(IdDictionary)
                        Else
                            refOrari = New OrariTotaliClass
                            refOrari.CodiceOrario = Ora.CodiceOrario
                            Totali.Add(IdDictionary, refOrari)
                        End If
                        With refOrari
                            .Giorni += Ora.Giorni
                            .Ore += Ora.Ore
                            ' Minutes are summed as they are and never carried into Ore, so two
                            ' 45-minute entries total 0 hours and 90 minutes.
                            .Minuti += Ora.Minuti
                            ' The rate is looked up per entry date. It is multiplied by Giorni
                            ' when Giorni is above 0, so hours are then ignored; otherwise it is
                            ' multiplied by hours plus minutes as a fraction, e.g. 2 h 30 min at
                            ' rate 20 gives 2.5 × 20 = 50.
                            If GetCostoRicavo = True Then
                                Dim cr As OrariTotaliClass = CostoRicavo.GetCostoRicavo_ForDate(Ora.Dipendente, Ora.CodiceOrario, DataOra, Ora.Commessa)
                                If Ora.Giorni > 0 Then
                                    .Costo += (Ora.Giorni * cr.Costo)
                                    .Ricavo += (Ora.Giorni * cr.Ricavo)
                                Else
                                    .Costo += ((Ora.Ore + Ora.Minuti / 60.0) * cr.Costo)
                                    .Ricavo += ((Ora.Ore + Ora.Minuti / 60.0) * cr.Ricavo)
                                End If
                            End If
                        End With
                    End If
                End If
            End If
        Next
        Return Totali
    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' Replaces one day in the month file with OreLista. It removes every row with that Giorno, for
    ''' all employees and jobs, then adds the list with Giorno forced to the argument and rewrites
    ''' the whole month. An empty list therefore clears the day.
    ''' </summary>
    Public Sub SaveOneDay(OreLista As List(Of OraClass), Giorno As Integer, Mese As Integer, Anno As Integer)
        Dim NomeFile As String = ConfigurazioniSoftware.PercorsoFilesDB & Anno & "\GestioneOrari " & Mese.ToString.PadLeft(2, "0"c) & ".xml"
        Dim DtsGestioneOrari As New DataSet
        Dim dtGestioneOrari As DataTable = LoadTable(NomeFile)
        DtsGestioneOrari.Tables.Add(dtGestioneOrari)
        'Cancello il giorno
        For n As Integer = dtGestioneOrari.Rows.Count - 1 To 0 Step -1
            If CInt(dtGestioneOrari.Rows(n)("Giorno")) = Giorno Then
                dtGestioneOrari.Rows.Remove(dtGestioneOrari.Rows(n))
            End If
        Next
        'Aggiungo nuovamente le ore del giorno
        For Each Ora As OraClass In OreLista
            Dim TempRiga As DataRow
            TempRiga = dtGestioneOrari.Rows.Add
            TempRiga("Dipendente") = Ora.Dipendente
            TempRiga("Commessa") = Ora.Commessa
            TempRiga("Giorno") = Giorno
            TempRiga("CodiceOrario") = Ora.CodiceOrario
            TempRiga("Giorni") = Ora.Giorni
            TempRiga("Ore") = Ora.Ore
            TempRiga("Minuti") = Ora.Minuti
            TempRiga("Note") = Ora.Note
        Next
        ' The year folder may not exist yet on the first save in a new year.
        FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesDB & Anno)
        ' Writes every row of the month with its schema, so the column types are kept in the file.
        DtsGestioneOrari.WriteXml(NomeFile, XmlWriteMode.WriteSchema)
    End Sub
#End Region

End Class
