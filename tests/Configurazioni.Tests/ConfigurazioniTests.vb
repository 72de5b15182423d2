' Tests for ConfigurazioniSoftware and what it builds: its working folders, the options in
' CurrentOptions and user data in CurrentUser, language texts, GlobalCollections and
' ConstantsClass. Round-trip tests set values, call Save or Write, then build a second
' ConfigurazioniSoftware on the same MainDirectory, so the assertions see only what went into its
' files. One test writes Parametri.xml by hand as Codice/Valore rows to check how loading treats
' bad, lower-case and unknown entries. The culture test changes the thread culture and restores it
' in Finally, since the tests share it and run one at a time.
Imports System.Globalization
Imports Xunit

Public Class ConfigurazioniTests

    <Fact>
    Public Sub ConfigurazioniSoftware_CreaCartelle_CaricaOpzioniUtente_Testi()
        Dim cs = NuovaConfigurazione()

        ' Every folder path must end with a backslash, so callers can append file names directly,
        ' as the load test does with PercorsoFilesXML & "Parametri.xml"; the constructor must also
        ' have created each folder.
        For Each Cartella In {cs.MainDirectory, cs.PercorsoFilesXML, cs.PercorsoFilesDB, cs.PercorsoFilesCostiRicavi}
            Assert.EndsWith("\", Cartella)
            Assert.True(IO.Directory.Exists(Cartella))
        Next
        ' The options and user objects point back to this same configuration, and on an empty
        ' folder neither has data; the language still gets a value from the culture.
        Assert.Same(cs, cs.CurrentOptions.ConfigurazioniSoftware)
        Assert.False(cs.CurrentOptions.HasData)
        Assert.Contains(cs.CurrentOptions.LinguaUtente, {"ITALIANO", "ENGLISH"})
        Assert.Same(cs, cs.CurrentUser.ConfigurazioniSoftware)
        Assert.False(cs.CurrentUser.HasData)
        ' The trial and licence objects of the user must use the file names the configuration
        ' exposes.
        Assert.Equal(cs.FileTrial, cs.CurrentUser.Trial.FileName)
        Assert.Equal(cs.FileLicenza, cs.CurrentUser.License.FileName)

        cs.CurrentOptions.LinguaUtente = "ITALIANO"
        ' Text 85 follows the current language on each call, so changing LinguaUtente changes the
        ' result with no reload.
        Assert.Equal("Gennaio", cs.DescrizioniInLingua(85))
        cs.CurrentOptions.LinguaUtente = "ENGLISH"
        Assert.Equal("January", cs.DescrizioniInLingua(85))
        Assert.Equal("Warning", cs.DescrizioniInLingua(cs.Constants.Messages.Attenzione))
        ' An unknown text code gives an empty string, not an error.
        Assert.Equal(String.Empty, cs.DescrizioniInLingua(99999))
    End Sub

    <Fact>
    Public Sub Opzioni_SaveLoad_Roundtrip()
        Dim cs = NuovaConfigurazione()
        With cs.CurrentOptions
            .LinguaUtente = "ITALIANO"
            .DataTestAggiornamenti = New Date(2026, 3, 4)
            .DataUltimoBackup = New Date(2025, 11, 30)
            .PercorsoBackup = "C:\Backup"
            .ConnessioneTipo = 1
            .ConnessioneString = "Data Source=127.0.0.1"
            .HasGestioneSede = False
            .HasNC4Tested = True
            .CanSendMail = False
            .TipoVisualizzazione = "ESTESA"
            .CommesseOrdineVisualizza = "Descrizione"
            ' Save writes every option set above; the reread object must match each one.
            .Save()
        End With

        Dim Riletta = New ConfigurazioniSoftware(cs.MainDirectory).CurrentOptions
        With Riletta
            Assert.True(.HasData)
            Assert.Equal("ITALIANO", .LinguaUtente)
            Assert.Equal(New Date(2026, 3, 4), .DataTestAggiornamenti)
            Assert.Equal(New Date(2025, 11, 30), .DataUltimoBackup)
            Assert.Equal("C:\Backup", .PercorsoBackup)
            Assert.Equal(1, .ConnessioneTipo)
            Assert.Equal("Data Source=127.0.0.1", .ConnessioneString)
            Assert.False(.HasGestioneSede)
            Assert.True(.HasNC4Tested)
            Assert.False(.CanSendMail)
            Assert.Equal("ESTESA", .TipoVisualizzazione)
            Assert.Equal("Descrizione", .CommesseOrdineVisualizza)
            ' RicercaDipendenteTipo was never set, so this checks that its default, Contiene,
            ' survives the save and reload.
            Assert.Equal(RicercaTipoEnum.Contiene, .RicercaDipendenteTipo)
        End With
    End Sub

    <Fact>
    Public Sub Opzioni_SenzaFile_LinguaDallaCultura()
        Dim Cultura = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' With no options file only the culture decides the language: it-IT gives ITALIANO and
            ' en-US gives ENGLISH.
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
            Assert.Equal("ITALIANO", NuovaConfigurazione().CurrentOptions.LinguaUtente)
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            Assert.Equal("ENGLISH", NuovaConfigurazione().CurrentOptions.LinguaUtente)
        Finally
            ' Restored in Finally because the culture belongs to the thread, and a failed
            ' assertion would otherwise leave it changed for later tests.
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

    <Fact>
    Public Sub Opzioni_Load_ValoriErratiOIgnoti()
        Dim cs = NuovaConfigurazione()
        ' The table is named Table1 and written with its schema, the shape of Parametri.xml that
        ' the loader is given here.
        Dim Parametri As New DataTable("Table1")
        Parametri.Columns.Add("Codice", GetType(String))
        Parametri.Columns.Add("Valore", GetType(String))
        ' "ieri" is not a date, "n" is not Y, "CODICE NUOVO" is an unknown code and "italiano" is
        ' lower case.
        Parametri.Rows.Add("LAST BACKUP", "ieri")
        Parametri.Rows.Add("NC4-TESTED", "n")
        Parametri.Rows.Add("CODICE NUOVO", "x")
        Parametri.Rows.Add("LINGUA", "italiano")
        Parametri.Rows.Add("RICERCA DIPENDENTE TIPO", "0")
        Dim ds As New DataSet
        ds.Tables.Add(Parametri)
        ds.WriteXml(cs.PercorsoFilesXML & "Parametri.xml", XmlWriteMode.WriteSchema)

        ' A bad date keeps the default, only Y sets a flag, unknown codes are passed over.
        Dim Prima = Now
        Dim Opzioni = New ConfigurazioniSoftware(cs.MainDirectory).CurrentOptions
        ' A bad backup date leaves the default, which falls at the time of loading, hence the
        ' window from one minute before Prima up to Now.
        Assert.InRange(Opzioni.DataUltimoBackup, Prima.AddMinutes(-1), Now)
        Assert.False(Opzioni.HasNC4Tested)
        ' The language read from file is upper-cased: "italiano" becomes ITALIANO.
        Assert.Equal("ITALIANO", Opzioni.LinguaUtente)

        ' A connection type that is not a number stops the loading.
        Parametri.Rows.Add("CONNESSIONE TIPO", "SQL")
        ds.WriteXml(cs.PercorsoFilesXML & "Parametri.xml", XmlWriteMode.WriteSchema)
        ' Unlike the bad date, this error is not absorbed: the constructor itself throws
        ' FormatException.
        Assert.Throws(Of FormatException)(Function() New ConfigurazioniSoftware(cs.MainDirectory))
    End Sub

    <Fact>
    Public Sub User_WriteRead_Roundtrip()
        Dim cs = NuovaConfigurazione()
        With cs.CurrentUser
            .Mail = "mario.rossi@example.com"
            .Cognome = "Rossi"
            .Nome = "Mario"
            .RagioneSociale = "Rossi S.r.l."
            .PartitaIva = "01234567890"
            .Citta = "Milano"
            .Richieste = "Nessuna"
            ' Write stores the user fields; on reading them back, Fax, never set, must come out as
            ' an empty string rather than Nothing.
            .Write()
        End With

        Dim Riletto = New ConfigurazioniSoftware(cs.MainDirectory).CurrentUser
        Assert.True(Riletto.HasData)
        Assert.Equal("mario.rossi@example.com", Riletto.Mail)
        Assert.Equal("Rossi", Riletto.Cognome)
        Assert.Equal("Mario", Riletto.Nome)
        Assert.Equal("Rossi S.r.l.", Riletto.RagioneSociale)
        Assert.Equal("01234567890", Riletto.PartitaIva)
        Assert.Equal("Milano", Riletto.Citta)
        Assert.Equal("Nessuna", Riletto.Richieste)
        Assert.Equal(String.Empty, Riletto.Fax)
    End Sub

    <Fact>
    Public Sub GlobalCollections_MesiOreTipiAssunzione()
        Dim cs = NuovaConfigurazione()
        cs.CurrentOptions.LinguaUtente = "ITALIANO"
        ' GlobalCollections takes its texts from the configuration, so the month names follow
        ' LinguaUtente, set here to Italian.
        Dim Collezioni As New GlobalCollections With {.ConfigurazioniSoftware = cs}

        Dim Mesi = Collezioni.LoadMesi
        Assert.Equal(Enumerable.Range(1, 12), Mesi.Select(Function(m) m.ID))
        Assert.Equal("Gennaio", Mesi(0).Descrizione)
        Assert.Equal("Dicembre", Mesi(11).Descrizione)

        Dim Ore = Collezioni.LoadOre
        ' Half-hour steps over one day give 24 × 2 = 48 entries, from 00:00 as the first Key to
        ' 23:30 as the last Descrizione.
        Assert.Equal(48, Ore.Count)
        Assert.Equal({"00:00", "00:30", "01:00"}, Ore.Take(3).Select(Function(o) o.Key))
        Assert.Equal("23:30", Ore(47).Descrizione)

        Dim Tipi = Collezioni.LoadDipendentiTipiAssunzione
        ' The hiring types come in this fixed order, compared as Integer IDs, each with its
        ' Italian description.
        Assert.Equal({CInt(DipendenteTipoAssunzione.Indeterminato), DipendenteTipoAssunzione.ProgettoDeterminato,
                      DipendenteTipoAssunzione.StagionaleDeterminato, DipendenteTipoAssunzione.Determinato}, Tipi.Select(Function(t) t.ID))
        Assert.Equal({"Tempo indeterminato", "A progetto", "Stagionale", "Tempo determinato"}, Tipi.Select(Function(t) t.Descrizione))
    End Sub

    <Fact>
    Public Sub ConstantsClass_GruppiStabili_FattoriSchermo_NC4DemoSite()
        Dim Costanti As New ConstantsClass
        ' Each group property must return the same object on every read, not a new one.
        Assert.Same(Costanti.Application, Costanti.Application)
        Assert.Same(Costanti.Site, Costanti.Site)
        Assert.DoesNotContain("\", Costanti.Site.ArchiviPath)
        Dim Schermo = My.Computer.Screen.Bounds
        ' Screen factors scale from a 1024 × 768 base: a 1920 × 1080 screen gives 1920 / 1024 =
        ' 1.875 and 1080 / 768 = 1.40625.
        Assert.Equal(Schermo.Width / 1024, Costanti.Screen.Width_FattoreMoltiplicativo)
        Assert.Equal(Schermo.Height / 768, Costanti.Screen.Height_FattoreMoltiplicativo)
        Assert.Equal("webdemo.example", New NC4DemoSite().WebUrl)
    End Sub

End Class
