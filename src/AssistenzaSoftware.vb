''' <summary>
''' Decides whether the user's maintenance contract still allows use of the software, checking
''' online only when it is due. The result of the last check is cached in the license's
''' DataUltimoTestAssistenza string: a date control string followed by three digits for the
''' remaining contract days and three for the last warning threshold. CheckHasAssistenza decides
''' from those values, or from a marker file, whether to call a remote verification page. It passes
''' hardware serials from GetSerialNumbers in that call. It then parses the reply into an expiry
''' date, shows renewal warnings, and writes the updated cache back through the license.
''' </summary>
Public Class AssistenzaSoftware


#Region " DICHIARAZIONE DELLE VARIABILI "

#End Region


#Region " PROPRIETA' DELLA Classe "

    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
    Private ReadOnly GestioneLicenza As New Licenza
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    ''' <summary>
    ''' Set to True only when the marker file read after an online check holds "td"; nothing here
    ''' resets it.
    ''' </summary>
    Public Property HasCompleteSetupTest As Boolean = False

#End Region

#Region " METODI DELLA CLASSE "

    ''' <summary>
    ''' Returns True when no e-mail is configured, when no online check is due, when the reply is
    ''' empty, or when the contract date has not passed. Returns False when the request raises an
    ''' exception, when the reply is NO SOFTWARE or NO USER, or when the contract has expired.
    ''' </summary>
    Public Function CheckHasAssistenza() As Boolean

        Dim LinkAttivo As Boolean = False
        Dim mExit As Boolean = True

        With ConfigurazioniSoftware
            ' A marker file containing "td" forces the online check, however recently the last one
            ' ran.
            If FunzioniFiles.File.TestaEsistenza(.MainDirectory & "\fi.txt") Then
                If System.IO.File.ReadAllText(.MainDirectory & "\fi.txt").ToLower = "td" Then LinkAttivo = True
            End If


            If .CurrentUser.Mail.Length = 0 Then
                Return True
            Else
                GestioneLicenza.ConfigurazioniSoftware = ConfigurazioniSoftware
                ' Defaults used when no previous check is stored: a date ten years back and 300
                ' remaining days fall into the Case Else branch below, where more than 40 elapsed
                ' days triggers a check.
                Dim DateToCheck As Date = DateAdd(DateInterval.Year, -10, Now.Date)

                Dim Scadenza As Integer = 300
                Dim UltimoControllo As Integer = 300

                If .CurrentUser.License.DataUltimoTestAssistenza.Length > 0 Then
                    DateToCheck = GestioneLicenza.ControlStringToData(.CurrentUser.License.DataUltimoTestAssistenza, Licenza.TipoCampoControl.DataControlloAssistenza)
                    Try
                        ' The stored string ends with six digits, three for the remaining days and
                        ' three for the last warning threshold; a tail of 045300 gives Scadenza 45
                        ' and UltimoControllo 300. A non-numeric remaining-days part sets Scadenza
                        ' to 0, which forces a check.
                        Scadenza = Integer.Parse(FunzioniStringhe.Stringa_Destra(Me.ConfigurazioniSoftware.CurrentUser.License.DataUltimoTestAssistenza, 6).Substring(0, 3))
                    Catch ex As Exception
                        Scadenza = 0
                    End Try

                    If Scadenza < 0 Then Scadenza = 0
                    UltimoControllo = Integer.Parse(FunzioniStringhe.Stringa_Destra(Me.ConfigurazioniSoftware.CurrentUser.License.DataUltimoTestAssistenza, 3))
                End If

                ' A last-check date later than now sets Scadenza to 0, which always forces the
                ' online check.
                If DateToCheck > Date.Now Then Scadenza = 0

                ' The fewer days remain on the contract, the sooner the check repeats. With 45
                ' days left it runs once more than 10 days have passed since the last check; under
                ' 10 days left it runs every time.
                Select Case Scadenza
                    Case Is < 10
                        LinkAttivo = True
                    Case Is < 30
                        If DateDiff(DateInterval.Day, DateToCheck, Now) > 5 Then LinkAttivo = True
                    Case Is < 60
                        If DateDiff(DateInterval.Day, DateToCheck, Now) > 10 Then LinkAttivo = True
                    Case Is < 120
                        If DateDiff(DateInterval.Day, DateToCheck, Now) > 20 Then LinkAttivo = True
                    Case Else
                        If DateDiff(DateInterval.Day, DateToCheck, Now) > 40 Then LinkAttivo = True
                End Select

                If LinkAttivo Then
                    Dim TestaCollegamenetoInternet As Boolean = True
                    ' Only the mb= and hd= entries are appended, and only when at least one serial
                    ' was read; the user= entry is not sent.
                    Dim serialNumbers = GetSerialNumbers()
                    Dim WEBlink As String = "http://shop.example/verificaassistenza.php?user=" & .CurrentUser.Mail.ToLower
                    For Each sn As String In serialNumbers
                        If sn.StartsWith("mb=") Then
                            If sn.Length > 3 Then WEBlink = WEBlink & "&" & sn
                        ElseIf sn.StartsWith("hd=") Then
                            If sn.Length > 3 Then WEBlink = WEBlink & "&" & sn
                        End If
                    Next

                    Dim WEB As New WEBhtml(WEBlink & "&software=" & .Constants.Application.NomeSoftware & "&release=" & .Constants.Application.Release)

                    Do
                    Loop Until WEB.IsReady

                    Dim AssistenzaValida As String
                    ' A request exception fails the whole check with False, without updating the
                    ' stored check date.
                    If IsNothing(WEB.Exception) Then AssistenzaValida = WEB.GetHtml.Trim Else Return False

                    ' A reply prefixed with the software name has the name plus two more
                    ' characters stripped, leaving the dash-separated payload.
                    If AssistenzaValida.StartsWith(.Constants.Application.NomeSoftware) Then
                        AssistenzaValida = AssistenzaValida.Substring(.Constants.Application.NomeSoftware.Length + 2)
                    End If

                    ' On either of these replies the marker file, if present, is overwritten with
                    ' OK and deleted before returning False.
                    If AssistenzaValida = "NO SOFTWARE" OrElse AssistenzaValida = "NO USER" Then
                        If FunzioniFiles.File.TestaEsistenza(.MainDirectory & "\fi.txt") Then
                            System.IO.File.WriteAllText(.MainDirectory & "\fi.txt", "OK")
                            FunzioniFiles.File.Delete(.MainDirectory & "\fi.txt")
                        End If
                        Return False
                    End If

                    If TestaCollegamenetoInternet Then
                        If AssistenzaValida.Length > 0 Then

                            Dim Contatore As Integer = 0
                            Dim ScadenzaGiorno As Integer
                            Dim ScadenzaMese As Integer

                            ' The first reply field is parsed into ScadenzaMese and used as the
                            ' month. The second is parsed into ScadenzaGiorno and used as the
                            ' year. An optional third field starting with REDIRECT carries a web
                            ' address after its first nine characters. A non-numeric first or
                            ' second field throws FormatException.
                            For Each s As String In AssistenzaValida.Split("-"c)
                                Select Case Contatore
                                    Case 0
                                        ScadenzaMese = Integer.Parse(s)
                                    Case 1
                                        ScadenzaGiorno = Integer.Parse(s)
                                    Case 2
                                        If s.ToUpper.StartsWith("REDIRECT") Then
                                            Dim IndirizzoRedirect As Uri = Nothing
                                            If Uri.TryCreate(AssistenzaValida.Split("-"c)(2).Substring(9), UriKind.Absolute, IndirizzoRedirect) AndAlso _
                                               (IndirizzoRedirect.Scheme = Uri.UriSchemeHttp OrElse IndirizzoRedirect.Scheme = Uri.UriSchemeHttps) Then
                                                Process.Start(IndirizzoRedirect.AbsoluteUri)
                                            End If
                                        End If
                                End Select

                                Contatore = Contatore + 1
                            Next

                            ' The contract ends on the last day of the given month; a month field
                            ' of 2 gives the 28th or 29th depending on the year field.
                            Dim DataAssistenza As New Date(ScadenzaGiorno, ScadenzaMese, Date.DaysInMonth(ScadenzaGiorno, ScadenzaMese))

                            ' Remaining whole days from now; a negative result means expired, so
                            ' it is clamped to 0 and the return value becomes False.
                            Scadenza = CInt(DateDiff(DateInterval.Day, Now, DataAssistenza))
                            If Scadenza < 0 Then
                                Scadenza = 0
                                mExit = False
                            Else
                                ' More than 120 days left resets the threshold to 300, so the 90,
                                ' 60 and 30 day warnings can fire again.
                                If Scadenza > 120 Then
                                    UltimoControllo = 300
                                Else
                                    Dim Messaggio As String = "Il tuo contratto di manutenzione scadrà fra " & Scadenza.ToString() & " giorni." & Environment.NewLine & Environment.NewLine & _
                                                              "Per poter continuare a ricevere gratuitamente gli aggiornamenti di " & .Constants.Application.NomeSoftware & _
                                                                " e il supporto via email, devi rinnovare il contratto di manutenzione e supporto." & Environment.NewLine & Environment.NewLine & _
                                                                "Vuoi collegarti ora al sito per il rinnovo o per maggiori informazioni?"
                                    Dim MostraMessaggio As Boolean = False
                                    ' UltimoControllo remembers the remaining days at the last
                                    ' warning, so each threshold warns once. With UltimoControllo
                                    ' 300 and 85 days left the message shows and 85 is stored. At
                                    ' 80 days the Case Is > 60 branch finds 80 above 60 and stays
                                    ' silent. Below 30 days the message shows whenever the count
                                    ' has dropped since the last warning.
                                    Select Case UltimoControllo
                                        Case Is > 90
                                            If Scadenza <= 90 Then
                                                UltimoControllo = Scadenza
                                                MostraMessaggio = True
                                            End If
                                        Case Is > 60
                                            If Scadenza <= 60 Then
                                                UltimoControllo = Scadenza
                                                MostraMessaggio = True
                                            End If
                                        Case Is > 30
                                            If Scadenza <= 30 Then
                                                UltimoControllo = Scadenza
                                                MostraMessaggio = True
                                            End If
                                        Case Is > Scadenza
                                            UltimoControllo = Scadenza
                                            MostraMessaggio = True
                                    End Select
                                    If MostraMessaggio Then
                                        If MessageBox.Show(Messaggio, .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.Yes Then
                                            Process.Start(.GetSoftwareRequestsPage(GestioneLicenza, RequestTypeEnum.RinnovoAssistenza))
                                        End If
                                    End If
                                End If
                            End If

                            ' Nel caso in cui l'utente avrebbe scaricato un hotfix senza contratto di manutenzione valido
                            If FunzioniFiles.File.TestaEsistenza(.MainDirectory & "\fi.txt") Then
                                If System.IO.File.ReadAllText(.MainDirectory & "\fi.txt").ToLower = "td" Then
                                    HasCompleteSetupTest = True
                                    If Not mExit Then
                                        ' With the contract expired, the trial installation date
                                        ' is moved forward by one minute and saved before the user
                                        ' is told.
                                        .CurrentUser.Trial.DataInstallazione = GestioneLicenza.DataToControlString(DateAdd(DateInterval.Minute, 1, GestioneLicenza.ControlStringToData(.CurrentUser.Trial.DataInstallazione, Licenza.TipoCampoControl.DataAttivazione)), Licenza.TipoCampoControl.DataAttivazione)
                                        .CurrentUser.Trial.Write()
                                        If MessageBox.Show("Hai Scaricato un Aggiornamento ma NON hai più Diritto al Contratto di Manutenzione!" & Environment.NewLine & "Per Utilizzare Nuovamente il Software Devi Rinnovare il Contratto!!!" & Environment.NewLine & Environment.NewLine & _
                                                              "Vuoi collegarti ora al sito per il rinnovo o per maggiori informazioni?", .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.Yes Then
                                            Process.Start(.GetSoftwareRequestsPage(GestioneLicenza, RequestTypeEnum.RinnovoAssistenza))
                                        End If
                                    Else
                                        ' With the contract still valid, the marker is overwritten
                                        ' with OK and deleted, so later runs are no longer forced
                                        ' online by it.
                                        System.IO.File.WriteAllText(.MainDirectory & "\fi.txt", "OK")
                                        FunzioniFiles.File.Delete(.MainDirectory & "\fi.txt")
                                    End If
                                End If
                            End If

                            ' Stores today's date followed by Scadenza and UltimoControllo padded
                            ' to three digits, the format parsed at the start of the next call; 45
                            ' and 300 become 045300.
                            .CurrentUser.License.DataUltimoTestAssistenza = GestioneLicenza.DataToControlString(Now.Date, Licenza.TipoCampoControl.DataControlloAssistenza) & Scadenza.ToString.PadLeft(3, "0"c) & UltimoControllo.ToString.PadLeft(3, "0"c)
                            .CurrentUser.License.Write()
                        End If
                    End If
                End If
            End If
        End With

        Return mExit
    End Function

    ''' <summary>
    ''' Queries WMI for motherboard and disk serial numbers and returns three strings in order:
    ''' user= with all serials joined, mb= with the board serials, and hd= with the disk serials.
    ''' Ampersands become %26 so they do not split the query string. WMI errors are swallowed, which
    ''' can leave an entry holding only its prefix.
    ''' </summary>
    Private Function GetSerialNumbers() As List(Of String)

        Dim Mylist As New List(Of String)

        Dim moSearcher As New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_BaseBoard")
        Dim sOutput As String = "user="
        Dim dOutput As String = "mb="
        Dim moInfo As System.Management.ManagementObject

        Try
            For Each moInfo In moSearcher.Get
                dOutput &= moInfo.Item("SerialNumber").ToString.Trim.Replace("&", "%26")
                sOutput &= moInfo.Item("SerialNumber").ToString.Trim.Replace("&", "%26")
            Next
        Catch ex As Exception

        End Try

        Dim cOutput = "hd="
        Try
            moSearcher = New System.Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_DiskDrive")
            For Each oReturn As System.Management.ManagementObject In moSearcher.Get
                cOutput &= oReturn.Item("SerialNumber").ToString.Trim.Replace("&", "%26")
                sOutput &= oReturn.Item("SerialNumber").ToString.Trim.Replace("&", "%26")
            Next
        Catch ex As Exception

        End Try

        Mylist.Add(sOutput)
        Mylist.Add(dOutput)
        Mylist.Add(cOutput)
        Return Mylist

    End Function

#End Region

End Class
