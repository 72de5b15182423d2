''' <summary>
''' Ties the layer together: every class takes this object for its folders, options, current
''' user, constants, texts and XML loader. The constructor creates the folders, then loads
''' CurrentOptions and reads CurrentUser, which also gives the trial and licence their file names.
''' Folder properties end with "\".
''' </summary>
Public Class ConfigurazioniSoftware

    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private Descrizioni As Dictionary(Of Integer, String())
    Private ColonneLingua As List(Of String)

    Public ReadOnly Property Constants As New ConstantsClass
    Public ReadOnly Property CurrentOptions As Opzioni
    Public ReadOnly Property CurrentUser As User

    Public ReadOnly Property MainDirectory As String
    Public ReadOnly Property PercorsoFilesXML As String
    Public ReadOnly Property PercorsoFilesDB As String
    Public ReadOnly Property PercorsoFilesCostiRicavi As String

    Public ReadOnly Property FileUtente As String
        Get
            Return PercorsoFilesXML & "Utente.xml"
        End Get
    End Property

    Public ReadOnly Property FileLicenza As String
        Get
            Return PercorsoFilesXML & "Licenza.xml"
        End Get
    End Property

    Public ReadOnly Property FileTrial As String
        Get
            Return PercorsoFilesXML & "Trial.xml"
        End Get
    End Property

    ''' <summary>
    ''' Where earlier releases kept the trial file. ControllaLicenza copies it over FileTrial only when
    ''' FileLicenza exists, and deletes it in either case.
    ''' </summary>
    Public ReadOnly Property FileTrial_Old As String
        Get
            Return MainDirectory & "Trial.xml"
        End Get
    End Property

    ''' <summary>
    ''' Cartella is the folder the program works in; without it, the user's documents folder and
    ''' Constants.Site.ArchiviPath.
    ''' </summary>
    Public Sub New(Optional ByVal Cartella As String = Nothing)
        If String.IsNullOrEmpty(Cartella) Then
            Cartella = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\" & Constants.Site.ArchiviPath
        End If
        MainDirectory = Cartella.TrimEnd("\"c, "/"c) & "\"
        PercorsoFilesXML = MainDirectory & "XML\"
        PercorsoFilesDB = MainDirectory & "DB\"
        PercorsoFilesCostiRicavi = PercorsoFilesDB & "CostiRicavi\"
        For Each Percorso As String In {MainDirectory, PercorsoFilesXML, PercorsoFilesDB, PercorsoFilesCostiRicavi}
            FunzioniFiles.Directory.Create(Percorso)
        Next

        CurrentOptions = New Opzioni With {.ConfigurazioniSoftware = Me}
        CurrentOptions.Load()
        CurrentUser = New User With {.ConfigurazioniSoftware = Me}
        CurrentUser.Read()
    End Sub

    ''' <summary>
    ''' Fills the given tables, whose columns are already defined, with the rows of a file written
    ''' by DataSet.WriteXml, table by table in order. Columns that a given table lacks are skipped,
    ''' and values are converted to its column types.
    ''' </summary>
    Public Sub FastOpenXml(ByVal Tabelle As List(Of DataTable), ByVal NomeFile As String)
        Using dsFile As New DataSet
            dsFile.ReadXml(NomeFile)
            For Indice As Integer = 0 To Tabelle.Count - 1
                Dim Tabella As DataTable = Tabelle(Indice)
                If Indice >= dsFile.Tables.Count Then Exit For
                Dim Origine As DataTable = dsFile.Tables(Indice)

                Tabella.BeginLoadData()
                For Each RigaOrigine As DataRow In Origine.Rows
                    Dim Riga As DataRow = Tabella.NewRow
                    For Each Colonna As DataColumn In Tabella.Columns
                        If Origine.Columns.Contains(Colonna.ColumnName) Then Riga(Colonna) = RigaOrigine(Colonna.ColumnName)
                    Next
                    Tabella.Rows.Add(Riga)
                Next
                Tabella.EndLoadData()
                Tabella.AcceptChanges()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The text of a code in CurrentOptions.LinguaUtente (ITALIANO or ENGLISH; any other language
    ''' reads ENGLISH), from DescrizioniInLingua.txt beside the assembly. An unknown code gives an
    ''' empty string.
    ''' </summary>
    Public Function DescrizioniInLingua(ByVal Codice As Integer) As String
        If Descrizioni Is Nothing Then
            Dim Righe() As String = IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DescrizioniInLingua.txt"), Text.Encoding.UTF8)
            ColonneLingua = New List(Of String)(Righe(0).Split(ControlChars.Tab))
            Descrizioni = New Dictionary(Of Integer, String())
            For Each Riga As String In Righe.Skip(1)
                If Riga.Trim.Length > 0 Then Descrizioni(Integer.Parse(Riga.Split(ControlChars.Tab)(0))) = Riga.Split(ControlChars.Tab)
            Next
        End If

        Dim Colonna As Integer = ColonneLingua.IndexOf(CurrentOptions.LinguaUtente.ToUpper)
        If Colonna < 1 Then Colonna = ColonneLingua.IndexOf("ENGLISH")
        If Not Descrizioni.ContainsKey(Codice) Then Return String.Empty
        Return Descrizioni(Codice)(Colonna)
    End Function

    ''' <summary>
    ''' The page of the vendor's site for a request, with the user's e-mail and the running release.
    ''' The licence object is taken in the callers' form; the page needs nothing from it.
    ''' </summary>
    Public Function GetSoftwareRequestsPage(ByVal GestioneLicenza As Licenza, ByVal TipoRichiesta As RequestTypeEnum) As String
        Dim Pagina As String = String.Empty
        Select Case TipoRichiesta
            Case RequestTypeEnum.RinnovoAssistenza
                Pagina = "-rinnovo-assistenza.htm"
        End Select
        Return "http://" & Constants.Site.WebUrl & "/it/" & Constants.Application.NomeSoftware & Pagina &
               "?&Email=" & CurrentUser.Mail & "&Rel=" & Constants.Application.Release
    End Function

End Class
