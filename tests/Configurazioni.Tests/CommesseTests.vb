' Tests for the job archive, job attachments, the activity checks of CommessaClass and
' DipendenteClass, and the CommesseDefinite day records, each on a new empty working folder from
' NuovaConfigurazione. The first test fills dtArchivio through AggiungiCommessa, saves it with
' SaveTable, then reads it through a fresh Commesse on the same ConfigurazioniSoftware, so the
' checks after a reload see what reached the files rather than the table in memory. That test also
' switches off HasGestioneSede on the shared options object part way through, so the later Load
' calls run under that setting.
Imports Xunit

Public Class CommesseTests

    ''' <summary>
    ''' Writes one row straight into the archive table; a date passed as Nothing (the default Date)
    ''' leaves its column unset, which is how a job with no start or end is built.
    ''' </summary>
    Private Shared Sub AggiungiCommessa(Archivio As DataTable, Codice As Integer, Descrizione As String, Cliente As String, Inizio As Date, Fine As Date)
        Dim Riga = Archivio.Rows.Add()
        Riga("Codice") = Codice
        Riga("Descrizione") = Descrizione
        Riga("Cliente") = Cliente
        If Inizio <> Nothing Then Riga("DataInizio") = Inizio
        If Fine <> Nothing Then Riga("DataFine") = Fine
    End Sub

    <Fact>
    Public Sub Commesse_Archivio_SalvaCaricaFiltra()
        Dim cs = NuovaConfigurazione()
        Dim Archivio As New Commesse With {.ConfigurazioniSoftware = cs}
        ' An empty folder must give an empty list; the rows below are added to dtArchivio only
        ' after this Load.
        Assert.Empty(Archivio.Load())
        AggiungiCommessa(Archivio.dtArchivio, 1, "Cantiere Nord", "Acme", New Date(2026, 1, 1), New Date(2026, 3, 31))
        ' Client "acme" differs from "Acme" only by case; GetClienti later lists just "Acme" and
        ' "Beta", so the client list is expected to merge names without regard to case.
        AggiungiCommessa(Archivio.dtArchivio, 2, "Ufficio", "acme", Nothing, Nothing)
        AggiungiCommessa(Archivio.dtArchivio, 3, "Magazzino", "Beta", New Date(2026, 6, 1), Nothing)
        ' OrariValidi and DipendentiValidi are stored as comma-separated text;
        ' GetCommessa_ByCodice must turn "1,2" into {1, 2} and "5" into {5}.
        Archivio.GetCommessaRow(1)("OrariValidi") = "1,2"
        Archivio.GetCommessaRow(1)("DipendentiValidi") = "5"
        Archivio.SaveTable()

        Archivio = New Commesse With {.ConfigurazioniSoftware = cs}
        ' With all three flags on, the test expects three extra entries ahead of the stored jobs,
        ' codes -1, -99 and 0 in that order; the -99 and 0 entries carry texts 904 and 791 of
        ' DescrizioniInLingua, and Commesse_List then holds all six.
        Dim Tutte = Archivio.Load(ShowSede:=True, ShowEmpty:=True, ShowSumOfAll:=True)
        Assert.Equal({-1, -99, 0, 1, 2, 3}, Tutte.Select(Function(c) c.Codice))
        Assert.Equal(cs.DescrizioniInLingua(904), Tutte(1).Descrizione)
        Assert.Equal(cs.DescrizioniInLingua(791), Tutte(2).Descrizione)
        Assert.Equal(6, Archivio.Commesse_List.Count)
        ' Without head-office management the head office is not listed.
        cs.CurrentOptions.HasGestioneSede = False
        ' Without ShowEmpty or ShowSumOfAll the 0 and -99 entries are absent too, leaving only the
        ' stored jobs.
        Assert.Equal({1, 2, 3}, Archivio.Load(ShowSede:=True).Select(Function(c) c.Codice))
        ' Open or unset dates count as no limit.
        Assert.Equal({1, 2}, Archivio.Load(OnlyAttiveAtDate:=New Date(2026, 2, 15)).Select(Function(c) c.Codice))
        ' On 15 February 2026 job 3 has not begun (1 June); on 1 July job 1 has ended (31 March)
        ' while job 3 has no end; job 2, with neither date, is active on both days.
        Assert.Equal({2, 3}, Archivio.Load(OnlyAttiveAtDate:=New Date(2026, 7, 1)).Select(Function(c) c.Codice))
        ' The first argument is a sort expression, so descending description gives Ufficio,
        ' Magazzino, Cantiere Nord.
        Assert.Equal({"Ufficio", "Magazzino", "Cantiere Nord"}, Archivio.Load("Descrizione DESC").Select(Function(c) c.Descrizione))

        Dim Nord = Archivio.GetCommessa_ByCodice(1)
        Assert.Equal("Acme", Nord.Cliente)
        Assert.Equal(New Date(2026, 1, 1), Nord.DataInizio)
        Assert.Equal(New Date(2026, 3, 31), Nord.DataFine)
        Assert.Equal({1, 2}, Nord.OrariValidi)
        Assert.Equal({5}, Nord.DipendentiValidi)
        ' An unknown code returns an empty CommessaClass with Codice 0 rather than Nothing.
        Assert.Equal(0, Archivio.GetCommessa_ByCodice(9).Codice)
        ' With codes 1, 2 and 3 taken, the next free code expected is 4.
        Assert.Equal(4, Archivio.GetFreeNumber)
        Assert.Equal({"Acme", "Beta"}, Archivio.GetClienti.Cast(Of String))

        Archivio.GetCommessaRow(2)("Note") = "Secondo piano"
        Archivio.SaveTable()
        ' Each new Commesse reads the note straight from the file without a prior Load, checking
        ' both that SaveTable wrote it and that both getters load the archive by themselves.
        Assert.Equal("Secondo piano", New Commesse With {.ConfigurazioniSoftware = cs}.GetCommessa_ByCodice(2).Note)
        Assert.Equal("Secondo piano", New Commesse With {.ConfigurazioniSoftware = cs}.GetCommessaRow(2)("Note"))
        ' With dtArchivio cleared, Load must read the file again and still find the three jobs.
        Archivio.dtArchivio = Nothing
        Assert.Equal(3, Archivio.Load().Count)
    End Sub

    <Fact>
    Public Sub Attivita_EstremiInclusi_DateUgualiSoloQuelGiorno()
        ' Both ends of the period count as active, and with start equal to end a time later that
        ' same day is still active, so for jobs only the date part decides.
        Dim Commessa As New CommessaClass With {.DataInizio = New Date(2026, 3, 1), .DataFine = New Date(2026, 3, 31)}
        Assert.True(Commessa.IsAttiva(New Date(2026, 3, 1)))
        Assert.True(Commessa.IsAttiva(New Date(2026, 3, 31)))
        Assert.False(Commessa.IsAttiva(New Date(2026, 4, 1)))
        Assert.False(Commessa.IsAttiva(New Date(2026, 2, 28)))
        Commessa.DataFine = Commessa.DataInizio
        Assert.True(Commessa.IsAttiva(New Date(2026, 3, 1, 8, 0, 0)))
        Assert.False(Commessa.IsAttiva(New Date(2030, 1, 1)))

        ' For employees the dismissal day counts but 08:00 on it does not, so the end is compared
        ' with its time; yet when hiring and dismissal fall on the same day, 08:00 that day is
        ' still active.
        Dim Dipendente As New DipendenteClass With {.DataAssunzione = New Date(2026, 3, 1), .DataLicenziamento = New Date(2026, 3, 31)}
        Assert.True(Dipendente.IsAttivo(New Date(2026, 3, 31)))
        Assert.False(Dipendente.IsAttivo(New Date(2026, 3, 31, 8, 0, 0)))
        Dipendente.DataLicenziamento = Dipendente.DataAssunzione
        Assert.True(Dipendente.IsAttivo(New Date(2026, 3, 1, 8, 0, 0)))
        Assert.False(Dipendente.IsAttivo(New Date(2026, 3, 2)))
        Assert.False(Dipendente.IsAttivo(New Date(2026, 2, 28)))
        ' With no dismissal date the employee is active from hiring onward, but never before it.
        Dipendente.DataLicenziamento = Nothing
        Assert.True(Dipendente.IsAttivo(New Date(2030, 1, 1)))
        Assert.False(Dipendente.IsAttivo(New Date(2026, 2, 28)))
    End Sub

    <Fact>
    Public Sub Commesse_Allegati_SalvaCaricaElimina()
        ' Saving for job 1 a second time replaces its list instead of appending, and deleting job
        ' 1's attachments leaves job 2's untouched.
        Dim Archivio As New Commesse With {.ConfigurazioniSoftware = NuovaConfigurazione()}
        Assert.True(Archivio.SaveAllegati(1, New List(Of AllegatoCommessaClass) From {
            New AllegatoCommessaClass With {.Descrizione = "Progetto", .FileName = "progetto.dwg"},
            New AllegatoCommessaClass With {.Descrizione = "Offerta", .FileName = "offerta.pdf"}}))
        Archivio.SaveAllegati(2, New List(Of AllegatoCommessaClass) From {New AllegatoCommessaClass With {.Descrizione = "Foto", .FileName = "foto.jpg"}})
        Assert.Equal({"progetto.dwg", "offerta.pdf"}, Archivio.LoadAllegati(1).Select(Function(a) a.FileName))

        Archivio.SaveAllegati(1, New List(Of AllegatoCommessaClass) From {New AllegatoCommessaClass With {.Descrizione = "Variante", .FileName = "variante.dwg"}})
        Assert.Equal({"Variante"}, Archivio.LoadAllegati(1).Select(Function(a) a.Descrizione))
        Archivio.DeleteAllegati(1)
        Assert.Empty(Archivio.LoadAllegati(1))
        Assert.Equal("foto.jpg", Archivio.LoadAllegati(2).Single.FileName)
    End Sub

    <Fact>
    Public Sub CommesseDefinite_SaveOneDay_Load()
        Dim Definite As New CommesseDefinite With {.ConfigurazioniSoftware = NuovaConfigurazione()}
        ' Each string is a pair joined by "#"; the duplicate "12#7" within one call is stored
        ' once, and Load returns keys with the day of the month in front, as "5#12#7".
        Definite.SaveOneDay(New Date(2026, 3, 5), New List(Of String) From {"12#7", "12#7", "13#7"})
        Definite.SaveOneDay(New Date(2026, 3, 6), New List(Of String) From {"12#7"})
        ' A pair already on file for the day is not stored again.
        Definite.SaveOneDay(New Date(2026, 3, 5), New List(Of String) From {"13#7"})

        Assert.Equal({"5#12#7", "5#13#7", "6#12#7"}, Definite.Load(2026, 3).OrderBy(Function(k) k))
        ' Load filters by year and month, so April has no keys.
        Assert.Empty(Definite.Load(2026, 4))
        ' A pair with a part that is not a number must raise an error, and the three keys already
        ' stored for March must stay unchanged.
        Assert.ThrowsAny(Of Exception)(Sub() Definite.SaveOneDay(New Date(2026, 3, 7), New List(Of String) From {"12#x"}))
        Assert.Equal(3, Definite.Load(2026, 3).Count)
    End Sub

End Class
