Imports System.Xml
Imports FunzioniComuni.GestioneDB
Imports System.Data.SqlClient

Public Class Dipendenti

    ''' <summary>
    ''' Must be assigned before any other member is used: every file path and every connection
    ''' string is read from it.
    ''' </summary>
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' These are helper objects. They format strings and dates into stored-procedure parameter
    ''' values, check whether files exist, and run stored procedures.
    ''' </summary>
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniDate As New FunzioniComuni.FormattaDate
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly FunzioniDb As New FunzioniComuni.GestioneDB.GestioneDati


    ''' <summary>
    ''' The name is joined to PercorsoFilesDB by plain concatenation, so that folder value must
    ''' already end with its path separator.
    ''' </summary>
    Private ReadOnly NomeXml As String = "Dipendenti.xml"

    Public ReadOnly Property FileArchivio() As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property

    ''' <summary>
    ''' This is the in-memory cache of every employee. Load, GetDipendenteRow and the lookup and
    ''' list methods all share it. LoadTable fills it only while it has no rows. It is public, so
    ''' callers can edit rows and then persist them with SaveTable.
    ''' </summary>
    Public Property dtArchivio() As DataTable = New DataTable

    ''' <summary>
    ''' The attachments, standard-hours and residual-hours tables are each loaded lazily from their
    ''' own XML file. Each is written back as a whole file on every save or delete.
    ''' </summary>
    Private ReadOnly dtAllegati As New DataTable
    Private ReadOnly dtOreStandard As New DataTable
    Private ReadOnly dtOrariResidui As New DataTable

    Private ReadOnly Property NomeFileDipendentiAllegati() As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & "DipendentiAllegati.xml"
        End Get
    End Property
    Private ReadOnly Property NomeFileOreStandard() As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & "DipendentiOreStandard.xml"
        End Get
    End Property
    Private ReadOnly Property NomeFileDipendentiOrariResidui() As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & "DipendentiOrariResidui.xml"
        End Get
    End Property

    ''' <summary>
    ''' Builds the schema of dtArchivio, then appends rows from the XML file or from SQL Server.
    ''' Which source is used depends on the connection type passed in or configured. Columns such as
    ''' Squadra and Foto exist in the schema but are only filled from XML.
    ''' </summary>
    Private Sub LoadTable(Optional ConnessioneTipo As ConnectionTypeClass = ConnectionTypeClass.UNDEFINED)

        If dtArchivio Is Nothing Then dtArchivio = New DataTable
        With dtArchivio.Columns
            ' Columns are added only when the table has none. Repeated calls therefore keep one
            ' schema, and FastOpenXml always finds the expected columns.
            If .Count = 0 Then
                .Add("Codice", System.Type.GetType("System.Int32"))
                .Add("Cognome", System.Type.GetType("System.String"))
                .Add("Nome", System.Type.GetType("System.String"))
                'Indirizzo di Residenza
                .Add("Indirizzo", System.Type.GetType("System.String"))
                .Add("Cap", System.Type.GetType("System.String"))
                .Add("Citta", System.Type.GetType("System.String"))
                .Add("Provincia", System.Type.GetType("System.String"))
                .Add("Telefono", System.Type.GetType("System.String"))
                .Add("Cellulare", System.Type.GetType("System.String"))
                .Add("Mail", System.Type.GetType("System.String"))
                .Add("Squadra", System.Type.GetType("System.String"))
                .Add("DataAssunzione", System.Type.GetType("System.DateTime"))
                .Add("DataLicenziamento", System.Type.GetType("System.DateTime"))
                .Add("DataNascita", System.Type.GetType("System.DateTime"))
                .Add("Foto", System.Type.GetType("System.String"))
                'CONTRATTO ASSUNZIONE
                .Add("TipoAssunzione", System.Type.GetType("System.Int32"))
                .Add("Matricola", System.Type.GetType("System.String"))
                .Add("Livello", System.Type.GetType("System.String"))
                .Add("ContrattoDescrizione", System.Type.GetType("System.String"))
                .Add("ContrattoNote", System.Type.GetType("System.String"))
                'QUALIFICA
                .Add("Qualifica", System.Type.GetType("System.String"))
                'AUTORIZZAZIONE SUB APPALTO
                .Add("AutorizzazioneSubAppalto", System.Type.GetType("System.String"))
                'GENERALITA' DEL COMMITTENTE
                .Add("GeneralitaCommittente", System.Type.GetType("System.String"))
                'NOTE
                .Add("Note", System.Type.GetType("System.String"))
            End If
        End With
        ' UNDEFINED means "use the configured connection type". The option value is cast to the
        ' enum here.
        If ConnessioneTipo = ConnectionTypeClass.UNDEFINED Then ConnessioneTipo = CType(ConfigurazioniSoftware.CurrentOptions.ConnessioneTipo, ConnectionTypeClass)

        Select Case ConnessioneTipo
            Case ConnectionTypeClass.LocalXml
                ' A missing file leaves the table with its schema but no rows. Load then returns
                ' an empty list.
                If Not FunzioniFiles.File.TestaEsistenza(FileArchivio) Then Exit Sub
                Dim alTables As New List(Of DataTable)
                alTables.Add(dtArchivio)
                ConfigurazioniSoftware.FastOpenXml(alTables, FileArchivio)
            Case ConnectionTypeClass.SqlServer
                ' This selects every person record. It is called with an empty parameter list.
                Dim SQL As String = "usp_aPersone_SelectAll"
                Dim alParameters As New List(Of ParametroSql)
                Dim Connessione As New SqlConnection
                Try
                    Connessione.ConnectionString = Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneString
                    Connessione.Open()
                Catch Err As SqlException
                    Throw
                End Try
                ' Rows are appended to dtArchivio without clearing it first. Every caller in this
                ' class invokes LoadTable only when the table has no rows.
                Dim Rec1 As SqlDataReader = FunzioniDb.SP_RestituisciDataReader(Connessione, SQL, alParameters)
                alParameters.Clear()
                Do While Rec1.Read
                    Dim rowArchivio As DataRow = dtArchivio.Rows.Add()
                    ' RKID is cast with DirectCast, so the procedure must return it as a non-null
                    ' integer. It becomes the local Codice key that every lookup filters on.
                    rowArchivio("Codice") = DirectCast(Rec1("RKID"), Integer)
                    ' Each optional column is copied only when it is not null. Otherwise the cell
                    ' stays DBNull, which is what the readers below test for. Database names
                    ' differ from local names: COGNOME goes to Cognome, EMAIL to Mail, COMMENTI to
                    ' Note.
                    If Not Rec1("COGNOME") Is DBNull.Value Then rowArchivio("Cognome") = Rec1("COGNOME").ToString
                    If Not Rec1("NOME") Is DBNull.Value Then rowArchivio("Nome") = Rec1("NOME").ToString
                    If Not Rec1("Indirizzo") Is DBNull.Value Then rowArchivio("Indirizzo") = Rec1("Indirizzo").ToString
                    If Not Rec1("Cap") Is DBNull.Value Then rowArchivio("Cap") = Rec1("Cap").ToString
                    If Not Rec1("Citta") Is DBNull.Value Then rowArchivio("Citta") = Rec1("Citta").ToString
                    If Not Rec1("Provincia") Is DBNull.Value Then rowArchivio("Provincia") = Rec1("Provincia").ToString
                    If Not Rec1("Telefono") Is DBNull.Value Then rowArchivio("Telefono") = Rec1("Telefono").ToString
                    If Not Rec1("CELLULARE") Is DBNull.Value Then rowArchivio("Cellulare") = Rec1("CELLULARE").ToString
                    If Not Rec1("EMAIL") Is DBNull.Value Then rowArchivio("Mail") = Rec1("EMAIL").ToString
                    If Not Rec1("DataAssunzione") Is DBNull.Value Then rowArchivio("DataAssunzione") = DirectCast(Rec1("DataAssunzione"), Date)
                    If Not Rec1("DataLicenziamento") Is DBNull.Value Then rowArchivio("DataLicenziamento") = DirectCast(Rec1("DataLicenziamento"), Date)
                    If Not Rec1("DataNascita") Is DBNull.Value Then rowArchivio("DataNascita") = DirectCast(Rec1("DataNascita"), Date)
                    If Not Rec1("TipoAssunzione") Is DBNull.Value Then rowArchivio("TipoAssunzione") = DirectCast(Rec1("TipoAssunzione"), Integer)
                    If Not Rec1("Matricola") Is DBNull.Value Then rowArchivio("Matricola") = Rec1("Matricola").ToString
                    If Not Rec1("Livello") Is DBNull.Value Then rowArchivio("Livello") = Rec1("Livello").ToString
                    If Not Rec1("ContrattoDescrizione") Is DBNull.Value Then rowArchivio("ContrattoDescrizione") = Rec1("ContrattoDescrizione").ToString
                    If Not Rec1("ContrattoNote") Is DBNull.Value Then rowArchivio("ContrattoNote") = Rec1("ContrattoNote").ToString
                    If Not Rec1("Qualifica") Is DBNull.Value Then rowArchivio("Qualifica") = Rec1("Qualifica").ToString
                    If Not Rec1("AutorizzazioneSubAppalto") Is DBNull.Value Then rowArchivio("AutorizzazioneSubAppalto") = Rec1("AutorizzazioneSubAppalto").ToString
                    If Not Rec1("GeneralitaCommittente") Is DBNull.Value Then rowArchivio("GeneralitaCommittente") = Rec1("GeneralitaCommittente").ToString
                    If Not Rec1("COMMENTI") Is DBNull.Value Then rowArchivio("Note") = Rec1("COMMENTI").ToString
                Loop
                ' The reader is closed before its connection, because the reader needs the open
                ' connection while it is being consumed.
                Rec1.Close()
                Rec1.Dispose()
                Connessione.Close()
                Connessione.Dispose()
        End Select
    End Sub

    ''' <summary>
    ''' Converts the cached rows into DipendenteClass objects sorted by OrderBy. Only part of the
    ''' fields is copied. Address, phone, Mail, Foto, contract description, contract notes and Note
    ''' keep the defaults of DipendenteClass.
    ''' </summary>
    Public Function Load(Optional ByVal OrderBy As String = "") As List(Of DipendenteClass)
        'se la tabella è vuota ricarica i dati dalla tabella
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()
        'creazione della Lista
        Dim DipendentiList As New List(Of DipendenteClass)

        If dtArchivio.Rows.Count > 0 Then
            ' OrderBy is a DataTable sort expression, such as "Cognome, Nome". An empty value
            ' falls back to ascending Codice.
            If OrderBy.Length = 0 Then OrderBy = "Codice"
            ' An empty filter makes Select return every row, in the order of the sort expression.
            For Each Riga As DataRow In dtArchivio.Select(String.Empty, OrderBy)
                Dim DipendenteRecord As New DipendenteClass
                With Riga
                    ' Codice is cast with DirectCast, so each cached row must carry an integer
                    ' code. All other fields are guarded against DBNull.
                    DipendenteRecord.Codice = DirectCast(.Item("Codice"), Integer)
                    If Not .Item("Cognome") Is DBNull.Value Then DipendenteRecord.Cognome = .Item("Cognome").ToString
                    If Not .Item("Nome") Is DBNull.Value Then DipendenteRecord.Nome = .Item("Nome").ToString
                    If Not .Item("Squadra") Is DBNull.Value Then DipendenteRecord.Squadra = .Item("Squadra").ToString
                    If Not .Item("DataAssunzione") Is DBNull.Value Then DipendenteRecord.DataAssunzione = DirectCast(.Item("DataAssunzione"), Date)
                    If Not .Item("DataLicenziamento") Is DBNull.Value Then DipendenteRecord.DataLicenziamento = DirectCast(.Item("DataLicenziamento"), Date)
                    If Not .Item("DataNascita") Is DBNull.Value Then DipendenteRecord.DataNascita = DirectCast(.Item("DataNascita"), Date)
                    'CONTRATTO ASSUNZIONE
                    If Not .Item("TipoAssunzione") Is DBNull.Value Then DipendenteRecord.TipoAssunzione = DirectCast(.Item("TipoAssunzione"), Integer)
                    If Not .Item("Matricola") Is DBNull.Value Then DipendenteRecord.Matricola = .Item("Matricola").ToString
                    If Not .Item("Livello") Is DBNull.Value Then DipendenteRecord.Livello = .Item("Livello").ToString
                    'QUALIFICA
                    If Not .Item("Qualifica") Is DBNull.Value Then DipendenteRecord.Qualifica = .Item("Qualifica").ToString
                    'AUTORIZZAZIONE SUB APPALTO
                    If Not .Item("AutorizzazioneSubAppalto") Is DBNull.Value Then DipendenteRecord.AutorizzazioneSubAppalto = .Item("AutorizzazioneSubAppalto").ToString
                    'GENERALITA' DEL COMMITTENTE
                    If Not .Item("GeneralitaCommittente") Is DBNull.Value Then DipendenteRecord.GeneralitaCommittente = .Item("GeneralitaCommittente").ToString
                End With
                DipendentiList.Add(DipendenteRecord)
            Next
        End If
        ' With no cached rows, the result is an empty list, never Nothing.
        Load = DipendentiList
    End Function
    ''' <summary>
    ''' Returns the live DataRow from dtArchivio, not a copy. Edits to it change the cache directly
    ''' and are written by SaveTable. Returns Nothing when no row has that code.
    ''' </summary>
    Public Function GetDipendenteRow(CodiceDipendente As Integer) As DataRow
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()
        ' The filter is built from an integer, for example 12 becomes "Codice = 12". Only the
        ' first match is returned.
        For Each Riga As DataRow In dtArchivio.Select("Codice = " & CodiceDipendente.ToString)
            Return Riga
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Inserts or updates one employee through stored procedures when the connection type option is
    ''' 1. Any other value writes nothing and returns "OK". dtArchivio is left untouched in both
    ''' cases. The returned text is whatever SP_Execute reports.
    ''' </summary>
    Public Function SaveOne(Dipendente As DipendenteClass) As String
        Dim Res = "OK"
        Select Case Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneTipo
            Case ConnectionTypeClass.SqlServer
                Dim alParameters As New List(Of ParametroSql)
                Dim parameterSQL As ParametroSql

                Dim SQL As String = String.Empty
                Dim Connessione As New SqlConnection
                Try
                    Connessione.ConnectionString = Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneString
                    Connessione.Open()
                Catch Err As SqlException
                    Throw
                End Try
                'SCRITTURA SU ORGANISMI-------------------------------------------------
                If Dipendente.Codice = 0 Then
                    'controllo se esiste
                    SQL = "usp_aPersone_SelectByParameter"
                    ' When the code is 0, an existing person with the same surname and name is
                    ' looked up first. If one is found, its key is adopted, so the save becomes an
                    ' update instead of a second insert.
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@COGNOME"
                    parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Cognome)
                    alParameters.Add(parameterSQL)
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@NOME"
                    parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Nome)
                    alParameters.Add(parameterSQL)
                    Dim RecSQL As SqlDataReader = FunzioniDb.SP_RestituisciDataReader(Connessione, SQL, alParameters)
                    If RecSQL.Read Then
                        ' The found key is written back into the caller's object, so the caller
                        ' sees the database code after the call.
                        Dipendente.Codice = DirectCast(RecSQL("RKID"), Integer)
                    End If
                    RecSQL.Close()
                    RecSQL.Dispose()
                    RecSQL = Nothing
                    ' The lookup parameters are cleared so they are not sent again to the update
                    ' or insert procedure.
                    alParameters.Clear()
                End If
                ' Any positive code updates that record. A code still 0 (or negative) after the
                ' lookup goes to the insert branch.
                If Dipendente.Codice > 0 Then
                    SQL = "usp_aPersone_Update"
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@RKID"
                    ' The key and the current user's Sigla (for USER_MOD) are the update-only
                    ' parameters. They precede the common ones added below.
                    parameterSQL.Valore = Dipendente.Codice.ToString
                    alParameters.Add(parameterSQL)
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@USER_MOD"
                    parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(ConfigurazioniSoftware.CurrentUser.Sigla)
                    alParameters.Add(parameterSQL)
                Else
                    ' The insert first resolves the key of a master company record. It calls
                    ' usp_aCompagnie_SelectByCodice with the fixed values @Codice "SEDE" and
                    ' @TipoMaster "AS", then passes the result as @RKID_MASTER.
                    SQL = "usp_aPersone_Insert"
                    'CODICE-------------------------------------------------------
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@Codice"
                    parameterSQL.Valore = "SEDE"
                    alParameters.Add(parameterSQL)
                    'TIPOMASTER-------------------------------------------------------
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@TipoMaster"
                    parameterSQL.Valore = "AS"
                    alParameters.Add(parameterSQL)
                    Dim IdzMaster As Integer
                    ' Only the first row is read. Its RKID is cast with DirectCast, so the lookup
                    ' must return at least one row with an integer RKID.
                    Dim RecSQL As SqlDataReader = FunzioniDb.SP_RestituisciDataReader(Connessione, "usp_aCompagnie_SelectByCodice", alParameters)
                    RecSQL.Read()
                    IdzMaster = DirectCast(RecSQL("RKID"), Integer)
                    RecSQL.Close()
                    RecSQL.Dispose()
                    ' The company lookup parameters are removed before the insert parameters are
                    ' built. Otherwise @Codice and @TipoMaster would reach usp_aPersone_Insert.
                    alParameters.Clear()

                    ' These audit and role parameters are sent only on insert, with the fixed
                    ' values "S" and "0" shown below.
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@USER_INS"
                    parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(ConfigurazioniSoftware.CurrentUser.Sigla)
                    alParameters.Add(parameterSQL)
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@IdzUserRole"
                    parameterSQL.Valore = "S"
                    alParameters.Add(parameterSQL)
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@RKID_MASTER"
                    parameterSQL.Valore = IdzMaster.ToString
                    alParameters.Add(parameterSQL)
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@OPERATORE"
                    parameterSQL.Valore = "0"
                    alParameters.Add(parameterSQL)
                End If
                'DATI GENERALI-------------------------------------------------------
                parameterSQL = New ParametroSql
                ' From here on, the parameters are shared by update and insert. They are appended
                ' after the branch-specific ones in the same list.
                parameterSQL.Nome = "@COGNOME"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Cognome)
                alParameters.Add(parameterSQL)
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@NOME"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Nome)
                alParameters.Add(parameterSQL)
                parameterSQL = New ParametroSql
                ' @TIPO_MASTER is always "AS", the same value used for the company lookup on
                ' insert.
                parameterSQL.Nome = "@TIPO_MASTER"
                parameterSQL.Valore = "AS"
                alParameters.Add(parameterSQL)
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@CELLULARE"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Cellulare)
                alParameters.Add(parameterSQL)
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@EMAIL"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Email)
                alParameters.Add(parameterSQL)
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@COMMENTI"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Note)
                alParameters.Add(parameterSQL)
                'INDIRIZZO RESIDENZA
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@Indirizzo"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Indirizzo)
                alParameters.Add(parameterSQL)

                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@Cap"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Cap)
                alParameters.Add(parameterSQL)

                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@Citta"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Citta)
                alParameters.Add(parameterSQL)

                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@Provincia"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Provincia)
                alParameters.Add(parameterSQL)

                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@Telefono"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Telefono)
                alParameters.Add(parameterSQL)
                'ANAGRAFICO-------------------------------------------------------
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@DataNascita"
                ' Dates go through Converti_to_SQL_SP, while text fields go through
                ' Stringa_to_SQL. Each formatter prepares its own type of value for the procedure.
                parameterSQL.Valore = FunzioniDate.Converti_to_SQL_SP(Dipendente.DataNascita)
                alParameters.Add(parameterSQL)
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@DataAssunzione"
                parameterSQL.Valore = FunzioniDate.Converti_to_SQL_SP(Dipendente.DataAssunzione)
                alParameters.Add(parameterSQL)
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@DataLicenziamento"
                parameterSQL.Valore = FunzioniDate.Converti_to_SQL_SP(Dipendente.DataLicenziamento)
                alParameters.Add(parameterSQL)


                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@TipoAssunzione"
                ' The hiring type travels as the text form of its integer value.
                parameterSQL.Valore = Dipendente.TipoAssunzione.ToString
                alParameters.Add(parameterSQL)

                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@Matricola"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Matricola)
                alParameters.Add(parameterSQL)

                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@Livello"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.Livello)
                alParameters.Add(parameterSQL)

                'contratto assunzione
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@ContrattoDescrizione"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.ContrattoDescrizione)
                alParameters.Add(parameterSQL)

                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@ContrattoNote"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.ContrattoNote)
                alParameters.Add(parameterSQL)
                '--------------------------------------------------------------------
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@AutorizzazioneSubAppalto"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.AutorizzazioneSubAppalto)
                alParameters.Add(parameterSQL)
                '--------------------------------------------------------------------
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@GeneralitaCommittente"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Dipendente.GeneralitaCommittente)
                alParameters.Add(parameterSQL)

                'qualifica
                If Dipendente.Qualifica.Trim.Length > 0 Then
                    ' Qualifica must not be Nothing, because Trim is called on it above. An empty
                    ' or blank qualification sends no @IdQualifica at all. Otherwise the code of
                    ' the existing description is used, or the next free code when the description
                    ' is new.
                    Dim IdQualifica = Me.QualificaGetCodice(Dipendente.Qualifica)
                    If IdQualifica = String.Empty Then
                        IdQualifica = Me.QualificaGetCodiceLibero
                    End If
                    ' QualificaSave inserts only when the description is still missing. It
                    ' computes its own free code, so the two codes agree only when no other
                    ' qualification is inserted between the two reads.
                    Me.QualificaSave(IdQualifica, Dipendente.Qualifica)

                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@IdQualifica"
                    parameterSQL.Valore = IdQualifica
                    alParameters.Add(parameterSQL)
                End If


                'contiene tutte le chiamate alla store procedure per l'inserimento dati
                Res = FunzioniDb.SP_Execute(Connessione, SQL, alParameters)


                ' Each call opens and closes its own connection. QualificaGetCodice,
                ' QualificaGetCodiceLibero and QualificaSave each open a separate one as well.
                Connessione.Close()
                Connessione.Dispose()
        End Select
        ' Stays "OK" when the connection type option is not 1.
        Return Res
    End Function


    ''' <summary>
    ''' Writes the whole dtArchivio, with its schema, to the employees XML file, whatever the
    ''' connection type. Tables.Clear detaches the table from the temporary DataSet. A DataTable can
    ''' belong to only one DataSet, so without it the next save would fail when the table is added
    ''' again.
    ''' </summary>
    Public Sub SaveTable()
        Dim DS As New DataSet
        DS.Tables.Add(dtArchivio)
        Try
            DS.WriteXml(FileArchivio, System.Data.XmlWriteMode.WriteSchema)
        Finally
            DS.Tables.Clear()
            DS.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one employee from the cache. When no row matches, it returns a fresh DipendenteClass
    ''' with default values, never Nothing. Unlike Load, it copies Foto and skips Squadra.
    ''' </summary>
    Public Function GetDipendente_ByID(ByVal ID As Integer) As DipendenteClass
        'se la tabella è vuota ricarica i dati dalla tabella
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()
        Dim DipendenteRecord As New DipendenteClass
        ' The filter is a DataView row filter such as "Codice = 5". Only the first matching row is
        ' read.
        Dim Vista As DataView = New DataView(dtArchivio, "Codice = " & ID, String.Empty, DataViewRowState.CurrentRows)
        'valorizzazione dei campi
        If Vista.Count > 0 Then
            DipendenteRecord.Codice = DirectCast(Vista(0).Item("Codice"), Integer)
            If Not Vista(0).Item("Cognome") Is DBNull.Value Then DipendenteRecord.Cognome = Vista(0).Item("Cognome").ToString
            If Not Vista(0).Item("Nome") Is DBNull.Value Then DipendenteRecord.Nome = Vista(0).Item("Nome").ToString
            If Not Vista(0).Item("Foto") Is DBNull.Value Then DipendenteRecord.Foto = Vista(0).Item("Foto").ToString

            If Not Vista(0).Item("DataAssunzione") Is DBNull.Value Then DipendenteRecord.DataAssunzione = DirectCast(Vista(0).Item("DataAssunzione"), Date)
            If Not Vista(0).Item("DataLicenziamento") Is DBNull.Value Then DipendenteRecord.DataLicenziamento = DirectCast(Vista(0).Item("DataLicenziamento"), Date)
            If Not Vista(0).Item("DataNascita") Is DBNull.Value Then DipendenteRecord.DataNascita = DirectCast(Vista(0).Item("DataNascita"), Date)
            'CONTRATTO ASSUNZIONE
            If Not Vista(0).Item("TipoAssunzione") Is DBNull.Value Then DipendenteRecord.TipoAssunzione = DirectCast(Vista(0).Item("TipoAssunzione"), Integer)
            If Not Vista(0).Item("Matricola") Is DBNull.Value Then DipendenteRecord.Matricola = Vista(0).Item("Matricola").ToString
            If Not Vista(0).Item("Livello") Is DBNull.Value Then DipendenteRecord.Livello = Vista(0).Item("Livello").ToString
            'QUALIFICA
            If Not Vista(0).Item("Qualifica") Is DBNull.Value Then DipendenteRecord.Qualifica = Vista(0).Item("Qualifica").ToString
            'AUTORIZZAZIONE SUB APPALTO
            If Not Vista(0).Item("AutorizzazioneSubAppalto") Is DBNull.Value Then DipendenteRecord.AutorizzazioneSubAppalto = Vista(0).Item("AutorizzazioneSubAppalto").ToString
            'GENERALITA' DEL COMMITTENTE
            If Not Vista(0).Item("GeneralitaCommittente") Is DBNull.Value Then DipendenteRecord.GeneralitaCommittente = Vista(0).Item("GeneralitaCommittente").ToString
        End If
        Vista.Dispose()
        Return DipendenteRecord
    End Function
    ''' <summary>
    ''' Returns only the code, surname and name of the first cached row whose surname and name both
    ''' match. With no match, it returns a default DipendenteClass, whose Codice keeps its default
    ''' value.
    ''' </summary>
    Public Function GetDipendente_ByCognomeNome(ByVal Cognome As String, ByVal Nome As String) As DipendenteClass
        'se la tabella è vuota ricarica i dati dalla tabella
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()
        Dim DipendenteRecord As New DipendenteClass
        ' Apostrophes are doubled so they stay inside the quoted filter literal, for example ab'c
        ' becomes ab''c. DataTable comparisons are case-insensitive unless CaseSensitive is set.
        Dim Vista As DataView = New DataView(dtArchivio, "Cognome = '" & Cognome.Replace("'", "''") & "' AND Nome = '" & Nome.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
        'valorizzazione dei campi
        If Vista.Count > 0 Then
            With DipendenteRecord
                .Codice = DirectCast(Vista(0).Item("Codice"), Integer)
                If Not Vista(0).Item("Cognome") Is DBNull.Value Then .Cognome = Vista(0).Item("Cognome").ToString
                If Not Vista(0).Item("Nome") Is DBNull.Value Then .Nome = Vista(0).Item("Nome").ToString
            End With
        End If
        Vista.Dispose()
        Return DipendenteRecord
    End Function
    ''' <summary>
    ''' Returns the highest cached Codice plus one. For example, codes 3, 7 and 5 give 8. Gaps are
    ''' never reused, and an empty cache gives 1. The table is not loaded here, so the result
    ''' reflects only rows already in memory.
    ''' </summary>
    Public Function GetFreeNumber() As Integer
        If dtArchivio.Rows.Count > 0 Then
            ' The descending sort puts the largest code in position 0.
            Dim Vista As DataView = New DataView(dtArchivio, String.Empty, "Codice DESC", DataViewRowState.CurrentRows)
            GetFreeNumber = DirectCast(Vista(0).Row("Codice"), Integer) + 1
        Else
            GetFreeNumber = 1
        End If
    End Function

    'ORE STANDARD 
    Private Sub LoadOreStandardTable()
        ' Standard hours are always read from their own XML file, whatever the connection type. A
        ' row represents time for one employee, job, time code and day.
        With dtOreStandard.Columns
            If .Count = 0 Then
                .Add("DipendenteCodice", System.Type.GetType("System.Int32"))
                .Add("CommessaCodice", System.Type.GetType("System.Int32"))
                .Add("OrarioCodice", System.Type.GetType("System.Int32"))
                .Add("Giorno", System.Type.GetType("System.Int32"))
                .Add("Ore", System.Type.GetType("System.Int32"))
                .Add("Minuti", System.Type.GetType("System.Int32"))
            End If
        End With

        If FunzioniFiles.File.TestaEsistenza(NomeFileOreStandard) Then
            Dim Arr As New List(Of DataTable)
            Arr.Add(dtOreStandard)
            ConfigurazioniSoftware.FastOpenXml(Arr, NomeFileOreStandard)


            For Each RowOre As DataRow In dtOreStandard.Rows
                ' Rows saved without a job code get 0. This lets LoadOreStandard cast
                ' CommessaCodice with DirectCast, and lets the job filter compare against a
                ' number.
                If RowOre("CommessaCodice") Is DBNull.Value Then RowOre("CommessaCodice") = 0
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the standard hours of one employee, sorted by day and then time code. A job code of
    ''' 0 or less returns every job. For example, (5, 3) filters on "DipendenteCodice = 5 AND
    ''' CommessaCodice = 3". DipendenteCodice is not copied into the returned records.
    ''' </summary>
    Public Function LoadOreStandard(DipendenteCodice As Integer, Optional CommessaCodice As Integer = 0) As List(Of OrarioStandardClass)
        Dim OreStandardListRecord As New List(Of OrarioStandardClass)
        If dtOreStandard Is Nothing OrElse dtOreStandard.Rows.Count = 0 Then LoadOreStandardTable()
        Dim filtro As String = "DipendenteCodice = " & DipendenteCodice.ToString
        If CommessaCodice > 0 Then
            filtro = filtro & " AND CommessaCodice = " & CommessaCodice.ToString
        End If
        For Each Riga As DataRow In dtOreStandard.Select(filtro, "Giorno, OrarioCodice")
            Dim OreRecord As New OrarioStandardClass
            With Riga
                ' OrarioCodice, Giorno, Ore and Minuti are cast with DirectCast, so stored rows
                ' must have non-null integers in those columns.
                OreRecord.CodiceOrario = DirectCast(.Item("OrarioCodice"), Integer)
                OreRecord.CommessaCodice = DirectCast(.Item("CommessaCodice"), Integer)
                OreRecord.Giorno = DirectCast(.Item("Giorno"), Integer)
                OreRecord.Ore = DirectCast(.Item("Ore"), Integer)
                OreRecord.Minuti = DirectCast(.Item("Minuti"), Integer)
                OreStandardListRecord.Add(OreRecord)
            End With
        Next
        Return OreStandardListRecord
    End Function
    ''' <summary>
    ''' Appends every record as a new row, then rewrites the whole file. Existing rows are not
    ''' replaced. To replace an employee's hours, callers first remove them with
    ''' OreStandard_DeleteByParameter. The schema must already exist, because the columns are
    ''' assigned by name.
    ''' </summary>
    Public Function SaveOreStandard(OreStandard As List(Of OrarioStandardClass)) As Boolean
        For Each OrarioRecord In OreStandard
            Dim Riga As DataRow = dtOreStandard.Rows.Add()
            Riga("DipendenteCodice") = OrarioRecord.DipendenteCodice
            Riga("CommessaCodice") = OrarioRecord.CommessaCodice
            Riga("OrarioCodice") = OrarioRecord.CodiceOrario
            Riga("Giorno") = OrarioRecord.Giorno
            Riga("Ore") = OrarioRecord.Ore
            Riga("Minuti") = OrarioRecord.Minuti
        Next
        OreStandard_SaveTable()
        Return True
    End Function
    ''' <summary>
    ''' Removes an employee's standard hours and rewrites the file. The default of -1 removes every
    ''' job. Passing 0 removes only rows whose job code is 0, and a positive value removes only that
    ''' job.
    ''' </summary>
    Public Function OreStandard_DeleteByParameter(DipendenteCodice As Integer, Optional CommessaCodice As Integer = -1) As Boolean
        If dtOreStandard.Columns.Count = 0 Then LoadOreStandardTable()
        Dim filtro As String = "DipendenteCodice = " & DipendenteCodice.ToString
        If CommessaCodice > -1 Then filtro = filtro & " AND CommessaCodice = " & CommessaCodice.ToString
        ' Only current rows that match the filter are selected; rows already deleted or detached
        ' are excluded.
        Dim Vista As New DataView(dtOreStandard, filtro, String.Empty, DataViewRowState.CurrentRows)
        For Each Riga As DataRowView In Vista
            dtOreStandard.Rows.Remove(Riga.Row)
        Next
        Vista.Dispose()
        OreStandard_SaveTable()
        Return True
    End Function

    ''' <summary>
    ''' Rewrites the whole standard-hours table, with its schema. The table is then detached from
    ''' the temporary DataSet so later saves can add it again.
    ''' </summary>
    Private Sub OreStandard_SaveTable()
        Dim DS As New DataSet
        DS.Tables.Add(dtOreStandard)
        Try
            DS.WriteXml(NomeFileOreStandard, System.Data.XmlWriteMode.WriteSchema)
        Finally
            DS.Tables.Clear()
            DS.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Lists each contract description once, trimmed, in sort order. Duplicates are skipped by
    ''' comparing each value in upper case with the previous one, which works because sorting makes
    ''' them adjacent. For example, A, a, B gives A and B. Null or blank values sort first and equal
    ''' the initial empty Cont, so they are never added.
    ''' </summary>
    Public Function GetContrattiDescrizioni(Optional ByVal ShowAll As Boolean = False) As System.Collections.Specialized.StringCollection
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()
        Dim CollContratti As New System.Collections.Specialized.StringCollection
        Dim Vista As New DataView(dtArchivio, String.Empty, "ContrattoDescrizione", DataViewRowState.CurrentRows)
        Dim Cont As String = String.Empty
        For Each Riga As DataRowView In Vista
            If Not Riga("ContrattoDescrizione").ToString.Trim.ToUpper = Cont Then
                CollContratti.Add(Riga("ContrattoDescrizione").ToString.Trim)
            End If
            Cont = Riga("ContrattoDescrizione").ToString.Trim.ToUpper
        Next
        Return CollContratti
    End Function

    ''' <summary>
    ''' Same distinct-by-previous technique as GetContrattiDescrizioni, applied to teams. When
    ''' ShowAll is set, the localized text DescrizioniInLingua(901) goes first in the list.
    ''' </summary>
    Public Function GetSquadre(Optional ByVal ShowAll As Boolean = False) As System.Collections.Specialized.StringCollection
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()
        Dim CollSquadre As New System.Collections.Specialized.StringCollection
        Dim Vista As New DataView(dtArchivio, String.Empty, "Squadra", DataViewRowState.CurrentRows)
        Dim Sq As String = String.Empty
        If ShowAll Then
            CollSquadre.Add(ConfigurazioniSoftware.DescrizioniInLingua(901))
        End If
        For Each Riga As DataRowView In Vista
            If Not Riga("Squadra").ToString.Trim.ToUpper = Sq Then
                CollSquadre.Add(Riga("Squadra").ToString.Trim)
            End If
            Sq = Riga("Squadra").ToString.Trim.ToUpper
        Next
        Return CollSquadre
    End Function
    'QUALIFICA
    Public Function GetQualifiche(Optional ByVal ConnessioneTipo As ConnectionTypeClass = ConnectionTypeClass.UNDEFINED) As System.Collections.Specialized.StringCollection
        ' Locally, qualifications are the distinct values found in the cached employees. On SQL
        ' Server, they are every description in the qualifications table, in the order returned,
        ' with no de-duplication.
        Dim CollQualifiche As New System.Collections.Specialized.StringCollection
        If ConnessioneTipo = ConnectionTypeClass.UNDEFINED Then ConnessioneTipo = CType(ConfigurazioniSoftware.CurrentOptions.ConnessioneTipo, ConnectionTypeClass)
        Select Case ConnessioneTipo
            Case ConnectionTypeClass.LocalXml
                ' The resolved type is passed on, so the cache is filled from XML even when the
                ' configured type differs.
                If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable(ConnessioneTipo)
                Dim Vista As New DataView(dtArchivio, String.Empty, "Qualifica", DataViewRowState.CurrentRows)
                Dim Sq As String = String.Empty
                For Each Riga As DataRowView In Vista
                    If Not Riga("Qualifica").ToString.Trim.ToUpper = Sq Then
                        CollQualifiche.Add(Riga("Qualifica").ToString.Trim)
                    End If
                    Sq = Riga("Qualifica").ToString.Trim.ToUpper
                Next

            Case ConnectionTypeClass.SqlServer
                Dim Connessione As New SqlConnection
                Try
                    Connessione.ConnectionString = Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneString
                    Connessione.Open()
                Catch Err As SqlException
                    Throw
                End Try

                ' The column is read with ToString, so a null description is added as an empty
                ' string.
                Dim RecSql1 As SqlDataReader = FunzioniDb.SP_RestituisciDataReader(Connessione, "usp_tQualifiche_SelectAll", New List(Of ParametroSql))
                Do While RecSql1.Read
                    CollQualifiche.Add(RecSql1("Descrizione").ToString)
                Loop
                RecSql1.Close()
                RecSql1.Dispose()
                Connessione.Close()
                Connessione.Dispose()
        End Select

        Return CollQualifiche
    End Function
    ''' <summary>
    ''' Adds a qualification description when the connection type option is 1 and the description is
    ''' not yet in the table. The inserted code always comes from QualificaGetCodiceLibero. Returns
    ''' "OK" when nothing is written.
    ''' </summary>
    Public Function QualificaSave(ByVal Codice As String, Descrizione As String) As String
        Dim Res = "OK"
        Select Case Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneTipo
            Case ConnectionTypeClass.SqlServer
                ' A non-empty code means the description already exists, so nothing is inserted.
                If Me.QualificaGetCodice(Descrizione).Length = 0 Then
                    'SCRITTURA SQL----------------------------------------------------------
                    Dim ConnessioneSql As New SqlConnection
                    Try
                        ConnessioneSql.ConnectionString = Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneString
                        ConnessioneSql.Open()
                    Catch Err As SqlException
                        Throw
                    End Try
                    'Scrittura tabella SQL
                    Dim alParameters As New List(Of ParametroSql)
                    Dim parameterSQL As ParametroSql
                    Dim nomeSP As String

                    nomeSP = "usp_tQualifiche_Insert"
                    'codice
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@CODICE"
                    ' The free code is taken just before the insert, as the current highest
                    ' numeric code plus one.
                    parameterSQL.Valore = Me.QualificaGetCodiceLibero
                    alParameters.Add(parameterSQL)
                    'descrizione
                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@DESCRIZIONE"
                    parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Descrizione)
                    alParameters.Add(parameterSQL)

                    parameterSQL = New ParametroSql
                    parameterSQL.Nome = "@USER_INS"
                    parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(ConfigurazioniSoftware.CurrentUser.Sigla)
                    alParameters.Add(parameterSQL)

                    Res = FunzioniDb.SP_Execute(ConnessioneSql, nomeSP, alParameters)
                    ConnessioneSql.Close()
                    ConnessioneSql.Dispose()
                End If
        End Select
        Return Res
    End Function
    ''' <summary>
    ''' Returns the code of the first qualification whose description matches. It returns an empty
    ''' string when there is no match or when the connection type option is not 1; SaveOne treats
    ''' that as "not present".
    ''' </summary>
    Public Function QualificaGetCodice(Descrizione As String) As String
        Dim Qualifica As String = String.Empty
        Select Case Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneTipo
            Case ConnectionTypeClass.SqlServer
                'LETTURA DA SQL---------------------------------------------------------------------------
                Dim Connessione As New SqlConnection
                Try
                    Connessione.ConnectionString = Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneString
                    Connessione.Open()
                Catch Err As SqlException
                    Throw
                End Try
                Dim alParameters As New List(Of ParametroSql)
                Dim parameterSQL As ParametroSql
                parameterSQL = New ParametroSql
                parameterSQL.Nome = "@Descrizione"
                parameterSQL.Valore = FunzioniStringhe.Stringa_to_SQL(Descrizione)
                alParameters.Add(parameterSQL)

                Dim Rec As SqlDataReader = FunzioniDb.SP_RestituisciDataReader(Connessione, "usp_tQualifiche_SelectByParameter", alParameters)
                If Rec.Read Then
                    ' The code is returned as text, exactly as stored. This keeps leading zeros
                    ' such as those produced by QualificaGetCodiceLibero.
                    Qualifica = Rec("Codice").ToString
                End If
                Rec.Close()
                Rec.Dispose()
                Connessione.Close()
                Connessione.Dispose()
                alParameters.Clear()
        End Select
        Return Qualifica
    End Function
    ''' <summary>
    ''' Scans every qualification code, keeps the largest positive numeric one, and returns it plus
    ''' one, left-padded with zeros to four characters. For example, codes 0003, 0012 and X1 give
    ''' 12, so the result is 0013. No numeric codes, or a connection type other than 1, give 0001.
    ''' Above 9999, the result simply has more digits.
    ''' </summary>
    Public Function QualificaGetCodiceLibero() As String
        Dim Ris As Integer = 0
        Select Case Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneTipo
            Case ConnectionTypeClass.SqlServer
                'LETTURA DA SQL---------------------------------------------------------------------------
                Dim Connessione As New SqlConnection
                Try
                    Connessione.ConnectionString = Me.ConfigurazioniSoftware.CurrentOptions.ConnessioneString
                    Connessione.Open()
                Catch Err As SqlException
                    Throw
                End Try
                Dim Rec As SqlDataReader = FunzioniDb.SP_RestituisciDataReader(Connessione, "usp_tQualifiche_SelectAll", New List(Of ParametroSql))
                Do While Rec.Read
                    ' Non-numeric, zero and negative codes are ignored, so they never affect the
                    ' next number.
                    If IsNumeric(Rec("Codice").ToString) AndAlso Integer.Parse(Rec("Codice").ToString) > 0 Then
                        Ris = Math.Max(Ris, Integer.Parse(Rec("Codice").ToString))
                    End If
                Loop
                Rec.Close()
                Rec.Dispose()
                Connessione.Close()
                Connessione.Dispose()
        End Select
        Return (Ris + 1).ToString.Trim.PadLeft(4, "0"c)
    End Function

    'ORARI RESIDUI
    Private Sub LoadOrariResiduiTable()
        ' Residual hours are always kept in their own XML file. Each row holds a date range and
        ' the days, hours and minutes left for one employee and time code.
        With Me.dtOrariResidui.Columns
            If .Count = 0 Then
                .Add("DipendenteCodice", System.Type.GetType("System.Int32"))
                .Add("OrarioCodice", System.Type.GetType("System.Int32"))
                .Add("DataDa", System.Type.GetType("System.DateTime"))
                .Add("DataA", System.Type.GetType("System.DateTime"))
                .Add("Giorni", System.Type.GetType("System.Double"))
                .Add("Ore", System.Type.GetType("System.Int32"))
                .Add("Minuti", System.Type.GetType("System.Int32"))
            End If
        End With

        If FunzioniFiles.File.TestaEsistenza(NomeFileDipendentiOrariResidui) Then
            Dim arr As New List(Of DataTable)
            arr.Add(dtOrariResidui)
            ConfigurazioniSoftware.FastOpenXml(arr, NomeFileDipendentiOrariResidui)
        End If
    End Sub
    Public Function LoadOrariResidui(DipendenteCodice As Integer) As List(Of OrarioResiduoClass)
        Dim OrariResidui As New List(Of OrarioResiduoClass)

        ' The file is read only while the table has no rows, so later calls work on the in-memory
        ' copy.
        If dtOrariResidui Is Nothing OrElse dtOrariResidui.Rows.Count = 0 Then LoadOrariResiduiTable()
        ' The integer code is converted to text by the concatenation, for example
        ' "DipendenteCodice = 8". The sort puts earlier ranges first.
        Dim Vista As New DataView(dtOrariResidui, "DipendenteCodice = " & DipendenteCodice, "DataDa, DataA", DataViewRowState.CurrentRows)
        For Each Riga As DataRowView In Vista
            Dim OrarioRecord As New OrarioResiduoClass
            With OrarioRecord
                If Not Riga("DataDa") Is DBNull.Value Then .DataDa = DirectCast(Riga("DataDa"), Date)
                If Not Riga("DataA") Is DBNull.Value Then .DataA = DirectCast(Riga("DataA"), Date)
                If Not Riga("OrarioCodice") Is DBNull.Value Then .OrarioCodice = DirectCast(Riga("OrarioCodice"), Integer)
                If Not Riga("Giorni") Is DBNull.Value Then .Giorni = CDbl(Riga("Giorni"))
                If Not Riga("Ore") Is DBNull.Value Then .Ore = DirectCast(Riga("Ore"), Integer)
                If Not Riga("Minuti") Is DBNull.Value Then .Minuti = DirectCast(Riga("Minuti"), Integer)
            End With
            OrariResidui.Add(OrarioRecord)
        Next
        If Vista IsNot Nothing Then Vista.Dispose()
        Return OrariResidui
    End Function
    ''' <summary>
    ''' Replaces all residual hours of one employee. The table is loaded first because
    ''' DeleteOrariResidui and the write below rewrite the whole file from memory. Without that
    ''' load, the rows of other employees that exist only on disk would be lost.
    ''' </summary>
    Public Function SaveOrariResidui(DipendenteCodice As Integer, OrariResidui As List(Of OrarioResiduoClass)) As Boolean
        LoadOrariResidui(DipendenteCodice)
        DeleteOrariResidui(DipendenteCodice)
        For Each OrarioRecord In OrariResidui
            ' DataDa and DataA are copied as Date values, so every saved row has both dates even
            ' when the records left them at their defaults.
            Dim Riga As DataRow = dtOrariResidui.Rows.Add()
            Riga("DipendenteCodice") = DipendenteCodice
            Riga("DataDa") = OrarioRecord.DataDa
            Riga("DataA") = OrarioRecord.DataA
            Riga("OrarioCodice") = OrarioRecord.OrarioCodice
            Riga("Giorni") = OrarioRecord.Giorni
            Riga("Ore") = OrarioRecord.Ore
            Riga("Minuti") = OrarioRecord.Minuti
        Next
        Dim DS As New DataSet
        DS.Tables.Add(dtOrariResidui)
        Try
            DS.WriteXml(NomeFileDipendentiOrariResidui, System.Data.XmlWriteMode.WriteSchema)
        Finally
            DS.Tables.Clear()
            DS.Dispose()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Removes one employee's rows and rewrites the file. It works on whatever is in memory, so the
    ''' table must be loaded beforehand, as SaveOrariResidui does.
    ''' </summary>
    Public Function DeleteOrariResidui(DipendenteCodice As Integer) As Boolean
        With dtOrariResidui
            ' Iterating from the last index down means each removal does not shift the rows still
            ' to be checked.
            For i = .Rows.Count - 1 To 0 Step -1
                Dim row As DataRow = .Rows(i)
                ' DipendenteCodice is cast with DirectCast, so every row must have a non-null
                ' integer code.
                If DirectCast(row("DipendenteCodice"), Integer) = DipendenteCodice Then
                    .Rows.Remove(row)
                End If
            Next
        End With
        Dim DS As New DataSet
        DS.Tables.Add(dtOrariResidui)
        Try
            DS.WriteXml(NomeFileDipendentiOrariResidui, System.Data.XmlWriteMode.WriteSchema)
        Finally
            DS.Tables.Clear()
            DS.Dispose()
        End Try
        Return True
    End Function

    'ALLEGATI
    Private Sub LoadAllegatiTable()
        ' Each attachment row pairs an employee code with a description and a file name. The file
        ' itself is not read or copied here.
        With Me.dtAllegati.Columns
            If .Count = 0 Then
                .Add("DipendenteCodice", System.Type.GetType("System.Int32"))
                .Add("Descrizione", System.Type.GetType("System.String"))
                .Add("FileName", System.Type.GetType("System.String"))

            End If
        End With

        If FunzioniFiles.File.TestaEsistenza(NomeFileDipendentiAllegati) Then
            Dim arr As New List(Of DataTable)
            arr.Add(dtAllegati)
            ConfigurazioniSoftware.FastOpenXml(arr, NomeFileDipendentiAllegati)
        End If
    End Sub
    ''' <summary>
    ''' The code arrives as a Double and is turned into filter text by concatenation. Whole numbers
    ''' such as 12 give "DipendenteCodice = 12". The file is read only while the cache has no rows.
    ''' </summary>
    Public Function LoadAllegati(ByVal DipendenteCodice As Double) As List(Of AllegatoDipendenteClass)
        If dtAllegati Is Nothing OrElse dtAllegati.Rows.Count = 0 Then LoadAllegatiTable()
        Dim Dipendenti As New List(Of AllegatoDipendenteClass)
        Dim Vista As New DataView(dtAllegati, "DipendenteCodice = " & DipendenteCodice, String.Empty, DataViewRowState.CurrentRows)
        For Each Riga As DataRowView In Vista
            Dim DipendenteRecord As New AllegatoDipendenteClass
            With DipendenteRecord
                If Not Riga("Descrizione") Is DBNull.Value Then .Descrizione = Riga("Descrizione").ToString
                If Not Riga("FileName") Is DBNull.Value Then .FileName = Riga("FileName").ToString
            End With
            Dipendenti.Add(DipendenteRecord)
        Next
        If Vista IsNot Nothing Then Vista.Dispose()
        Return Dipendenti
    End Function
    ''' <summary>
    ''' Replaces one employee's attachment list. The load call makes sure rows of other employees
    ''' are in memory before the whole file is rewritten.
    ''' </summary>
    Public Function SaveAllegati(ByVal DipendenteCodice As Double, Allegati As List(Of AllegatoDipendenteClass)) As Boolean
        LoadAllegati(DipendenteCodice)
        DeleteAllegati(DipendenteCodice)
        For Each Alleg In Allegati
            Dim Riga As DataRow = dtAllegati.Rows.Add()
            ' The Double code is stored in an Int32 column, so DataRow converts it on assignment.
            Riga("DipendenteCodice") = DipendenteCodice
            Riga("Descrizione") = Alleg.Descrizione
            Riga("FileName") = Alleg.FileName
        Next
        Dim DS As New DataSet
        DS.Tables.Add(dtAllegati)
        Try
            DS.WriteXml(NomeFileDipendentiAllegati, System.Data.XmlWriteMode.WriteSchema)
        Finally
            DS.Tables.Clear()
            DS.Dispose()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Loads the cache first, then removes every attachment row for the employee, walking backwards
    ''' so removals do not skip rows. The integer read from each row is widened to Double for the
    ''' comparison.
    ''' </summary>
    Public Function DeleteAllegati(ByVal DipendenteCodice As Double) As Boolean
        LoadAllegati(DipendenteCodice)
        With dtAllegati
            For i = .Rows.Count - 1 To 0 Step -1
                Dim row As DataRow = .Rows(i)
                If DirectCast(row("DipendenteCodice"), Integer) = DipendenteCodice Then
                    .Rows.Remove(row)
                End If
            Next
        End With
        Dim DS As New DataSet
        DS.Tables.Add(dtAllegati)
        ' The whole attachments table is rewritten, so other employees' rows survive only because
        ' they were loaded above.
        Try
            DS.WriteXml(NomeFileDipendentiAllegati, System.Data.XmlWriteMode.WriteSchema)
        Finally
            DS.Tables.Clear()
            DS.Dispose()
        End Try
        Return True
    End Function


End Class
