' Decides at startup whether the current user runs licensed, in trial mode or disabled, and builds
' an encrypted activation-request file. ControllaLicenza first moves leftover files from older
' locations and reads the stored trial and license records of ConfigurazioniSoftware.CurrentUser.
' It then either starts a fresh trial, accepts a matching registration key through TestaLicenza,
' or falls back to TestaLicenzaTrial, which checks for a clock set backwards and for expiry. Dates
' are stored as digit strings made by DataToControlString and read back by ControlStringToData
' with the same TipoCampoControl. GeneraChiaveLicenzaTest encrypts trial dates, user details and
' OS info with a fresh Rijndael key and IV, writes them as XML named after a random serial, and
' returns that serial.
Imports System.Globalization.GregorianCalendar
Imports FunzioniComuni
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Globalization


Public Class Licenza

    ''' <summary>
    ''' Holds CurrentUser, file paths, constants and localized texts. Every method dereferences it
    ''' directly, so it must be assigned before any call.
    ''' </summary>
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property

    Private ReadOnly FunzioniFiles As New GestioneFiles
    Private ReadOnly FunzioniWeb As New GestioneWeb
    ''' <summary>
    ''' Becomes True after the first TestaLicenza call on this instance. That call's web fallback is
    ''' the only one, so later calls with a mismatching key return False without contacting the
    ''' site.
    ''' </summary>
    Private HasTestedLicenza As Boolean = False

    ''' <summary>
    ''' Produces its result only as a side effect in CurrentUser.Trial.Validita (Licensed, TrialMode
    ''' or Disabled), which the caller reads afterwards.
    ''' </summary>
    Public Sub ControllaLicenza()

        'Controllo file precedente
        If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.FileTrial_Old) = True Then
            ' The old trial file overwrites the current trial path only when a license file
            ' already exists. In both cases the old file is then deleted.
            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.FileLicenza) = True Then
                File.Copy(ConfigurazioniSoftware.FileTrial_Old, ConfigurazioniSoftware.FileTrial, True)
            End If
            FunzioniFiles.File.Delete(ConfigurazioniSoftware.FileTrial_Old)
        End If
        'Controllo eseguito nella prima versione del programma che prevedeva un file della trial o licenza in un percorso differente
        If FunzioniFiles.File.TestaEsistenza(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\fdtemraqdm.dll") = True Then
            ' File.Copy gets no overwrite flag here, so it throws if FileTrial already exists. The
            ' legacy file is deleted only after a successful copy.
            File.Copy(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\fdtemraqdm.dll", ConfigurazioniSoftware.FileTrial)
            'mancato passaggio
            FunzioniFiles.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\fdtemraqdm.dll")
        End If
        If FunzioniFiles.File.TestaEsistenza(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\azersd.dll") = True Then
            ' The same one-time move as above, for the legacy license file. This copy also throws
            ' if FileLicenza already exists.
            File.Copy(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\azersd.dll", ConfigurazioniSoftware.FileLicenza)
            'mancato passaggio
            FunzioniFiles.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\azersd.dll")
        End If

        With ConfigurazioniSoftware.CurrentUser

            ' Both records are read before the HasData checks below, which choose between fresh
            ' trial, trial handling and key test.
            .Trial.Read()
            .License.Read()

            ' The key test is reached only when both the user record and the license record have
            ' data. Otherwise the trial path is used.
            If .HasData = False OrElse .License.HasData = False Then
                'mancata licenza
                If .Trial.HasData = False Then
                    'siamo in trial puro
                    With .Trial
                        ' First run with no trial data: installation and last-access times are
                        ' stamped in their encoded forms, ControlloTrial is set to 2 and the
                        ' record is saved. The full configured trial length is then granted.
                        .DataInstallazione = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataAttivazione)
                        .DataUltimoAccesso = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataCorrente)
                        ' ControlloTrial values used in this class: 2 here and after a successful
                        ' web check, 1 after a suspected clock rollback (which disables the
                        ' program), and 0 when the 150-day reset renews the installation date.
                        .ControlloTrial = 2
                        .Write()
                        .GiorniUtilizzoResiduo = ConfigurazioniSoftware.Constants.Application.GiorniValiditaTrial
                    End With
                    .Trial.Validita = ControlloTrialResult.TrialMode
                Else
                    'Gestione trial
                    TestaLicenzaTrial(.Trial)
                End If
            Else
                'test licenza
                If .License.RegistrationKey.Length > 0 Then
                    ' A non-empty key must equal the key derived in TestaLicenza. A mismatch still
                    ' goes through TestaLicenzaTrial, whose own TestaLicenza call can accept
                    ' through the web check.
                    If TestaLicenza(.License.RegistrationKey) = True Then
                        'Licenza presente ed OK
                        .Trial.Validita = ControlloTrialResult.Licensed
                    Else
                        'Gestione trial
                        TestaLicenzaTrial(.Trial)
                    End If
                Else
                    'Gestione trial
                    TestaLicenzaTrial(.Trial)
                End If
            End If

        End With

    End Sub

#Region "Test licenza"

    ''' <summary>
    ''' Derives a key of uppercase ASCII letters (at most 10, exactly 10 once phase 6 finishes) from
    ''' the user's mail and the decoded installation date, and compares it with ChiaveUtente. On a
    ''' mismatch it tries a web confirmation, but only on this instance's first call.
    ''' </summary>
    Public Function TestaLicenza(ChiaveUtente As String) As Boolean

        Dim Licenza As String = ConfigurazioniSoftware.CurrentUser.Mail
        Dim DataOraInstallazione As DateTime

        Dim sb As New StringBuilder
        Dim StringaChiave As Boolean = False
        Dim StringaDaInserire As String = String.Empty
        Dim ValoreDaControllare As Integer = 0

        ' Trial.DataInstallazione must be a valid DataAttivazione string, otherwise parsing throws
        ' before any key is built.
        DataOraInstallazione = ControlStringToData(ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione, TipoCampoControl.DataAttivazione)

        '*** Fase 1 ***
        For ContaDig As Integer = 1 To Licenza.Length - 3 Step 2
            ' Phase 1 walks odd indexes 1, 3, 5 … and scales each character code by (installation
            ' second − 3·index)/4, rounding with CInt. Example: 'm' (109) at index 1 with second 6
            ' gives 109×3/4 = 81.75 → 82 = 'R'. Large indexes make the factor negative, and those
            ' results are never letters.
            ValoreDaControllare = CInt(AscW(Licenza.Substring(ContaDig, 1)) * (DataOraInstallazione.Second - (ContaDig * 3)) / 4)

            ' AndAlso binds tighter than OrElse, so this accepts 97–122 or 65–90, the ASCII
            ' lowercase and uppercase letters.
            If ValoreDaControllare >= 97 AndAlso ValoreDaControllare <= 122 OrElse ValoreDaControllare >= 65 AndAlso ValoreDaControllare <= 90 Then
                '****CONVERTI IN UNICODE****
                StringaDaInserire = ChrW(ValoreDaControllare)

                ' ToUpper turns lowercase results into uppercase, so the derived key contains only
                ' uppercase letters.
                sb.Append(StringaDaInserire.ToUpper)
                ' Phases 1 and 2 together stop at 7 characters, leaving room for at most one
                ' character each from phases 3, 4 and 5.
                If sb.Length = 7 Then Exit For
            End If
        Next

        '*** Fase 2 ***
        If sb.Length < 7 Then
            ' Phase 2 runs only if phase 1 found fewer than 7 letters. It uses even indexes from 2
            ' and divides by 3 instead of 4.
            For ContaDig As Integer = 2 To Licenza.Length - 1 Step 2
                ValoreDaControllare = CInt(AscW(Licenza.Substring(ContaDig, 1)) * (DataOraInstallazione.Second - (ContaDig * 3)) / 3)

                If ValoreDaControllare >= 97 AndAlso ValoreDaControllare <= 122 OrElse ValoreDaControllare >= 65 AndAlso ValoreDaControllare <= 90 Then
                    '****CONVERTI IN STRINGA****
                    StringaDaInserire = Convert.ToChar(ValoreDaControllare)

                    sb.Append(StringaDaInserire.ToUpper)
                    If sb.Length = 7 Then Exit For
                End If
            Next
        End If

        '*** Fase 3 ***
        For iGiorni = 44 To 4 Step -4
            ' Phase 3 tries month × n − 1 for n = 44, 40, … 4 and keeps the first letter. For
            ' example, month 2 gives 87 = 'W' at once, while month 1 never reaches 65 and adds
            ' nothing.
            ValoreDaControllare = (DataOraInstallazione.Month * iGiorni) - 1
            If ValoreDaControllare >= 97 AndAlso ValoreDaControllare <= 122 OrElse ValoreDaControllare >= 65 AndAlso ValoreDaControllare <= 90 Then
                '****CONVERTI IN STRINGA****
                StringaDaInserire = Convert.ToChar(ValoreDaControllare)

                sb.Append(StringaDaInserire.ToUpper)
                Exit For
            End If
        Next

        '*** Fase 4 ***
        For iAnni = 100 To 1000 Step 62
            ' Phase 4 tries (year − 3·n)/24 for n = 100, 162, … 968 and appends the first result
            ' that is a letter, if any.
            ValoreDaControllare = CInt((DataOraInstallazione.Year - (iAnni * 3)) / 24)
            If ValoreDaControllare >= 97 AndAlso ValoreDaControllare <= 122 OrElse ValoreDaControllare >= 65 AndAlso ValoreDaControllare <= 90 Then
                '****CONVERTI IN STRINGA****
                StringaDaInserire = Convert.ToChar(ValoreDaControllare)

                sb.Append(StringaDaInserire.ToUpper)
                Exit For
            End If
        Next

        '*** Fase 5 ***
        For iGiorni = 1 To 100 Step 11
            ' Phase 5 tries day × n²/8 for n = 1, 12, 23 … 100. Example: day 5 gives 1 for n = 1,
            ' then 5×144/8 = 90 = 'Z' for n = 12.
            ValoreDaControllare = CInt(DataOraInstallazione.Day * iGiorni ^ 2 / 8)
            If ValoreDaControllare >= 97 AndAlso ValoreDaControllare <= 122 OrElse ValoreDaControllare >= 65 AndAlso ValoreDaControllare <= 90 Then
                '****CONVERTI IN STRINGA****
                StringaDaInserire = Convert.ToChar(ValoreDaControllare)

                sb.Append(StringaDaInserire.ToUpper)
                Exit For
            End If
        Next

        '*** Fase 6 ***
        While sb.Length < 10
            For ContaDig As Integer = 1 To Licenza.Length - 1
                ' Phase 6 adds 2·(second − 3·index)/5 to the character code (the division binds
                ' before the +) and sweeps indexes 1 to Length−1 repeatedly until 10 characters
                ' exist. Example: 'k' (107) at index 1 with second 10 gives 107 + 14/5 = 109.8 →
                ' 110 = 'n' → 'N'.
                ValoreDaControllare = CInt(AscW(Licenza.Substring(ContaDig, 1)) + 2 * (DataOraInstallazione.Second - (ContaDig * 3)) / 5)
                If ValoreDaControllare >= 97 AndAlso ValoreDaControllare <= 122 OrElse ValoreDaControllare >= 65 AndAlso ValoreDaControllare <= 90 Then
                    '****CONVERTI IN STRINGA****
                    StringaDaInserire = Convert.ToChar(ValoreDaControllare)
                    sb.Append(StringaDaInserire.ToUpper)
                    If sb.Length = 10 Then Exit For
                End If
            Next
        End While


        '****Controllo Licenza****
        If sb.ToString = ChiaveUtente Then
            ' Exact, case-sensitive match with the locally derived key, so no web check is needed.
            StringaChiave = True
        Else 'altrimenti controllo su Web
            ' The web path runs only on this instance's first call and only when the website
            ' answers.
            If HasTestedLicenza = False Then
                If FunzioniWeb.WebSiteIsAvailable = True Then

                    ' A new AssistenzaSoftware sharing this configuration decides whether the user
                    ' currently has assistance.
                    If (New AssistenzaSoftware With {.ConfigurazioniSoftware = ConfigurazioniSoftware}).CheckHasAssistenza = True Then
                        'inserito ok aggiorna dati
                        With ConfigurazioniSoftware.CurrentUser
                            .License.DataUltimoTest = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataControlloWeb)
                            ' The derived key is stored instead of ChiaveUtente, so the next
                            ' ControllaLicenza matches locally as long as the mail and
                            ' installation date are unchanged. ControlloTrial is changed here but
                            ' the trial record is not written.
                            .License.RegistrationKey = sb.ToString
                            .License.Write()
                            .Trial.ControlloTrial = 2
                        End With
                        StringaChiave = True
                    End If
                End If
            End If
        End If
        ' Set whatever the outcome, which ends web checks for this instance.
        HasTestedLicenza = True

        Return StringaChiave

    End Function

    ''' <summary>
    ''' Ends by setting TrialObject.Validita to Disabled or TrialMode unless it is already Licensed.
    ''' Callers pass CurrentUser.Trial, which is the same object read in the Validita checks here.
    ''' </summary>
    Private Sub TestaLicenzaTrial(TrialObject As TrialClass)

        If ConfigurazioniSoftware.CurrentUser.Mail.Length > 0 Then
            ' An empty key never equals a non-empty derived key, so this can only succeed through
            ' TestaLicenza's one-time web check.
            If TestaLicenza(String.Empty) = True Then
                ConfigurazioniSoftware.CurrentUser.Trial.Validita = ControlloTrialResult.Licensed
            End If
        End If

        If ConfigurazioniSoftware.CurrentUser.Trial.Validita <> ControlloTrialResult.Licensed Then

            'test solo se non è programma licenzato
            Dim minimadatainstallabile As Date =
                DateAdd(DateInterval.Day,
                        150,
                        ControlStringToData(TrialObject.DataInstallazione, TipoCampoControl.DataAttivazione))
            ' The reset applies once 150 days have passed since the stored installation date.
            ' ControlloTrial goes back to 0 and the installation date becomes now, which starts a
            ' new trial period and also clears an earlier rollback flag before the check below.
            ' The reset is saved by the Write in whichever date branch follows.
            If minimadatainstallabile <= Now.Date Then

                TrialObject.ControlloTrial = 0
                TrialObject.DataInstallazione =
                    DataToControlString(Now, TipoCampoControl.DataAttivazione)

            End If
        End If

        ' A rollback flag saved on an earlier run keeps the program disabled at every start, with
        ' messages 144–146, until the 150-day reset clears it.
        If TrialObject.ControlloTrial = 1 Then
            With ConfigurazioniSoftware
                MessageBox.Show(.DescrizioniInLingua(144) & Environment.NewLine &
                                .DescrizioniInLingua(145) & Environment.NewLine & Environment.NewLine &
                                .DescrizioniInLingua(146), .DescrizioniInLingua(.Constants.Messages.Attenzione),
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End With
            TrialObject.Validita = ControlloTrialResult.Disabled
            Exit Sub
        End If

        Dim datacontrollo As Date = My.Computer.Clock.LocalTime
        ' Current time at or before the saved last access means the clock went backwards. The flag
        ' 1 is saved, and the last-access stamp stays unchanged.
        If datacontrollo <= ControlStringToData(TrialObject.DataUltimoAccesso, TipoCampoControl.DataCorrente) Then

            'data ora attuale <= data ora ultimo avvio
            '**trial sospetta
            TrialObject.ControlloTrial = 1
            TrialObject.Write()
            With ConfigurazioniSoftware
                MessageBox.Show(.DescrizioniInLingua(144) & Environment.NewLine &
                                .DescrizioniInLingua(145) & Environment.NewLine & Environment.NewLine &
                                .DescrizioniInLingua(146), .DescrizioniInLingua(.Constants.Messages.Attenzione),
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End With
            TrialObject.Validita = ControlloTrialResult.Disabled
            Exit Sub


        ElseIf datacontrollo >
               (DateAdd(DateInterval.Day,
                        ConfigurazioniSoftware.Constants.Application.GiorniValiditaTrial,
                        ControlStringToData(TrialObject.DataInstallazione, TipoCampoControl.DataAttivazione))) Then  'data ora attuale > data ora richiesta installazione + giorni trial
            '**fine trial
            TrialObject.DataUltimoAccesso = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataCorrente)
            ' After expiry the last-access stamp is still refreshed and saved, so the rollback
            ' test keeps a current reference on later runs.
            TrialObject.Write()

            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(147) & Environment.NewLine & Environment.NewLine &
                            ConfigurazioniSoftware.DescrizioniInLingua(146),
                            ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            TrialObject.Validita = ControlloTrialResult.Disabled
            Exit Sub

        Else

            ' Valid trial: last access is refreshed and the remaining days are counted from today
            ' to installation + trial length. Example: a 30-day trial installed ten days ago at
            ' 10:00 gives 20.
            TrialObject.DataUltimoAccesso =
                DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataCorrente)
            TrialObject.GiorniUtilizzoResiduo = DateDiff(DateInterval.Day,
                                                         Now.Date,
                                                         DateAdd(DateInterval.Day,
                                                                 ConfigurazioniSoftware.Constants.Application.
                                                                     GiorniValiditaTrial,
                                                                 ControlStringToData(TrialObject.DataInstallazione,
                                                                                     TipoCampoControl.DataAttivazione)))
            TrialObject.Write()

            TrialObject.Validita = ControlloTrialResult.TrialMode

            ' A file named fi.txt in the main directory, if present, is removed whenever the trial
            ' is confirmed valid.
            If FunzioniFiles.File.TestaEsistenza(
                    String.Format("{0}\fi.txt", ConfigurazioniSoftware.MainDirectory)) = True Then _
                FunzioniFiles.File.Delete(
                    String.Format("{0}\fi.txt",
                                  ConfigurazioniSoftware.MainDirectory))

            Exit Sub

        End If
    End Sub

    ''' <summary>
    ''' Each value picks its own field order and offsets in DataToControlString and
    ''' ControlStringToData. A string must be decoded with the same value that encoded it.
    ''' DataControlloAssistenza falls to the final Else branch of both.
    ''' </summary>
    Public Enum TipoCampoControl As Integer
        DataAttivazione = 1
        DataCorrente = 2
        DataRichiesta = 3
        DataControlloWeb = 4
        DataControlloAssistenza = 5
    End Enum

    ''' <summary>
    ''' Serve per criptare le date in un formato numerico non interpretabile in date per la visualizzazione dell'utente.
    ''' Le date vengono decriptate con le relative funzioni specializzate.
    ''' </summary>
    Public Function DataToControlString(DataOra As Date, Campo As TipoCampoControl) As String

        ' Every field plus its offset has exactly two digits (for example second+20 is 20–79 and
        ' day+24 is 25–55), except the year, which has four. Each string is therefore 14
        ' characters with no separators, which the fixed Substring positions in
        ' ControlStringToData rely on.
        Dim StringaRitorno As String

        ' Example for DataAttivazione: second 5, month 3, minute 0, day 9, hour 7 give "25", "14",
        ' "35", "33", "20", followed by the four-digit year plus 251.
        If Campo = TipoCampoControl.DataAttivazione Then

            '(Secondi+20) (Mese+11) (Minuti+35) (Giorno+24) (Ora+13) (Anno+251)
            StringaRitorno = (DataOra.Second + 20).ToString & (DataOra.Month + 11).ToString & (DataOra.Minute + 35).ToString & (DataOra.Day + 24).ToString & (DataOra.Hour + 13).ToString & (DataOra.Year + 251).ToString

        ElseIf Campo = TipoCampoControl.DataCorrente Then

            '(Mese+21) (Secondi+21) (Ora+34) (Anno+301) (Minuti+22) (Giorno+20)
            StringaRitorno = (DataOra.Month + 21).ToString & (DataOra.Second + 21).ToString & (DataOra.Hour + 34).ToString & (DataOra.Year + 301).ToString & (DataOra.Minute + 22).ToString & (DataOra.Day + 20).ToString

        ElseIf Campo = TipoCampoControl.DataControlloWeb Then
            '(Secondi+30) (Mese+33) (Anno+255) (Minuti+21) (Giorno+15) (Ora+14)
            StringaRitorno = (DataOra.Second + 30).ToString & (DataOra.Month + 33).ToString & (DataOra.Year + 255).ToString & (DataOra.Minute + 21).ToString & (DataOra.Day + 15).ToString & (DataOra.Hour + 14).ToString

        ElseIf Campo = TipoCampoControl.DataRichiesta Then

            '(Secondi+33) (Giorni+22) (Anno+212) (Ora+15) (Mese+25) (Minuti+30)
            StringaRitorno = (DataOra.Second + 33).ToString & (DataOra.Day + 22).ToString & (DataOra.Year + 212).ToString & (DataOra.Hour + 15).ToString & (DataOra.Month + 25).ToString & (DataOra.Minute + 30).ToString

        Else

            '(Secondi+31) (Giorno+21) (Anno+200) (Ora+18) (Mese+15) (Minuti+30)
            StringaRitorno = (DataOra.Second + 31).ToString & (DataOra.Day + 21).ToString & (DataOra.Year + 200).ToString & (DataOra.Hour + 18).ToString & (DataOra.Month + 15).ToString & (DataOra.Minute + 30).ToString

        End If

        Return StringaRitorno
    End Function

    ''' <summary>
    ''' Serve per decriptare le date criptate con la funzione DataToControlString
    ''' </summary>
    Public Function ControlStringToData(ControlString As String, Campo As TipoCampoControl) As Date

        Dim StringaDaConvertire As String = ControlString
        Dim DataDaRestituire As DateTime

        If Campo = TipoCampoControl.DataAttivazione Then
            ' Positions mirror the DataAttivazione layout: 0–1 second, 2–3 month, 4–5 minute, 6–7
            ' day, 8–9 hour, 10–13 year. A short or non-numeric string makes Substring or Parse
            ' throw, and out-of-range values make the Date constructor throw.
            DataDaRestituire = New Date(year:=Int32.Parse(StringaDaConvertire.Substring(10, 4)) - 251,
                                   month:=Int32.Parse(StringaDaConvertire.Substring(2, 2)) - 11,
                                   day:=Int32.Parse(StringaDaConvertire.Substring(6, 2)) - 24,
                                   hour:=Int32.Parse(StringaDaConvertire.Substring(8, 2)) - 13,
                                   minute:=Int32.Parse(StringaDaConvertire.Substring(4, 2)) - 35,
                                   second:=Int32.Parse(StringaDaConvertire.Substring(0, 2)) - 20,
                                   calendar:=New Globalization.GregorianCalendar)
        ElseIf Campo = TipoCampoControl.DataCorrente Then

            'data corrente
            DataDaRestituire = New Date(year:=Int32.Parse(StringaDaConvertire.Substring(6, 4)) - 301,
                                   month:=Int32.Parse(StringaDaConvertire.Substring(0, 2)) - 21,
                                   day:=Int32.Parse(StringaDaConvertire.Substring(12, 2)) - 20,
                                   hour:=Int32.Parse(StringaDaConvertire.Substring(4, 2)) - 34,
                                   minute:=Int32.Parse(StringaDaConvertire.Substring(10, 2)) - 22,
                                   second:=Int32.Parse(StringaDaConvertire.Substring(2, 2)) - 21,
                                   calendar:=New Globalization.GregorianCalendar)

        ElseIf Campo = TipoCampoControl.DataControlloWeb Then

            ' Layout: 0–1 second, 2–3 month, 4–7 year, 8–9 minute, 10–11 day, 12–13 hour, matching
            ' the DataControlloWeb encoding order.
            DataDaRestituire = New Date(year:=Int32.Parse(StringaDaConvertire.Substring(4, 4)) - 255,
                               month:=Int32.Parse(StringaDaConvertire.Substring(2, 2)) - 33,
                               day:=Int32.Parse(StringaDaConvertire.Substring(10, 2)) - 15,
                               hour:=Int32.Parse(StringaDaConvertire.Substring(12, 2)) - 14,
                               minute:=Int32.Parse(StringaDaConvertire.Substring(8, 2)) - 21,
                               second:=Int32.Parse(StringaDaConvertire.Substring(0, 2)) - 30,
                               calendar:=New Globalization.GregorianCalendar)

        ElseIf Campo = TipoCampoControl.DataRichiesta Then

            ' Layout: 0–1 second, 2–3 day, 4–7 year, 8–9 hour, 10–11 month, 12–13 minute.
            DataDaRestituire = New Date(year:=Int32.Parse(StringaDaConvertire.Substring(4, 4)) - 212,
                               month:=Int32.Parse(StringaDaConvertire.Substring(10, 2)) - 25,
                               day:=Int32.Parse(StringaDaConvertire.Substring(2, 2)) - 22,
                               hour:=Int32.Parse(StringaDaConvertire.Substring(8, 2)) - 15,
                               minute:=Int32.Parse(StringaDaConvertire.Substring(12, 2)) - 30,
                               second:=Int32.Parse(StringaDaConvertire.Substring(0, 2)) - 33,
                               calendar:=New Globalization.GregorianCalendar)

        Else

            ' Same layout as DataRichiesta, but with the offsets of the final Else branch of
            ' DataToControlString.
            DataDaRestituire = New Date(year:=Int32.Parse(StringaDaConvertire.Substring(4, 4)) - 200,
                               month:=Int32.Parse(StringaDaConvertire.Substring(10, 2)) - 15,
                               day:=Int32.Parse(StringaDaConvertire.Substring(2, 2)) - 21,
                               hour:=Int32.Parse(StringaDaConvertire.Substring(8, 2)) - 18,
                               minute:=Int32.Parse(StringaDaConvertire.Substring(12, 2)) - 30,
                               second:=Int32.Parse(StringaDaConvertire.Substring(0, 2)) - 31,
                               calendar:=New Globalization.GregorianCalendar)

        End If

        Return DataDaRestituire
    End Function

