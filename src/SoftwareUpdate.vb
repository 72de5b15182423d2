Imports System.Windows.Forms
Imports FunzioniComuni

''' <summary>
''' Decides when to ask the release service, using the date of the last check stored in
''' CurrentOptions.DataTestAggiornamenti. ConfigurazioniSoftware must be set before use.
''' </summary>
Public Class SoftwareUpdate
    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware

    Private ReadOnly FunzioniFiles As GestioneFiles
    Private ReadOnly FunzioniWeb As GestioneWeb
    Public Sub New()
        FunzioniFiles = New GestioneFiles
        FunzioniWeb = New GestioneWeb
    End Sub

    ''' <summary>
    ''' Set only when the user accepts the update prompt; nothing resets it, so it stays True for
    ''' the life of the instance.
    ''' </summary>
    Private _HasUpdates As Boolean = False
    ''' <summary>
    ''' ForceCheck asks at once. After more than 180 days it insists while the site is unreachable;
    ''' after more than 10 days it asks only if the site is reachable; otherwise it does nothing.
    ''' The date is saved when the release service answered, and on the 180-day path it is always
    ''' saved.
    ''' </summary>
    Public Function CheckForNewUpdates(Optional ForceCheck As Boolean = False) As Boolean
        Try
            If ForceCheck Then
                If TestAggiornamento() Then Salva_TestAggiornamento()
                Exit Try
            End If
            ' Whole days between the stored date and now; this decides which threshold applies.
            Dim GiorniDaUltimoTest As Long = DateDiff(DateInterval.Day, ConfigurazioniSoftware.CurrentOptions.DataTestAggiornamenti, Now)
            If GiorniDaUltimoTest > 180 Then
                If FunzioniWeb.WebSiteIsAvailable Then
                    'Controllo che sia disponibile una versione aggiornata
                    If TestAggiornamento() Then Salva_TestAggiornamento()
                Else
                    Dim Annullato As Boolean = False
                    ' Repeats the Yes/No question until the site becomes reachable or the user
                    ' answers No, showing a connection error after each failed retry.
                    Do
                        If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(136) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(137) & Environment.NewLine & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(138), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> System.Windows.Forms.DialogResult.Yes Then
                            Annullato = True
                            Exit Do
                        End If
                        With ConfigurazioniSoftware
                            If FunzioniWeb.WebSiteIsAvailable Then Exit Do
                            MessageBox.Show(.DescrizioniInLingua(.Constants.Messages.Connessione), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End With
                    Loop
                    ' A further message appears only if the connection came back but the release
                    ' query itself raised an exception.
                    If Not Annullato AndAlso Not TestAggiornamento() Then
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(139), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    ' Runs even after the user cancelled or the query failed, so this insistent
                    ' path does not run again until another 180 days pass.
                    Salva_TestAggiornamento()
                End If
            ElseIf GiorniDaUltimoTest > 10 Then
                If FunzioniWeb.WebSiteIsAvailable Then
                    If TestAggiornamento() Then Salva_TestAggiornamento()
                End If
            End If
        Catch ex As Exception
        End Try
        Return _HasUpdates
    End Function

    ''' <summary>
    ''' Fetches the latest release name for this software and compares it, trimmed, with the running
    ''' release; any difference counts, not only a higher one. Returns False only when the request
    ''' raised an exception, and True otherwise, with or without an update.
    ''' </summary>
    Private Function TestAggiornamento() As Boolean
        Dim Ris As New WEBhtml("http://shop.quasavan.com/getrelease.php?software=" & ConfigurazioniSoftware.Constants.Application.NomeSoftware)
        ' Polls IsReady repeatedly, with no pause, until the request completes.
        Do
        Loop Until Ris.IsReady
        Dim ultimaRelease As String
        If IsNothing(Ris.Exception) Then
            ultimaRelease = Ris.GetHtml.Trim
        Else
            Return False
        End If
        With ConfigurazioniSoftware
            If .Constants.Application.Release <> ultimaRelease Then
                If MessageBox.Show(.DescrizioniInLingua(140) & Environment.NewLine & .DescrizioniInLingua(141), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.Yes Then
                    MessageBox.Show(.DescrizioniInLingua(142) & Environment.NewLine & .DescrizioniInLingua(143), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ' The update page opens only for Italian users; the statistics link below
                    ' opens for every user who accepts.
                    If .CurrentOptions.LinguaUtente = "ITALIANO" Then
                        System.Diagnostics.Process.Start("http://" & .Constants.Site.WebUrl & "/it/" & .Constants.Application.NomeSoftware & "-aggiornamenti.htm?&Email=" & .CurrentUser.Mail & "&Rel=" & .Constants.Application.Release & "to" & ultimaRelease)
                    End If

                    'Aggiorno la statistica dell'aggiornamento
                    Dim sLink As New System.Text.StringBuilder
                    sLink.Append("http://" & .Constants.Site.WebUrl & "/update.php?")
                    sLink.Append("p=" & .Constants.Application.NomeSoftware)
                    sLink.Append("&Email=" & .CurrentUser.Mail)
                    ' Rel carries the old and new release joined by "to", for example 1.2to1.3.
                    sLink.Append("&Rel=" & .Constants.Application.Release & "to" & ultimaRelease)
                    System.Diagnostics.Process.Start(sLink.ToString)
                    _HasUpdates = True
                End If
            End If
        End With
        Return True
    End Function

    Private Sub Salva_TestAggiornamento()
        ConfigurazioniSoftware.CurrentOptions.DataTestAggiornamenti = Now
        ConfigurazioniSoftware.CurrentOptions.Save()
    End Sub

End Class
