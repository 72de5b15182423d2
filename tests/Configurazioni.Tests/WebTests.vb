' Runs the update, support and licence checks against the vendor's web services, served locally by
' StandIn with a given release string. The requests the server received are read back from its
' Righe lines and filtered by service name. Message texts and the answers given to them go through
' RispostaMessaggi. The date of the last update check lives in CurrentOptions, and a new
' configuration on the same folder reads it back.
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The vendor's services through their stand-in, reached the way the program reaches them: the
''' http_proxy setting points the fixed URLs at it.
''' </summary>
Public Class WebTests

    Private Shared Function ServizioVendor(Release As String) As StandIn
        Dim Server As New StandIn("VendorWebStandIn", Release)
        ' Every later web call in the process goes through this port until the next test sets it
        ' again.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & Server.Porta)
        ' BROWSER names echo as the program for opening pages, so opening a page just runs echo.
        Environment.SetEnvironmentVariable("BROWSER", "echo")
        ' Mono reads http_proxy once a process; read it again for this stand-in.
        Net.WebRequest.DefaultWebProxy = Net.WebRequest.GetSystemWebProxy()
        Return Server
    End Function

    Private Shared Function Richieste(Server As StandIn, Servizio As String) As IEnumerable(Of String)
        ' Matches the service name between "/" and "?", so only calls to that service with a query
        ' are counted.
        Return Server.Righe.Where(Function(r) r.Contains("/" & Servizio & "?"))
    End Function

    <Fact>
    Public Sub CheckForNewUpdates_StessaRelease_NessunaDomanda_SalvaData()
        Using Server = ServizioVendor(New ConstantsClass().Application.Release)
            Dim cs = NuovaConfigurazione()
            cs.CurrentOptions.DataTestAggiornamenti = Now.AddDays(-3)
            Using Messaggi As New RispostaMessaggi
                ' A forced check (True) with the current release asks nothing and returns False,
                ' yet it still stores today's date.
                Assert.False(New SoftwareUpdate With {.ConfigurazioniSoftware = cs}.CheckForNewUpdates(True))
                Assert.Empty(Messaggi.Testi)
            End Using
            Assert.Single(Richieste(Server, "getrelease.php"))
            Assert.Equal(Today, New ConfigurazioniSoftware(cs.MainDirectory).CurrentOptions.DataTestAggiornamenti)
        End Using
    End Sub

    <Fact>
    Public Sub CheckForNewUpdates_AltraRelease_DomandaAllUtente()
        ' A release string different from the program's own makes the service report another
        ' version.
        Using Server = ServizioVendor("99.0")
            Dim cs = NuovaConfigurazione()
            ' Answering No gives one question, text 140, and still stores today's date.
            Using Messaggi As New RispostaMessaggi(DialogResult.No)
                Assert.False(New SoftwareUpdate With {.ConfigurazioniSoftware = cs}.CheckForNewUpdates(True))
                Assert.StartsWith(cs.DescrizioniInLingua(140), Messaggi.Testi.Single)
            End Using
            Assert.Equal(Today, New ConfigurazioniSoftware(cs.MainDirectory).CurrentOptions.DataTestAggiornamenti)

            ' Yes: the download notice follows, then the pages are opened.
            Using Messaggi As New RispostaMessaggi(DialogResult.Yes, DialogResult.OK)
                Call New SoftwareUpdate With {.ConfigurazioniSoftware = cs}.CheckForNewUpdates(True)
                Assert.Equal(2, Messaggi.Testi.Count)
                Assert.StartsWith(cs.DescrizioniInLingua(142), Messaggi.Testi(1))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CheckForNewUpdates_SenzaForzare_ChiedeDopoDieciGiorni()
        Using Server = ServizioVendor(New ConstantsClass().Application.Release)
            Dim cs = NuovaConfigurazione()
            cs.CurrentOptions.DataTestAggiornamenti = Now.AddDays(-5)
            ' Without forcing, five days since the last check is too soon to call the service.
            Assert.False(New SoftwareUpdate With {.ConfigurazioniSoftware = cs}.CheckForNewUpdates())
            Assert.Empty(Richieste(Server, "getrelease.php"))

            ' Twenty days is long enough, so the service is called once and the date moves to
            ' today.
            cs.CurrentOptions.DataTestAggiornamenti = Now.AddDays(-20)
            Assert.False(New SoftwareUpdate With {.ConfigurazioniSoftware = cs}.CheckForNewUpdates())
            Assert.Single(Richieste(Server, "getrelease.php"))
            Assert.Equal(Today, cs.CurrentOptions.DataTestAggiornamenti.Date)
        End Using
    End Sub

    <Fact>
    Public Sub CheckHasAssistenza_SenzaMail_Vero_ConMail_Rifiutato()
        Using Server = ServizioVendor(New ConstantsClass().Application.Release)
            Dim cs = NuovaConfigurazione()
            ' With no mail there is nothing to check, so the result is True and no request is
            ' sent.
            Assert.True(New AssistenzaSoftware With {.ConfigurazioniSoftware = cs}.CheckHasAssistenza)
            Assert.Empty(Richieste(Server, "verificaassistenza.php"))

            cs.CurrentUser.Mail = "Mario.Rossi@example.com"
            Assert.False(New AssistenzaSoftware With {.ConfigurazioniSoftware = cs}.CheckHasAssistenza)
            ' The mail is sent lower-cased. The service refuses it, and no licence file is
            ' created.
            Assert.Contains("user=mario.rossi@example.com", Richieste(Server, "verificaassistenza.php").Single)
            Assert.False(IO.File.Exists(cs.FileLicenza))
        End Using
    End Sub

    <Fact>
    Public Sub ControllaLicenza_UtenteRegistrato_RestaInProva()
        Using Server = ServizioVendor(New ConstantsClass().Application.Release)
            Dim cs = NuovaConfigurazione()
            cs.CurrentUser.Mail = "mario.rossi@example.com"
            cs.CurrentUser.Write()
            ' On this first start there is no trial file yet, so no web check is made. The single
            ' request counted below comes from the second start.
            Call New Licenza With {.ConfigurazioniSoftware = cs}.ControllaLicenza()

            ' The next start has a trial on file, so the web check of a registered user runs.
            Dim Secondo = New ConfigurazioniSoftware(cs.MainDirectory)
            Call New Licenza With {.ConfigurazioniSoftware = Secondo}.ControllaLicenza()
            Assert.Equal(ControlloTrialResult.TrialMode, Secondo.CurrentUser.Trial.Validita)
            ' The refused web check leaves the user in trial mode with the full 30 days.
            Assert.Equal(30, Secondo.CurrentUser.Trial.GiorniUtilizzoResiduo)
            Assert.Single(Richieste(Server, "verificaassistenza.php"))
            Assert.False(IO.File.Exists(cs.FileLicenza))
        End Using
    End Sub

End Class
