' Covers cost and revenue rates per employee and the stored hours. CostiRicavi picks the rate
' valid on a date and prefers a job's own rate. Ore saves whole days, loads across month and year
' boundaries and totals hours using those rates. A new CostiRicavi or Ore on the same
' configuration rereads what an earlier one saved, so the tests see what reached disk.
' FindFreeCode counts only rows already loaded into its object.
Imports Xunit

Public Class OreTests

    Private Shared Function Costo(Dipendente As Integer, ID As Integer, Dal As Date, Commessa As Integer, Orario As Integer, Importo As Double) As CostoRicavoClass
        ' Ricavo is always half again the Costo, so an amount of 12 gives a revenue of 18.
        Return New CostoRicavoClass With {.DipendenteID = Dipendente, .ID = ID, .DataDa = Dal, .CommessaID = Commessa, .OrarioID = Orario, .Costo = Importo, .Ricavo = Importo * 1.5}
    End Function

    <Fact>
    Public Sub CostiRicavi_SalvaCercaElimina()
        Dim cs = NuovaConfigurazione()
        Dim Costi As New CostiRicavi With {.ConfigurazioniSoftware = cs}
        Costi.Save(New List(Of CostoRicavoClass) From {
            Costo(7, 1, New Date(2026, 1, 1), -1, 1, 10),
            Costo(7, 2, New Date(2026, 3, 1), -1, 1, 12),
            Costo(7, 3, New Date(2026, 1, 1), 4, 1, 20),
            Costo(8, 1, New Date(2026, 1, 1), -1, 1, 9)})

        Costi = New CostiRicavi With {.ConfigurazioniSoftware = cs}
        ' Employee 7's rows come back with the one starting in March first.
        Assert.Equal({2, 1, 3}, Costi.GetCostiRicavi_ForDipendente(7).Select(Function(c) c.ID))
        ' On 15 February only ID 1 has started, so the cost is 10.
        Assert.Equal(10, Costi.GetCostoRicavo_ForDate(7, 1, New Date(2026, 2, 15)).Costo)
        ' By April, ID 2 (from 1 March) applies, so the revenue is 12 × 1.5 = 18.
        Assert.Equal(18, Costi.GetCostoRicavo_ForDate(7, 1, New Date(2026, 4, 15)).Ricavo)
        ' A job's own rate comes before the generic one, even a newer generic one.
        Assert.Equal(20, Costi.GetCostoRicavo_ForDate(7, 1, New Date(2026, 4, 15), 4).Costo)
        ' Before every start date, and for an hour type with no rate, the result carries a cost of
        ' 0.
        Assert.Equal(0, Costi.GetCostoRicavo_ForDate(7, 1, New Date(2025, 12, 31)).Costo)
        Assert.Equal(0, Costi.GetCostoRicavo_ForDate(7, 2, New Date(2026, 4, 15)).Costo)
        ' IDs 1 to 3 are used for employee 7, so 4 comes next.
        Assert.Equal(4, Costi.FindFreeCode(7))

        ' Saving an ID again replaces its row.
        Costi.Save(New List(Of CostoRicavoClass) From {Costo(7, 2, New Date(2026, 3, 1), -1, 1, 13)})
        Assert.Equal(13, New CostiRicavi With {.ConfigurazioniSoftware = cs}.GetCostoRicavo_ForDate(7, 1, New Date(2026, 4, 15)).Costo)
        ' Two employees' rows with the same ID are each replaced.
        Costi.Save(New List(Of CostoRicavoClass) From {Costo(7, 1, New Date(2026, 1, 1), -1, 1, 11), Costo(8, 1, New Date(2026, 1, 1), -1, 1, 8)})

        Costi = New CostiRicavi With {.ConfigurazioniSoftware = cs}
        ' A fresh object has loaded nothing for employee 8 and offers code 1. After
        ' LoadAllCostiRicaviDipendenti it sees ID 1 and offers 2.
        Assert.Equal(1, Costi.FindFreeCode(8))
        Costi.LoadAllCostiRicaviDipendenti()
        Assert.Equal(2, Costi.FindFreeCode(8))

        Costi.DeleteForDipendente(7)
        Assert.Empty(New CostiRicavi With {.ConfigurazioniSoftware = cs}.GetCostiRicavi_ForDipendente(7))
        ' Only employee 8's row is left, with the cost of 8 from the last save.
        Assert.Equal(8, Assert.Single(New CostiRicavi With {.ConfigurazioniSoftware = cs}.GetCostiRicavi_ForDipendente(8)).Costo)
    End Sub

    <Fact>
    Public Sub Ore_SalvaGiorno_CaricaTraMesiEAnni_Totali()
        Dim cs = NuovaConfigurazione()
        Dim Archivio As New Ore With {.ConfigurazioniSoftware = cs}
        ' The numbers after the list are day, month and year, and every entry in the list is
        ' stored under that date.
        Archivio.SaveOneDay(New List(Of OraClass) From {
            New OraClass With {.Dipendente = 1, .Commessa = 2, .CodiceOrario = 1, .Ore = 8},
            New OraClass With {.Dipendente = 2, .Commessa = 2, .CodiceOrario = 1, .Ore = 4, .Minuti = 30}}, 31, 12, 2025)
        Archivio.SaveOneDay(New List(Of OraClass) From {New OraClass With {.Dipendente = 1, .Commessa = 3, .CodiceOrario = 2, .Giorni = 1}}, 2, 1, 2026)
        ' This entry has no hours, minutes or days. It counts only when OnlyMoreThanZero is False,
        ' which is why the second Load returns 5 rows instead of 4.
        Archivio.SaveOneDay(New List(Of OraClass) From {New OraClass With {.Dipendente = 3, .Commessa = 2, .CodiceOrario = 1}}, 10, 1, 2026)
        Archivio.SaveOneDay(New List(Of OraClass) From {New OraClass With {.Dipendente = 1, .Commessa = 2, .CodiceOrario = 1, .Ore = 6}}, 15, 2, 2026)
        ' Saving a day again replaces that day only.
        Archivio.SaveOneDay(New List(Of OraClass) From {New OraClass With {.Dipendente = 1, .Commessa = 2, .CodiceOrario = 1, .Ore = 7, .Note = "Collaudo"}}, 15, 2, 2026)

        Dim Tutte = Archivio.Load(New Date(2025, 12, 30), New Date(2026, 2, 15))
        Assert.Equal({"2025-12-31", "2025-12-31", "2026-1-2", "2026-2-15"}, Tutte.Select(Function(o) o.Anno & "-" & o.Mese & "-" & o.Giorno))
        Assert.Equal("Collaudo", Tutte(3).Note)
        Assert.Equal(5, Archivio.Load(New Date(2025, 12, 30), New Date(2026, 2, 15), OnlyMoreThanZero:=False).Count)
        ' Day bounds hold in the first and last month only.
        Assert.Equal({2}, Archivio.Load(New Date(2026, 1, 1), New Date(2026, 2, 14)).Select(Function(o) o.Giorno))
        ' Both 31 December rows fall after day 30.
        Assert.Empty(Archivio.Load(New Date(2025, 12, 1), New Date(2025, 12, 30)))
        Assert.Equal({2}, Archivio.Load(New Date(2025, 1, 1), New Date(2026, 12, 31), Dipendente:=2).Select(Function(o) o.Dipendente))
        Assert.Equal({3}, Archivio.Load(New Date(2025, 1, 1), New Date(2026, 12, 31), OrarioCodice:=2).Select(Function(o) o.Commessa))

        Call New CostiRicavi With {.ConfigurazioniSoftware = cs}.Save(New List(Of CostoRicavoClass) From {
            Costo(1, 1, New Date(2025, 1, 1), -1, 1, 10), Costo(1, 2, New Date(2025, 1, 1), -1, 2, 100), Costo(2, 1, New Date(2025, 1, 1), -1, 1, 10)})

        ' One employee: one total per hour type; days times the rate, else hours and minutes.
        Dim PerDipendente = Archivio.GetTotaliForDipendenteCommessa(Tutte, Dipendente:=1, GetCostoRicavo:=True)
        ' Employee 1, type 1: 8 hours on 31 December plus the replaced 7 on 15 February make 15.
        ' At rate 10 that costs 150.
        Assert.Equal(15, PerDipendente("1").Ore)
        Assert.Equal(150, PerDipendente("1").Costo)
        ' Type 2 was booked as one day, so the cost is 1 × 100 and the revenue 150.
        Assert.Equal(100, PerDipendente("2").Costo)
        Assert.Equal(150, PerDipendente("2").Ricavo)
        ' One job, every employee, within dates.
        Dim PerCommessa = Archivio.GetTotaliForDipendenteCommessa(Tutte, Commessa:=2, DataA:=New Date(2025, 12, 31), GetCostoRicavo:=True)
        ' Job 2 up to 31 December: 8 hours plus 4 hours 30 minutes. The cost is 8 × 10 + 4.5 × 10
        ' = 125.
        Assert.Equal(12, PerCommessa("1").Ore)
        Assert.Equal(30, PerCommessa("1").Minuti)
        Assert.Equal(125, PerCommessa("1").Costo)
        ' Employee and job together: keyed by hour type, employee and job; no costs unless asked.
        Dim Entrambi = Archivio.GetTotaliForDipendenteCommessa(Tutte, Dipendente:=1, Commessa:=2)
        Assert.Equal({"1_1_2"}, Entrambi.Keys)
        Assert.Equal(0, Entrambi("1_1_2").Costo)
    End Sub

End Class
