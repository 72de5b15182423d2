Option Strict On
Imports System.Globalization
Public Class Opzioni

    ''' <summary>
    ''' Supplies PercorsoFilesXML and FastOpenXml; Load and Save both use it, so it must be set
    ''' first.
    ''' </summary>
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware

    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Set(ByVal value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
        Get
            Return _ConfigurazioniSoftware
        End Get
    End Property

    ''' <summary>
    ''' Reads Parametri.xml as Codice/Valore pairs and copies each known code into its property. A
    ''' code missing from the file leaves its property unchanged, and an unknown code is ignored.
    ''' HasData reports whether a file was found.
    ''' </summary>
    Public Sub Load()
        Dim percorsoFile As String = ConfigurazioniSoftware.PercorsoFilesXML & "\Parametri.xml"
        If FunzioniFiles.File.TestaEsistenza(percorsoFile) Then

            ' Apro il file XML con i parametri di configurazione

            Dim dtAppoggio As New DataTable
            ' Only two string columns are defined, so every value is read as text and converted
            ' per key below.
            With dtAppoggio.Columns
                If .Count = 0 Then
                    .Add("Codice", GetType(String))
                    .Add("Valore", GetType(String))
                End If
            End With

            Dim ListaTabelle As New List(Of DataTable)
            ListaTabelle.Add(dtAppoggio)
            ConfigurazioniSoftware.FastOpenXml(ListaTabelle, percorsoFile)

            ' Each row is one option, dispatched on its key text, which must match exactly,
            ' including case and spaces.
            For Each RigaCorrente As DataRow In dtAppoggio.Rows
                Select Case RigaCorrente.Item("Codice").ToString
                    Case "LINGUA"
                        ' Upper-cased to match the ITALIANO/ENGLISH form that the fallback below
                        ' produces.
                        LinguaUtente = RigaCorrente.Item("Valore").ToString.ToUpper
                    Case "SFONDO MASCHERE"
                        Try
                            FileSfondo = RigaCorrente.Item("Valore").ToString
                        Catch ex As Exception

                        End Try
                    Case "PERCORSO BACKUP"
                        PercorsoBackup = RigaCorrente.Item("Valore").ToString
                    ' Save writes the date as day-month-year with dashes and two-digit day and
                    ' month, so the parts are read by position: characters 0-1 are the day, 3-4
                    ' the month, and from 6 onward the year. A malformed or out-of-range value is
                    ' swallowed and the previous date is kept.
                    Case "LAST BACKUP"
                        Try
                            Dim strDataBackup As String = RigaCorrente.Item("Valore").ToString
                            Dim dataBackup As New DateTime(Integer.Parse(strDataBackup.Substring(6)), Integer.Parse(strDataBackup.Substring(3, 2)) _
                                                              , Integer.Parse(strDataBackup.Substring(0, 2)), New GregorianCalendar)
                            DataUltimoBackup = dataBackup
                        Catch ex As Exception

                        End Try

                    Case "SCREEN SIZE"
                        ScreenSize = RigaCorrente.Item("Valore").ToString
                    Case "ORARI ORDINE VISUALIZZA"
                        OrariOrdineVisualizza = RigaCorrente.Item("Valore").ToString
                    Case "COMMESSE ORDINE VISUALIZZA"
                        CommesseOrdineVisualizza = RigaCorrente.Item("Valore").ToString
                    Case "DIPENDENTI TESSERINO TEMPLATE"
                        DipendentiTesserino_Template = RigaCorrente.Item("Valore").ToString

                    Case "RICERCA DIPENDENTE SORT"
                        RicercaDipendenteSort = RigaCorrente.Item("Valore").ToString

                    Case "RICERCA DIPENDENTE TIPO"
                        ' Save stores the enum as its integer value; here the stored text is
                        ' converted back to RicercaTipoEnum with CType.
                        RicercaDipendenteTipo = CType(RigaCorrente.Item("Valore"), RicercaTipoEnum)

                    Case "TIPO VISUALIZZAZIONE"
                        TipoVisualizzazione = RigaCorrente.Item("Valore").ToString
                    Case "CONNESSIONE TIPO"                         ' Il tipo di connessione preferita
                        ' Integer.Parse is outside any Try, so a non-numeric value throws out of
                        ' Load and the remaining keys are not read.
                        ConnessioneTipo = Integer.Parse(CStr(RigaCorrente.Item("Valore")))
                    Case "CONNESSIONE STRING"
                        ConnessioneString = RigaCorrente.Item("Valore").ToString
                    Case "HAS GESTIONE SEDE"
                        ' Boolean.Parse accepts True or False in any case, the form a Boolean
                        ' takes in the string column when saved; any other text throws out of
                        ' Load.
                        HasGestioneSede = Boolean.Parse(CStr(RigaCorrente.Item("Valore")))
                    ' Same positional day-month-year parsing as LAST BACKUP, with failures
                    ' ignored.
                    Case "DATA TEST AGGIORNAMENTI"
                        Try
                            Dim strDataAggiornamenti As String = RigaCorrente.Item("Valore").ToString
                            Dim dataAggiorn As New DateTime(Integer.Parse(strDataAggiornamenti.Substring(6)), Integer.Parse(strDataAggiornamenti.Substring(3, 2)) _
                                                      , Integer.Parse(strDataAggiornamenti.Substring(0, 2)), New GregorianCalendar)
                            DataTestAggiornamenti = dataAggiorn
                        Catch ex As Exception
                        End Try
                    Case "DATA TEST PROMOZIONI"
                        Try
                            Dim strDataPromozioni As String = RigaCorrente.Item("Valore").ToString
                            Dim dataPromo As New DateTime(Integer.Parse(strDataPromozioni.Substring(6)), Integer.Parse(strDataPromozioni.Substring(3, 2)) _
                                                      , Integer.Parse(strDataPromozioni.Substring(0, 2)), New GregorianCalendar)
                            DataTestPromozioni = dataPromo
                        Catch ex As Exception
                        End Try

                    ' Only Y sets the flag. N or any other value leaves it as it was, which is
                    ' False on a new instance.
                    Case "NC4-TESTED"
                        If RigaCorrente.Item("Valore").ToString.ToUpper = "Y" Then HasNC4Tested = True

                    Case "PUO INVIARE MAIL VIA SOFTWARE"
                        ' CType turns the stored text True or False into a Boolean; unlike the
                        ' date keys, a bad value here is not caught.
                        CanSendMail = CType(RigaCorrente.Item("Valore"), Boolean)

                    Case Else

                End Select
            Next

            dtAppoggio.Dispose()

            HasData = True
        Else
            ' With no file, the language is guessed from the current culture's native name and
            ' every other option keeps its field default. "italiano (Italia)" upper-cases to a
            ' name starting with ITALIANO and selects it; any other culture gives ENGLISH. The
            ' length test keeps Substring from throwing on names shorter than eight characters.
            LinguaUtente = CultureInfo.CurrentCulture.NativeName
            If LinguaUtente.Length >= 8 AndAlso LinguaUtente.Substring(0, 8).ToUpper = "ITALIANO" Then
                LinguaUtente = "ITALIANO"
            Else
                LinguaUtente = "ENGLISH"
            End If

            HasData = False
        End If
    End Sub

    ''' <summary>
    ''' Writes every option on each call, so the file always holds the full key set that Load
    ''' understands. Row order does not matter because Load dispatches on Codice.
    ''' </summary>
    Public Sub Save()
        Dim _ds As New DataSet
        Dim dtParametri As New DataTable
        With dtParametri
            .Columns.Add("Codice", System.Type.GetType("System.String"))
            .Columns.Add("Valore", System.Type.GetType("System.String"))

            .Rows.Add(New Object() {"LINGUA", LinguaUtente})
            .Rows.Add(New Object() {"SFONDO MASCHERE", FileSfondo})
            ' Day and month are prefixed with "0" and passed to Stringa_Destra with 2, then joined
            ' with dashes and the year. This gives the positional layout that Load parses, so
            ' changing the format breaks the Substring offsets there.
            .Rows.Add(New Object() {"DATA TEST AGGIORNAMENTI", _
                                    FunzioniStringhe.Stringa_Destra("0" & DataTestAggiornamenti.Day.ToString, 2) & "-" & _
                                    FunzioniStringhe.Stringa_Destra("0" & DataTestAggiornamenti.Month.ToString, 2) & "-" & _
                                    DataTestAggiornamenti.Year.ToString})
            .Rows.Add(New Object() {"DATA TEST PROMOZIONI", _
                                    FunzioniStringhe.Stringa_Destra("0" & DataTestPromozioni.Day.ToString, 2) & "-" & _
                                    FunzioniStringhe.Stringa_Destra("0" & DataTestPromozioni.Month.ToString, 2) & "-" & _
                                    DataTestPromozioni.Year.ToString})
            ' Stored as Y or N because Load tests only for Y.
            If HasNC4Tested = True Then
                .Rows.Add(New Object() {"NC4-TESTED", "Y"})
            Else
                .Rows.Add(New Object() {"NC4-TESTED", "N"})
            End If

            .Rows.Add(New Object() {"PUO INVIARE MAIL VIA SOFTWARE", CanSendMail})
            .Rows.Add(New Object() {"PERCORSO BACKUP", PercorsoBackup})
            .Rows.Add(New Object() {"LAST BACKUP", _
                                    FunzioniStringhe.Stringa_Destra("0" & DataUltimoBackup.Day.ToString, 2) & "-" & _
                                    FunzioniStringhe.Stringa_Destra("0" & DataUltimoBackup.Month.ToString, 2) & "-" & _
                                    DataUltimoBackup.Year.ToString})


            .Rows.Add(New Object() {"SCREEN SIZE", ScreenSize})
            .Rows.Add(New Object() {"ORARI ORDINE VISUALIZZA", OrariOrdineVisualizza})
            .Rows.Add(New Object() {"COMMESSE ORDINE VISUALIZZA", CommesseOrdineVisualizza})
            .Rows.Add(New Object() {"DIPENDENTI TESSERINO TEMPLATE", DipendentiTesserino_Template})
            .Rows.Add(New Object() {"RICERCA DIPENDENTE SORT", RicercaDipendenteSort})
            ' Saved as its integer value so that Load can convert the number back.
            .Rows.Add(New Object() {"RICERCA DIPENDENTE TIPO", CInt(RicercaDipendenteTipo)})
            .Rows.Add(New Object() {"TIPO VISUALIZZAZIONE", TipoVisualizzazione})
            .Rows.Add(New Object() {"CONNESSIONE TIPO", ConnessioneTipo})
            .Rows.Add(New Object() {"CONNESSIONE STRING", ConnessioneString})
            .Rows.Add(New Object() {"HAS GESTIONE SEDE", HasGestioneSede})

        End With

        _ds.Tables.Add(dtParametri)
        ' WriteSchema stores the column definitions in the file alongside the rows.
        _ds.WriteXml(ConfigurazioniSoftware.PercorsoFilesXML & "Parametri.xml", XmlWriteMode.WriteSchema)
        dtParametri.Dispose()
        _ds.Dispose()

        ' Marks that the options now exist on disk, the same state Load sets after reading the
        ' file.
        HasData = True

    End Sub


    ''' <summary>
    ''' True after Load reads an existing file or after Save; False on a new instance or when Load
    ''' found no file.
    ''' </summary>
    Private _HasData As Boolean = False
    Property HasData() As Boolean
        Get
            Return _HasData
        End Get
        Set(ByVal Valore As Boolean)
            If Valore <> _HasData Then
                _HasData = Valore
            End If
        End Set
    End Property

    ''' <summary>
    ''' Neither Load nor Save touches this flag; it is set and read only by callers.
    ''' </summary>
    Private _IsLinguaModificata As Boolean = False
    Property IsLinguaModificata() As Boolean
        Get
            Return _IsLinguaModificata
        End Get
        Set(ByVal Valore As Boolean)
            If Valore <> _IsLinguaModificata Then
                _IsLinguaModificata = Valore
            End If
        End Set
    End Property


    ''' <summary>
    ''' Starts 31 days before the instance is created, so without a saved value the date is already
    ''' a month in the past.
    ''' </summary>
    Private _DataTestAggiornamenti As DateTime = DateAdd(DateInterval.Day, -31, Now)
    Property DataTestAggiornamenti() As DateTime
        Get
            Return _DataTestAggiornamenti
        End Get
        Set(ByVal Valore As DateTime)
            If DateTime.Compare(Valore, _DataTestAggiornamenti) <> 0 Then
                _DataTestAggiornamenti = Valore
            End If
        End Set
    End Property

    Private _DataTestPromozioni As DateTime = DateAdd(DateInterval.Day, -31, Now)
    Property DataTestPromozioni() As DateTime
        Get
            Return _DataTestPromozioni
        End Get
        Set(ByVal Valore As DateTime)
            _DataTestPromozioni = Valore
        End Set
    End Property


    ''' <summary>
    ''' Empty until Load runs. Load sets it from the LINGUA key when that key is present, and always
    ''' sets it when the file is missing.
    ''' </summary>
    Private _LinguaUtente As String = String.Empty
    Property LinguaUtente() As String
        Get
            Return _LinguaUtente
        End Get
        Set(ByVal Valore As String)
            If Valore <> _LinguaUtente Then
                _LinguaUtente = Valore
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to COMPATTA when the file has no TIPO VISUALIZZAZIONE key.
    ''' </summary>
    Private _TipoVisualizzazione As String = "COMPATTA"
    Property TipoVisualizzazione() As String
        Get
            Return _TipoVisualizzazione
        End Get
        Set(ByVal Valore As String)
            If Valore <> _TipoVisualizzazione Then
                _TipoVisualizzazione = Valore
            End If
        End Set
    End Property

    Private _FileSfondo As String = String.Empty
    Property FileSfondo() As String
        Get
            Return _FileSfondo
        End Get
        Set(ByVal Valore As String)
            If Valore <> _FileSfondo Then
                _FileSfondo = Valore
            End If
        End Set
    End Property

    Private _ConnessioneTipo As Integer = 0
    Property ConnessioneTipo() As Integer
        Get
            Return _ConnessioneTipo
        End Get
        Set(ByVal Valore As Integer)
            _ConnessioneTipo = Valore
        End Set
    End Property

    Private _ConnessioneString As String = String.Empty
    Property ConnessioneString() As String
        Get
            Return _ConnessioneString
        End Get
        Set(ByVal Valore As String)
            If Valore <> _ConnessioneString Then
                _ConnessioneString = Valore
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True when the file has no HAS GESTIONE SEDE key.
    ''' </summary>
    Private _HasGestioneSede As Boolean = True
    Property HasGestioneSede() As Boolean
        Get
            Return _HasGestioneSede
        End Get
        Set(ByVal Valore As Boolean)
            _HasGestioneSede = Valore
        End Set
    End Property

    Private _HasNC4Tested As Boolean = False
    Property HasNC4Tested() As Boolean
        Get
            Return _HasNC4Tested
        End Get
        Set(ByVal Valore As Boolean)
            _HasNC4Tested = Valore
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so sending stays allowed unless a saved value says otherwise.
    ''' </summary>
    Private _CanSendMail As Boolean = True
    Property CanSendMail() As Boolean
        Get
            Return _CanSendMail
        End Get
        Set(ByVal Valore As Boolean)
            If Valore <> _CanSendMail Then
                _CanSendMail = Valore
            End If
        End Set
    End Property

    Private _PercorsoBackup As String = String.Empty
    Property PercorsoBackup() As String
        Get
            Return _PercorsoBackup
        End Get
        Set(ByVal Valore As String)
            If Valore <> _PercorsoBackup Then
                _PercorsoBackup = Valore
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the creation time, so a missing or unreadable LAST BACKUP makes the last backup
    ''' appear to be now.
    ''' </summary>
    Private _DataUltimoBackup As Date = Date.Now
    Property DataUltimoBackup() As Date
        Get
            Return _DataUltimoBackup
        End Get
        Set(ByVal Valore As Date)
            _DataUltimoBackup = Valore
        End Set
    End Property

    Private _ScreenSize As String = String.Empty
    Property ScreenSize() As String
        Get
            Return _ScreenSize
        End Get
        Set(ByVal Valore As String)
            If Valore <> _ScreenSize Then
                _ScreenSize = Valore
            End If
        End Set
    End Property

    Private _OrariOrdineVisualizza As String = "Codice"
    Property OrariOrdineVisualizza() As String
        Get
            Return _OrariOrdineVisualizza
        End Get
        Set(ByVal Valore As String)
            If Valore <> _OrariOrdineVisualizza Then
                _OrariOrdineVisualizza = Valore
            End If
        End Set
    End Property

    Private _CommesseOrdineVisualizza As String = "Codice"
    Property CommesseOrdineVisualizza() As String
        Get
            Return _CommesseOrdineVisualizza
        End Get
        Set(ByVal Valore As String)
            If Valore <> _CommesseOrdineVisualizza Then
                _CommesseOrdineVisualizza = Valore
            End If
        End Set
    End Property

    Private _DipendentiTesserino_Template As String = String.Empty
    Property DipendentiTesserino_Template() As String
        Get
            Return _DipendentiTesserino_Template
        End Get
        Set(ByVal Valore As String)
            _DipendentiTesserino_Template = Valore
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Cognome when the file has no RICERCA DIPENDENTE SORT key.
    ''' </summary>
    Private _RicercaDipendenteSort As String = "Cognome"
    Property RicercaDipendenteSort() As String
        Get
            Return _RicercaDipendenteSort
        End Get
        Set(ByVal Valore As String)
            If Valore <> _RicercaDipendenteSort Then
                _RicercaDipendenteSort = Valore
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Contiene and is saved as its integer value.
    ''' </summary>
    Private _RicercaDipendenteTipo As RicercaTipoEnum = RicercaTipoEnum.Contiene
    Property RicercaDipendenteTipo() As RicercaTipoEnum
        Get
            Return _RicercaDipendenteTipo
        End Get
        Set(ByVal Valore As RicercaTipoEnum)
            _RicercaDipendenteTipo = Valore
        End Set
    End Property

End Class
