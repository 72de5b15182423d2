' Tests for the employee archive: its main table, standard hours, residual hours and attachments,
' each on a new empty working folder. Rows go in through AggiungiDipendente or the Save methods,
' and checks on stored data come after building a new Dipendenti on the same
' ConfigurazioniSoftware, so they read what reached the files. The delete and replace tests keep
' data for a second employee or a second job on file to show that each change is limited to the
' key it was given.
Imports Xunit

Public Class DipendentiTests

    ''' <summary>
    ''' A Nothing text leaves its column unset; Bianchi gets no qualification, so GetQualifiche must
    ''' skip that blank.
    ''' </summary>
    Private Shared Sub AggiungiDipendente(Archivio As DataTable, Codice As Integer, Cognome As String, Nome As String, Squadra As String, Contratto As String, Qualifica As String)
        Dim Riga = Archivio.Rows.Add()
        Riga("Codice") = Codice
        Riga("Cognome") = Cognome
        Riga("Nome") = Nome
        If Squadra IsNot Nothing Then Riga("Squadra") = Squadra
        If Contratto IsNot Nothing Then Riga("ContrattoDescrizione") = Contratto
        If Qualifica IsNot Nothing Then Riga("Qualifica") = Qualifica
    End Sub

    <Fact>
    Public Sub Dipendenti_Archivio_SalvaCaricaCerca()
        Dim cs = NuovaConfigurazione()
        Dim Archivio As New Dipendenti With {.ConfigurazioniSoftware = cs}
        Assert.Empty(Archivio.Load())
        AggiungiDipendente(Archivio.dtArchivio, 1, "Rossi", "Mario", "A", "Edile", "Operaio")
        ' Team "b" and contract "edile " differ from other rows only by case or a trailing space,
        ' which the distinct-value checks at the end rely on.
        AggiungiDipendente(Archivio.dtArchivio, 3, "D'Angelo", "Anna", "b", "edile ", "Impiegato")
        AggiungiDipendente(Archivio.dtArchivio, 2, "Bianchi", "Luca", "B", "Commercio", Nothing)
        With Archivio.GetDipendenteRow(1)
            .Item("DataAssunzione") = New Date(2020, 2, 1)
            .Item("TipoAssunzione") = DipendenteTipoAssunzione.Determinato
            .Item("Foto") = "rossi.jpg"
        End With
        Archivio.SaveTable()

        Archivio = New Dipendenti With {.ConfigurazioniSoftware = cs}
        ' The argument is a sort expression; "Cognome, Nome" gives Bianchi, D'Angelo, Rossi, and
        ' the apostrophe in D'Angelo is then also used in the name lookup.
        Assert.Equal({"Bianchi", "D'Angelo", "Rossi"}, Archivio.Load("Cognome, Nome").Select(Function(d) d.Cognome))
        Dim Rossi = Archivio.GetDipendente_ByID(1)
        Assert.Equal("Mario", Rossi.Nome)
        Assert.Equal(New Date(2020, 2, 1), Rossi.DataAssunzione)
        ' The enum is stored and read back as its Integer value, hence the CInt.
        Assert.Equal(CInt(DipendenteTipoAssunzione.Determinato), Rossi.TipoAssunzione)
        Assert.Equal("rossi.jpg", Rossi.Foto)
        ' An unknown code, like an unmatched surname and name pair, gives an employee with Codice
        ' 0, while GetDipendenteRow for an unknown code gives Nothing.
        Assert.Equal(0, Archivio.GetDipendente_ByID(9).Codice)
        Assert.Equal(3, Archivio.GetDipendente_ByCognomeNome("D'Angelo", "Anna").Codice)
        Assert.Equal(0, Archivio.GetDipendente_ByCognomeNome("D'Angelo", "Mario").Codice)
        ' Codes were added as 1, 3, 2; with 3 the highest in use, the free code expected is 4.
        Assert.Equal(4, Archivio.GetFreeNumber)

        Archivio.GetDipendenteRow(2)("Matricola") = "M-2"
        Archivio.SaveTable()
        Archivio = New Dipendenti With {.ConfigurazioniSoftware = cs}
        Assert.Equal("M-2", Archivio.GetDipendente_ByID(2).Matricola)
        Assert.Null(Archivio.GetDipendenteRow(9))
        Archivio.dtArchivio = Nothing
        ' With dtArchivio cleared, Load must read the file again and still find all three
        ' employees.
        Assert.Equal(3, Archivio.Load().Count)

        ' Distinct values, trimmed, compared without case, blanks left out.
        Assert.Equal({"Commercio", "Edile"}, Archivio.GetContrattiDescrizioni.Cast(Of String))
        Dim Squadre = Archivio.GetSquadre(ShowAll:=True).Cast(Of String).ToList
        ' With ShowAll the list starts with text 901 ahead of the teams; the comparison is
        ' upper-cased because the test does not fix whether "b" or "B" is the one kept.
        Assert.Equal({cs.DescrizioniInLingua(901).ToUpper, "A", "B"}, Squadre.Select(Function(s) s.ToUpper))
        Assert.Equal({"Impiegato", "Operaio"}, Archivio.GetQualifiche.Cast(Of String))
    End Sub

    <Fact>
    Public Sub Dipendenti_OreStandard_SalvaCaricaElimina()
        Dim cs = NuovaConfigurazione()
        Dim Archivio As New Dipendenti With {.ConfigurazioniSoftware = cs}
        ' Deleting for an employee with nothing stored, on a folder with no file yet, must not
        ' fail.
        Archivio.OreStandard_DeleteByParameter(5)
        ' The first two rows belong to employee 5, one for job 3 and one left at job 0; the third
        ' belongs to employee 6.
        Assert.True(Archivio.SaveOreStandard(New List(Of OrarioStandardClass) From {
            New OrarioStandardClass With {.DipendenteCodice = 5, .CommessaCodice = 3, .CodiceOrario = 1, .Giorno = 2, .Ore = 4, .Minuti = 30},
            New OrarioStandardClass With {.DipendenteCodice = 5, .CodiceOrario = 1, .Giorno = 1, .Ore = 8},
            New OrarioStandardClass With {.DipendenteCodice = 6, .CodiceOrario = 1, .Giorno = 1, .Ore = 6}}))

        Archivio = New Dipendenti With {.ConfigurazioniSoftware = cs}
        Dim Ore = Archivio.LoadOreStandard(5)
        ' Rows come back ordered by day, not in save order: day 1 with 8 hours, then day 2 with 4
        ' hours 30.
        Assert.Equal({1, 2}, Ore.Select(Function(o) o.Giorno))
        Assert.Equal(8, Ore(0).Ore)
        Assert.Equal(30, Ore(1).Minuti)
        ' The second argument narrows the result to one job.
        Assert.Equal({3}, Archivio.LoadOreStandard(5, 3).Select(Function(o) o.CommessaCodice))

        ' Job 0 alone is removed; the other job and the other employee stay.
        Archivio.OreStandard_DeleteByParameter(5, 0)
        Archivio = New Dipendenti With {.ConfigurazioniSoftware = cs}
        Assert.Equal({3}, Archivio.LoadOreStandard(5).Select(Function(o) o.CommessaCodice))
        Assert.Single(Archivio.LoadOreStandard(6))
    End Sub

    <Fact>
    Public Sub Dipendenti_OrariResidui_SostituisceSoloIlDipendente()
        Dim cs = NuovaConfigurazione()
        Dim Archivio As New Dipendenti With {.ConfigurazioniSoftware = cs}
        ' Saved out of date order; LoadOrariResidui returns them by DataDa, so the January row
        ' comes first with its 15 minutes.
        Assert.True(Archivio.SaveOrariResidui(5, New List(Of OrarioResiduoClass) From {
            New OrarioResiduoClass With {.DataDa = New Date(2026, 7, 1), .DataA = New Date(2026, 12, 31), .OrarioCodice = 2, .Giorni = 1.5},
            New OrarioResiduoClass With {.DataDa = New Date(2026, 1, 1), .DataA = New Date(2026, 6, 30), .OrarioCodice = 2, .Ore = 3, .Minuti = 15}}))
        Archivio.SaveOrariResidui(6, New List(Of OrarioResiduoClass) From {New OrarioResiduoClass With {.OrarioCodice = 4, .Giorni = 2}})

        Archivio = New Dipendenti With {.ConfigurazioniSoftware = cs}
        Dim Residui = Archivio.LoadOrariResidui(5)
        Assert.Equal({New Date(2026, 1, 1), New Date(2026, 7, 1)}, Residui.Select(Function(r) r.DataDa))
        Assert.Equal(15, Residui(0).Minuti)
        Assert.Equal(1.5, Residui(1).Giorni)

        ' Saving again for employee 5 replaces all its rows with the single one of type 3, and
        ' employee 6's row is kept.
        Archivio.SaveOrariResidui(5, New List(Of OrarioResiduoClass) From {New OrarioResiduoClass With {.OrarioCodice = 3, .Ore = 1}})
        Archivio = New Dipendenti With {.ConfigurazioniSoftware = cs}
        Assert.Equal({3}, Archivio.LoadOrariResidui(5).Select(Function(r) r.OrarioCodice))
        Archivio.DeleteOrariResidui(5)

        Archivio = New Dipendenti With {.ConfigurazioniSoftware = cs}
        Assert.Empty(Archivio.LoadOrariResidui(5))
        ' DeleteOrariResidui removes employee 5 alone; employee 6 keeps its 2 days.
        Assert.Equal(2, Archivio.LoadOrariResidui(6).Single.Giorni)
    End Sub

    <Fact>
    Public Sub Dipendenti_Allegati_SalvaCaricaElimina()
        Dim cs = NuovaConfigurazione()
        Dim Archivio As New Dipendenti With {.ConfigurazioniSoftware = cs}
        ' Files come back in the order saved, and deleting employee 5's attachments must leave
        ' employee 6's in place.
        Assert.True(Archivio.SaveAllegati(5, New List(Of AllegatoDipendenteClass) From {
            New AllegatoDipendenteClass With {.Descrizione = "Contratto", .FileName = "contratto.pdf"},
            New AllegatoDipendenteClass With {.Descrizione = "Visita", .FileName = "visita.pdf"}}))
        Archivio.SaveAllegati(6, New List(Of AllegatoDipendenteClass) From {New AllegatoDipendenteClass With {.Descrizione = "Corso", .FileName = "corso.pdf"}})

        Archivio = New Dipendenti With {.ConfigurazioniSoftware = cs}
        Assert.Equal({"contratto.pdf", "visita.pdf"}, Archivio.LoadAllegati(5).Select(Function(a) a.FileName))
        Archivio.DeleteAllegati(5)

        Archivio = New Dipendenti With {.ConfigurazioniSoftware = cs}
        Assert.Empty(Archivio.LoadAllegati(5))
        Assert.Equal("Corso", Archivio.LoadAllegati(6).Single.Descrizione)
    End Sub

End Class
