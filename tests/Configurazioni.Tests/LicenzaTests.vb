' Exercises the licence and trial checks against files on disk. Each test builds a new
' configuration and may first plant trial or licence files as an earlier run would have left them.
' It then runs Licenza.ControllaLicenza through Controlla and reads the outcome from
' CurrentUser.Trial or from the files. A second ConfigurazioniSoftware built on the same
' MainDirectory plays the next program start, so it sees only what the first check wrote. Messages
' are collected with RispostaMessaggi and matched by how their text begins, against
' DescrizioniInLingua.
Imports Xunit

Public Class LicenzaTests

    ''' <summary>
    ''' Returns the Licenza after the check so a test can go on calling its other methods, as the
    ''' key-request test does with GeneraChiaveLicenzaTest.
    ''' </summary>
    Private Shared Function Controlla(cs As ConfigurazioniSoftware) As Licenza
        Dim GestioneLicenza As New Licenza With {.ConfigurazioniSoftware = cs}
        GestioneLicenza.ControllaLicenza()
        Return GestioneLicenza
    End Function

    ''' <summary>
    ''' Writes a trial file as an earlier run would have left it.
    ''' </summary>
    Private Shared Sub ScriviTrial(cs As ConfigurazioniSoftware, NomeFile As String, Installazione As Date, UltimoAccesso As Date)
        ' This instance only encodes the dates, each tagged with its own field type, into the form
        ' the check later decodes.
        Dim Codifica As New Licenza
        Dim Trial As New TrialClass With {.FileName = NomeFile, .ControlloTrial = 2,
            .DataInstallazione = Codifica.DataToControlString(Installazione, Licenza.TipoCampoControl.DataAttivazione),
            .DataUltimoAccesso = Codifica.DataToControlString(UltimoAccesso, Licenza.TipoCampoControl.DataCorrente)}
        Trial.Write()
    End Sub

    <Fact>
    Public Sub ControllaLicenza_PrimoAvvio_ScriveTrial30Giorni()
        Dim cs = NuovaConfigurazione()
        Using Messaggi As New RispostaMessaggi
            Controlla(cs)
            ' A first start must raise no message at all.
            Assert.Empty(Messaggi.Testi)
        End Using
        ' With no trial file yet, a full 30-day trial begins and its file is created for later
        ' starts.
        Assert.Equal(ControlloTrialResult.TrialMode, cs.CurrentUser.Trial.Validita)
        Assert.Equal(30, cs.CurrentUser.Trial.GiorniUtilizzoResiduo)
        Assert.True(IO.File.Exists(cs.FileTrial))

        ' The rebuilt configuration reads the file just written, and the count is still 30 because
        ' no day has passed since installation.
        Dim Secondo = New ConfigurazioniSoftware(cs.MainDirectory)
        Controlla(Secondo)
        Assert.Equal(ControlloTrialResult.TrialMode, Secondo.CurrentUser.Trial.Validita)
        Assert.Equal(30, Secondo.CurrentUser.Trial.GiorniUtilizzoResiduo)
    End Sub

    <Fact>
    Public Sub ControllaLicenza_AvvioSuccessivo_GiorniResidui()
        Dim cs = NuovaConfigurazione()
        ' Installed ten days ago and last used yesterday, so 30 - 10 leaves 20 days.
        ScriviTrial(cs, cs.FileTrial, Now.AddDays(-10), Now.AddDays(-1))
        Controlla(cs)
        Assert.Equal(ControlloTrialResult.TrialMode, cs.CurrentUser.Trial.Validita)
        Assert.Equal(20, cs.CurrentUser.Trial.GiorniUtilizzoResiduo)

        ' The access date is brought up to now, so a check a moment later still passes.
        Dim Secondo = New ConfigurazioniSoftware(cs.MainDirectory)
        Controlla(Secondo)
        Assert.Equal(ControlloTrialResult.TrialMode, Secondo.CurrentUser.Trial.Validita)
    End Sub

    <Fact>
    Public Sub ControllaLicenza_TrialScaduto_Disabilita()
        Dim cs = NuovaConfigurazione()
        ' Forty days since installation is past the 30-day trial, so the check disables the
        ' program and shows one message, text 147.
        ScriviTrial(cs, cs.FileTrial, Now.AddDays(-40), Now.AddDays(-1))
        Using Messaggi As New RispostaMessaggi
            Controlla(cs)
            Assert.Equal(ControlloTrialResult.Disabled, cs.CurrentUser.Trial.Validita)
            Assert.Single(Messaggi.Testi)
            Assert.StartsWith(cs.DescrizioniInLingua(147), Messaggi.Testi(0))
        End Using
    End Sub

    <Fact>
    Public Sub ControllaLicenza_OrologioIndietro_DisabilitaAncheDopo()
        Dim cs = NuovaConfigurazione()
        ' A last access one day in the future means the clock went back, so the trial is disabled
        ' even though only five days have passed.
        ScriviTrial(cs, cs.FileTrial, Now.AddDays(-5), Now.AddDays(1))
        Using Messaggi As New RispostaMessaggi
            Controlla(cs)
            Assert.Equal(ControlloTrialResult.Disabled, cs.CurrentUser.Trial.Validita)

            ' The suspicion is written down: the next start is refused even with the clock right.
            Dim Secondo = New ConfigurazioniSoftware(cs.MainDirectory)
            Controlla(Secondo)
            ' ControlloTrial is read back as 1, not the 2 the file was written with. Both starts
            ' show message 144, which gives two texts.
            Assert.Equal(1, Secondo.CurrentUser.Trial.ControlloTrial)
            Assert.Equal(ControlloTrialResult.Disabled, Secondo.CurrentUser.Trial.Validita)
            Assert.Equal(2, Messaggi.Testi.Count)
            Assert.All(Messaggi.Testi, Sub(t) Assert.StartsWith(cs.DescrizioniInLingua(144), t))
        End Using
    End Sub

    <Fact>
    Public Sub ControllaLicenza_VecchiFile_Spostati()
        ' A trial in the old place of the working folder, beside a licence file.
        Dim cs = NuovaConfigurazione()
        ' The trial in FileTrial_Old, dated ten days ago, is read and then removed, giving the
        ' same 20 days as a trial in the current place.
        ScriviTrial(cs, cs.FileTrial_Old, Now.AddDays(-10), Now.AddDays(-1))
        cs.CurrentUser.License.Write()
        Controlla(cs)
        Assert.False(IO.File.Exists(cs.FileTrial_Old))
        Assert.Equal(20, cs.CurrentUser.Trial.GiorniUtilizzoResiduo)

        ' Trial and licence files of the first releases, in the local application data.
        Dim Vecchia = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        IO.Directory.CreateDirectory(Vecchia)
        cs = NuovaConfigurazione()
        ' Twelve days since installation, so the moved trial gives 30 - 12 = 18 days, and the
        ' licence ends up at cs.FileLicenza.
        ScriviTrial(cs, Vecchia & "\fdtemraqdm.dll", Now.AddDays(-12), Now.AddDays(-1))
        Call New LicenseClass With {.FileName = Vecchia & "\azersd.dll"}.Write()
        Controlla(cs)
        Assert.False(IO.File.Exists(Vecchia & "\fdtemraqdm.dll"))
        Assert.False(IO.File.Exists(Vecchia & "\azersd.dll"))
        Assert.True(IO.File.Exists(cs.FileLicenza))
        Assert.Equal(18, cs.CurrentUser.Trial.GiorniUtilizzoResiduo)
    End Sub

    <Fact>
    Public Sub LicenseClass_FileVecchio_AggiuntaColonnaD4A()
        Dim cs = NuovaConfigurazione()
        ' This licence table has only Cxa and Dxa. Read must take RegistrationKey from them and
        ' return an empty DataUltimoTestAssistenza for the missing field.
        Dim Vecchio As New DataTable("Table1")
        Vecchio.Columns.Add("Cxa", GetType(String))
        Vecchio.Columns.Add("Dxa", GetType(String))
        Vecchio.Rows.Add("CHIAVE", "123")
        Dim ds As New DataSet
        ds.Tables.Add(Vecchio)
        ds.WriteXml(cs.FileLicenza, XmlWriteMode.WriteSchema)

        cs.CurrentUser.License.Read()
        Assert.Equal("CHIAVE", cs.CurrentUser.License.RegistrationKey)
        Assert.Equal(String.Empty, cs.CurrentUser.License.DataUltimoTestAssistenza)
        Dim Riletto As New DataSet
        ' Read also writes the file back, now with the D4A column added.
        Riletto.ReadXml(cs.FileLicenza)
        Assert.True(Riletto.Tables(0).Columns.Contains("D4A"))
    End Sub

    <Fact>
    Public Sub GeneraChiaveLicenzaTest_ScriveRichiestaCifrata()
        Dim cs = NuovaConfigurazione()
        Dim GestioneLicenza = Controlla(cs)
        cs.CurrentUser.Mail = "mario.rossi@example.com"

        ' Relies on the check above having left a trial file, which is where the request date is
        ' stored.
        Dim Seriale = GestioneLicenza.GeneraChiaveLicenzaTest()

        ' The serial is 19 characters long, with "05" at positions 7-8 and "01" at 12-13, counted
        ' from zero.
        Assert.Equal(19, Seriale.Length)
        Assert.Equal("05", Seriale.Substring(7, 2))
        Assert.Equal("01", Seriale.Substring(12, 2))
        Dim Richiesta As New DataSet
        Richiesta.ReadXml(cs.PercorsoFilesXML & Seriale & ".xml")
        Dim Riga = Richiesta.Tables(0).Rows(0)
        ' E3b holds 48 bytes, and E6a read as ASCII must not show the mail's text in the clear.
        Assert.Equal(48, DirectCast(Riga("E3b"), Byte()).Length)
        Assert.DoesNotContain("example", Text.Encoding.ASCII.GetString(DirectCast(Riga("E6a"), Byte())))
        ' The request date is kept in the trial file.
        Dim Trial As New TrialClass With {.FileName = cs.FileTrial}
        Trial.Read()
        Assert.NotEqual(String.Empty, Trial.DataInvioRichiestaAttivazione)
    End Sub

End Class