#End Region

#Region "ChiaveLicenza"

    ''' <summary>
    ''' Stamps the request time, builds a one-row table of encrypted fields, saves it as XML under a
    ''' random serial and returns that serial. The trial dates must already hold valid encoded
    ''' strings, because all three are decoded below.
    ''' </summary>
    Public Function GeneraChiaveLicenzaTest() As String

        ConfigurazioniSoftware.CurrentUser.Trial.DataInvioRichiestaAttivazione =
            DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataRichiesta)

        Dim Licenza As New Data.DataSet
        Dim Tabella As New Data.DataTable

        With Tabella.Columns

            .Add("E1a", Type.GetType("System.Object"))
            .Add("E2a", Type.GetType("System.Object"))
            .Add("E3a", Type.GetType("System.Object"))
            .Add("E4a", Type.GetType("System.Object"))
            .Add("E5a", Type.GetType("System.Object"))
            .Add("E6a", Type.GetType("System.Object"))
            .Add("E7a", Type.GetType("System.Object"))
            .Add("E8a", Type.GetType("System.Object"))
            .Add("E9a", Type.GetType("System.Object"))
            .Add("E10a", Type.GetType("System.Object"))
            .Add("E11a", Type.GetType("System.Object"))

            .Add("E1b", Type.GetType("System.Object"))
            .Add("E2b", Type.GetType("System.Object"))
            .Add("E3b", Type.GetType("System.Object"))
            .Add("E4b", Type.GetType("System.Object"))
            .Add("E5b", Type.GetType("System.Object"))
            .Add("E6b", Type.GetType("System.Object"))
            .Add("E7b", Type.GetType("System.Object"))
            .Add("E8b", Type.GetType("System.Object"))
            .Add("E9b", Type.GetType("System.Object"))
            .Add("E10b", Type.GetType("System.Object"))
            .Add("E11b", Type.GetType("System.Object"))
            .Add("E14b", GetType(Object))
        End With


        ' Adds the single row that every Item assignment below writes into.
        Tabella.Rows.Add()

        ' A fresh key and IV are made on each call and copied into the instance fields that
        ' CriptaStringa uses, so no encryption may happen before these lines.
        myRijndael.GenerateKey()
        myRijndael.GenerateIV()
        key = myRijndael.Key
        IV = myRijndael.IV

        ' ASCIIEncoding turns characters outside ASCII into '?', so accented names lose those
        ' letters before encryption.
        Dim encoding As System.Text.ASCIIEncoding
        encoding = New System.Text.ASCIIEncoding

        Dim data1 As Date

        data1 =
            ControlStringToData(ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione,
                                TipoCampoControl.DataAttivazione)
        Dim data2 As Date =
                ControlStringToData(ConfigurazioniSoftware.CurrentUser.Trial.DataUltimoAccesso,
                                    TipoCampoControl.DataCorrente)
        Dim data3 As Date =
                ControlStringToData(ConfigurazioniSoftware.CurrentUser.Trial.DataInvioRichiestaAttivazione,
                                    TipoCampoControl.DataRichiesta)

        With Tabella.Rows(0)

            ' Dates are written as d/M/yyyy H.m.s without zero padding. For example, day 9, month
            ' 3, hour 7, minute 0, second 5 become "9/3/<year> 7.0.5".
            .Item("E1a") = CriptaStringa(encoding.GetBytes(data2.Day & "/" & data2.Month & "/" & data2.Year & " " & data2.Hour & "." & data2.Minute & "." & data2.Second))
            .Item("E3a") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Trial.
                                                ControlloTrial.ToString))
            .Item("E4a") = CriptaStringa(encoding.GetBytes(data1.Day & "/" & data1.Month & "/" & data1.Year & " " & data1.Hour & "." & data1.Minute & "." & data1.Second))
            .Item("E2b") = CriptaStringa(encoding.GetBytes(data3.Day & "/" & data3.Month & "/" & data3.Year & " " & data3.Hour & "." & data3.Minute & "." & data3.Second))

            ' E3b holds the key and IV themselves, passed only through CriptaChiavi's fixed byte
            ' swaps and not encrypted.
            .Item("E3b") = CriptaChiavi(key, IV)

        End With

        ' Saves the request stamp set at the start of this method.
        ConfigurazioniSoftware.CurrentUser.Trial.Write()

        With Tabella.Rows(0)

            ' Each user field must be non-Nothing, since Encoding.GetBytes throws on a null
            ' string.
            .Item("E2a") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Cognome))
            .Item("E8b") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Nome))
            .Item("E5a") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.CodiceFiscale))
            .Item("E4b") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.RagioneSociale))
            .Item("E8a") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.PartitaIva))
            .Item("E11b") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.
                                                CodiceFiscaleAzienda))
            .Item("E14b") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.
                                                CodiceDestinatario))
            .Item("E6a") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Mail))
            .Item("E10a") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Telefono))
            .Item("E11a") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Fax))
            .Item("E5b") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.CAP))
            .Item("E10b") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Provincia))
            .Item("E1b") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Nazione))
            .Item("E9a") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Indirizzo))
            .Item("E7a") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Citta))
            .Item("E7b") = CriptaStringa(encoding.GetBytes(My.Computer.Info.OSFullName))
            .Item("E6b") = CriptaStringa(encoding.GetBytes(My.Computer.Info.OSVersion))
            .Item("E9b") = CriptaStringa(encoding.GetBytes(ConfigurazioniSoftware.CurrentUser.Richieste))

        End With

        Dim random As New Random
        Dim SerialNumberPiece1 As String = String.Empty
        Dim serialNumberPiece2 As String = String.Empty
        Dim SerialNumberPiece3 As String = String.Empty

        'SerialNumber generato da una Random che viene "affumicato dall'utente".
        'Es. SerialNumber=Random.Nextdouble().ToString + ora + mese + etc 
        'Prima parte di 7 cifre
        While SerialNumberPiece1.Length <> 7
            ' Each piece is retried until its text has exactly the required length. Negative, too
            ' short, too long or non-integral results are drawn again. Example: 0.4821337 →
            ' 4821337, minus hour 14 and month 6, plus minute 30 and day 9, gives 4821356, which
            ' is accepted.
            SerialNumberPiece1 =
                (Math.Round(random.NextDouble(), 7) * 10000000 - My.Computer.Clock.LocalTime.Hour -
                 My.Computer.Clock.LocalTime.Month + My.Computer.Clock.LocalTime.Minute + My.Computer.Clock.LocalTime.Day
                    ) _
                    .ToString
        End While
        'seconda parte di 3 cifre
        While serialNumberPiece2.Length <> 3
            serialNumberPiece2 =
                (Math.Round(random.NextDouble(), 3) * 1000 - My.Computer.Clock.LocalTime.Month -
                 My.Computer.Clock.LocalTime.Day) _
                    .ToString
        End While
        'terza parte di 5 cifre
        While SerialNumberPiece3.Length <> 5
            SerialNumberPiece3 =
                (Math.Round(random.NextDouble(), 5) * 100000 + My.Computer.Clock.LocalTime.Hour +
                 My.Computer.Clock.LocalTime.Minute - My.Computer.Clock.LocalTime.Day) _
                    .ToString
        End While

        ' Format: 7 digits, "05", 3 digits, "01", 5 digits, for 19 characters in total.
        Dim mySerial As String = SerialNumberPiece1 & "05" & serialNumberPiece2 & "01" & SerialNumberPiece3

        Licenza.Tables.Add(Tabella)
        ' The serial is appended directly to PercorsoFilesXML, so that path must end with a
        ' separator. WriteSchema stores the column definitions together with the data.
        Licenza.WriteXml(String.Format("{0}{1}.xml", ConfigurazioniSoftware.PercorsoFilesXML, mySerial),
                         Data.XmlWriteMode.WriteSchema)

        Return mySerial

    End Function

    ''' <summary>
    ''' A single instance is shared by every Licenza object. Only the key and IV copied into the
    ''' instance fields below are used per object.
    ''' </summary>
    Private Shared myRijndael As New Security.Cryptography.RijndaelManaged
    Dim key() As Byte
    Dim IV() As Byte


    ''' <summary>
    ''' Builds a new encryptor from the instance key and IV on every call. With RijndaelManaged's
    ''' default CBC mode and PKCS7 padding, the output is a multiple of 16 bytes (10 input bytes
    ''' become 16).
    ''' </summary>
    Private Function CriptaStringa(sourceBytes() As Byte) As Byte()

        Dim encryptor As ICryptoTransform

        encryptor = myRijndael.CreateEncryptor(key, IV)

        Dim encryptedBytes() As Byte
        ReDim encryptedBytes(sourceBytes.Length)
        ' This makes encryptedBytes refer to sourceBytes itself; the array created by ReDim is
        ' replaced.
        encryptedBytes = sourceBytes

        Return encryptor.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length)

    End Function

    ''' <summary>
    ''' Copies the key and then the IV into one array and applies a fixed sequence of swaps. Order
    ''' matters: undoing it means applying the same swaps in reverse order. Index 32 is used, so the
    ''' arrays must total at least 33 bytes; the default 32-byte key and 16-byte IV give 48.
    ''' </summary>
    Private Function CriptaChiavi(Key As Array, IV As Array) As Array

        Dim NuovoArray(Key.Length + IV.Length - 1) As Byte
        Dim Posizione As Integer = 0
        Dim Valore As Byte
        Dim Valore2 As Byte

        For Each Valore In Key

            NuovoArray(Posizione) = Valore
            Posizione += 1
        Next

        For Each Valore2 In IV

            NuovoArray(Posizione) = Valore2
            Posizione += 1
        Next

        ' The first swap moves the byte from position 31 (the key's last byte) to position 3.
        ' Later swaps move position 3 again.
        Valore = NuovoArray(31)
        NuovoArray(31) = NuovoArray(3)
        NuovoArray(3) = Valore

        Valore = NuovoArray(25)
        NuovoArray(25) = NuovoArray(3)
        NuovoArray(3) = Valore

        Valore = NuovoArray(29)
        NuovoArray(29) = NuovoArray(2)
        NuovoArray(2) = Valore

        Valore = NuovoArray(25)
        NuovoArray(25) = NuovoArray(12)
        NuovoArray(12) = Valore

        Valore = NuovoArray(15)
        NuovoArray(15) = NuovoArray(12)
        NuovoArray(12) = Valore

        Valore = NuovoArray(12)
        NuovoArray(12) = NuovoArray(3)
        NuovoArray(3) = Valore

        Valore = NuovoArray(21)
        NuovoArray(21) = NuovoArray(7)
        NuovoArray(7) = Valore

        Valore = NuovoArray(4)
        NuovoArray(4) = NuovoArray(25)
        NuovoArray(25) = Valore

        Valore = NuovoArray(18)
        NuovoArray(18) = NuovoArray(25)
        NuovoArray(25) = Valore

        Valore = NuovoArray(32)
        NuovoArray(32) = NuovoArray(30)
        NuovoArray(30) = Valore

        Valore = NuovoArray(2)
        NuovoArray(2) = NuovoArray(31)
        NuovoArray(31) = Valore

        Valore = NuovoArray(31)
        NuovoArray(31) = NuovoArray(22)
        NuovoArray(22) = Valore

        Return NuovoArray

    End Function


#End Region

End Class
