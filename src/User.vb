Imports FunzioniComuni
Imports System.Data.SqlClient

Public Class User
  Private _ConfigurazioniSoftware As ConfigurazioniSoftware

  Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
  Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
  Private ReadOnly FunzioniDb As New FunzioniComuni.GestioneDB.GestioneDati

  Private _HasData As Boolean

  Private _License As New LicenseClass
  Private _Trial As New TrialClass

  Private _Mail As String = String.Empty
  Private _Cognome As String = String.Empty
  Private _Nome As String = String.Empty
  Private _CodiceFiscale As String = String.Empty
  Private _RagioneSociale As String = String.Empty
  Private _PartitaIva As String = String.Empty
  Private _CodiceFiscaleAzienda As String = String.Empty
  Private _CodiceDestinatario As String = String.Empty
  Private _Telefono As String = String.Empty
  Private _Fax As String = String.Empty
  Private _Indirizzo As String = String.Empty
  Private _CAP As String = String.Empty
  Private _Citta As String = String.Empty
  Private _Provincia As String = String.Empty
  Private _Nazione As String = String.Empty
  Private _Richieste As String = String.Empty

  Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
    Get
      Return _ConfigurazioniSoftware
    End Get
    Set(ByVal value As ConfigurazioniSoftware)
      _ConfigurazioniSoftware = value
    End Set
  End Property

  ''' <summary>
  ''' Read first points the Trial and License objects at their files, then, if the user file
  ''' exists, loads it into a sixteen-column string table and copies the first row into the
  ''' properties. It does not read the licence or trial files itself; callers invoke License.Read
  ''' and Trial.Read separately, after this method has set their paths.
  ''' </summary>
  Public Sub Read()
    ' The two file names are assigned before the existence test, so License and Trial get their
    ' paths even when the user file is missing and HasData ends up False.
    Trial.FileName = ConfigurazioniSoftware.FileTrial
    License.FileName = ConfigurazioniSoftware.FileLicenza

    If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.FileUtente) Then
      'User
      Dim userDt As New DataTable

      ' The schema is built before loading so every column exists and is typed as String; a
      ' field absent from the file stays DBNull and becomes an empty string below. Column names
      ' must match the ones Write uses, or values written by Write will not be found here.
      With userDt.Columns
        'Dati anagrafici
        .Add("Mail", GetType(String))
        .Add("Cognome", GetType(String))
        .Add("Nome", GetType(String))
        .Add("CodiceFiscale", GetType(String))
        'Azienda
        .Add("RagioneSociale", GetType(String))
        .Add("PartitaIva", GetType(String))
        .Add("CodiceFiscaleAzienda", GetType(String))
        .Add("CodiceDestinatario", GetType(String))
        .Add("Telefono", GetType(String))
        .Add("Fax", GetType(String))
        .Add("Indirizzo", GetType(String))
        .Add("CAP", GetType(String))
        .Add("Citta", GetType(String))
        .Add("Provincia", GetType(String))
        .Add("Nazione", GetType(String))
        .Add("Richieste", GetType(String))
      End With

      ' FastOpenXml takes a list of tables, so the single table is wrapped in a one-element
      ' list.
      Dim usertb As New List(Of DataTable)
      usertb.Add(userDt)
      ConfigurazioniSoftware.FastOpenXml(usertb, ConfigurazioniSoftware.FileUtente)

      Dim userRow As DataRow

      ' Only the first row is used; if the load leaves the table empty, Rows(0) throws
      ' IndexOutOfRangeException, so the file is expected to hold at least one row, as Write
      ' always produces.
      userRow = userDt.Rows(0)

      ' Each field follows the same rule: DBNull gives an empty string, anything else is taken
      ' through ToString. For example, a file with no Fax element leaves DBNull in that cell, so
      ' Fax becomes an empty string, never Nothing.
      If userRow("Mail") IsNot DBNull.Value Then Mail = userRow("Mail").ToString Else Mail = String.Empty

      If userRow("Cognome") IsNot DBNull.Value Then Cognome = userRow("Cognome").ToString Else Cognome = String.Empty
      If userRow("Nome") IsNot DBNull.Value Then Nome = userRow("Nome").ToString Else Nome = String.Empty

      If userRow("CodiceFiscale") IsNot DBNull.Value Then CodiceFiscale = userRow("CodiceFiscale").ToString Else CodiceFiscale = String.Empty

      If userRow("RagioneSociale") IsNot DBNull.Value Then RagioneSociale = userRow("RagioneSociale").ToString Else RagioneSociale = String.Empty
      If userRow("PartitaIva") IsNot DBNull.Value Then PartitaIva = userRow("PartitaIva").ToString Else PartitaIva = String.Empty
      If userRow("CodiceFiscaleAzienda") IsNot DBNull.Value Then CodiceFiscaleAzienda = userRow("CodiceFiscaleAzienda").ToString Else CodiceFiscaleAzienda = String.Empty

      If userRow("CodiceDestinatario") IsNot DBNull.Value Then CodiceDestinatario = userRow("CodiceDestinatario").ToString Else CodiceDestinatario = String.Empty
      If userRow("Telefono") IsNot DBNull.Value Then Telefono = userRow("Telefono").ToString Else Telefono = String.Empty
      If userRow("Fax") IsNot DBNull.Value Then Fax = userRow("Fax").ToString Else Fax = String.Empty
      If userRow("Indirizzo") IsNot DBNull.Value Then Indirizzo = userRow("Indirizzo").ToString Else Indirizzo = String.Empty
      If userRow("CAP") IsNot DBNull.Value Then CAP = userRow("CAP").ToString Else CAP = String.Empty
      If userRow("Citta") IsNot DBNull.Value Then Citta = userRow("Citta").ToString Else Citta = String.Empty
      If userRow("Provincia") IsNot DBNull.Value Then Provincia = userRow("Provincia").ToString Else Provincia = String.Empty
      If userRow("Nazione") IsNot DBNull.Value Then Nazione = userRow("Nazione").ToString Else Nazione = String.Empty

      If userRow("Richieste") IsNot DBNull.Value Then Richieste = userRow("Richieste").ToString Else Richieste = String.Empty

      userRow = Nothing
      userDt.Dispose()

      ' HasData is set only after every property has been assigned, so True means the whole row
      ' was copied.
      HasData = True
    Else
      ' When the file is missing, the properties keep whatever values they already had; only
      ' HasData signals that nothing was loaded.
      HasData = False
    End If
  End Sub

  ''' <summary>
  ''' Write rebuilds the same sixteen-column schema, puts the current property values into a
  ''' single row and overwrites the user file with it, so the file always holds exactly one
  ''' record. HasData becomes True whether or not Read ran before.
  ''' </summary>
  Public Sub Write()
    Dim userDs As New System.Data.DataSet
    Dim userDt As New DataTable

    With userDt.Columns
      'Dati anagrafici
      .Add("Mail", GetType(String))
      .Add("Cognome", GetType(String))
      .Add("Nome", GetType(String))
      .Add("CodiceFiscale", GetType(String))
      'Azienda
      .Add("RagioneSociale", GetType(String))
      .Add("PartitaIva", GetType(String))
      .Add("CodiceFiscaleAzienda", GetType(String))
      .Add("CodiceDestinatario", GetType(String))
      .Add("Telefono", GetType(String))
      .Add("Fax", GetType(String))
      .Add("Indirizzo", GetType(String))
      .Add("CAP", GetType(String))
      .Add("Citta", GetType(String))
      .Add("Provincia", GetType(String))
      .Add("Nazione", GetType(String))
      .Add("Richieste", GetType(String))
    End With

    Dim userRow As DataRow

    ' Rows.Add with no values appends one empty row to the table and returns it, so the
    ' assignments below fill the row that will be written.
    userRow = userDt.Rows.Add

    'Dati anagrafici
    userRow("Mail") = Mail
    userRow("Cognome") = Cognome
    userRow("Nome") = Nome
    userRow("CodiceFiscale") = CodiceFiscale

    'Azienda
    userRow("RagioneSociale") = RagioneSociale
    userRow("PartitaIva") = PartitaIva
    userRow("CodiceFiscaleAzienda") = CodiceFiscaleAzienda
    userRow("CodiceDestinatario") = CodiceDestinatario
    userRow("Telefono") = Telefono
    userRow("Fax") = Fax
    userRow("Indirizzo") = Indirizzo
    userRow("CAP") = CAP
    userRow("Citta") = Citta
    userRow("Provincia") = Provincia
    userRow("Nazione") = Nazione
    userRow("Richieste") = Richieste

    ' The table is placed in a DataSet because WriteXml is called on the DataSet; WriteSchema
    ' embeds the inline schema, so the column names and String types are stored together with
    ' the data.
    userDs.Tables.Add(userDt)
    userDs.WriteXml(ConfigurazioniSoftware.FileUtente, XmlWriteMode.WriteSchema)
    userDt.Dispose()
    userDs.Dispose()

    HasData = True
  End Sub

  ''' <summary>
  ''' Save touches the database only when the connection type is SqlServer; for any other type it
  ''' returns "OK" without doing anything. It looks for the company record with code SEDE and
  ''' master type AS, and inserts one built from CurrentUser only if none exists. An existing
  ''' record is never updated. The values come from CurrentUser, not from this instance's fields;
  ''' this instance supplies only the connection options.
  ''' </summary>
  Public Function Save(ByVal CurrentUser As User) As String
    Dim Ris As String = "OK"

    Select Case ConfigurazioniSoftware.CurrentOptions.ConnessioneTipo
      Case ConnectionTypeClass.SqlServer
        'Aggiorno/Inserisco i dati in Archivio

        Dim Connessione As New SqlClient.SqlConnection
        Dim Parametri As List(Of GestioneDB.ParametroSql)
        Dim Parametro As GestioneDB.ParametroSql

        Try
          'Connette il database
          Connessione.ConnectionString = ConfigurazioniSoftware.CurrentOptions.ConnessioneString
          Connessione.Open()
        Catch ex As SqlException
          Throw
        End Try

        'Testo l'esistenza della sede
        Parametri = New List(Of GestioneDB.ParametroSql)

        Parametro = New GestioneDB.ParametroSql
        Parametro.Nome = "@Codice"
        Parametro.Valore = "SEDE"
        Parametri.Add(Parametro)

        Parametro = New GestioneDB.ParametroSql
        Parametro.Nome = "@TipoMaster"
        Parametro.Valore = "AS"
        Parametri.Add(Parametro)

        Dim dataReader As SqlClient.SqlDataReader
        dataReader = FunzioniDb.SP_RestituisciDataReader(Connessione, "usp_aCompagnie_SelectByCodice", Parametri)

        ' Only HasRows is needed, so the reader is closed at once. Without this, an open reader
        ' would keep the connection busy and the insert on the same connection would fail,
        ' unless multiple active result sets are enabled.
        Dim hasRows As Boolean = dataReader.HasRows
        dataReader.Close()
        dataReader.Dispose()

        'Effettuo l'inserimento se non esiste già codice di Sede
        If hasRows = False Then
          ' The list is emptied and reused because the insert procedure takes different
          ' parameter names from the lookup.
          Parametri.Clear()

          Dim Cmd As String = "usp_aCompagnie_Insert"

          Parametro = New GestioneDB.ParametroSql
          Parametro.Nome = "@CODICE"
          Parametro.Valore = "SEDE"
          Parametri.Add(Parametro)

          Parametro = New GestioneDB.ParametroSql
          Parametro.Nome = "@DENOMINAZIONE"
          ' The name falls back to surname, a space, then first name when the company name is
          ' empty. For example, RagioneSociale empty, Cognome "A" and Nome "B" gives "A B". With
          ' all three empty, the value is a single space.
          If CurrentUser.RagioneSociale.Length > 0 Then
            Parametro.Valore = FunzioniStringhe.Stringa_to_SQL(CurrentUser.RagioneSociale)
          Else
            Parametro.Valore = FunzioniStringhe.Stringa_to_SQL(CurrentUser.Cognome + " " + CurrentUser.Nome)
          End If
          Parametri.Add(Parametro)

          Parametro = New GestioneDB.ParametroSql
          Parametro.Nome = "@TIPO_MASTER"
          Parametro.Valore = "AS"
          Parametri.Add(Parametro)

          Parametro = New GestioneDB.ParametroSql
          Parametro.Nome = "@CODFISCALE"
          ' The tax code prefers the company's; the personal one is used only when
          ' CodiceFiscaleAzienda is empty.
          If CurrentUser.CodiceFiscaleAzienda.Length > 0 Then
            Parametro.Valore = FunzioniStringhe.Stringa_to_SQL(CurrentUser.CodiceFiscaleAzienda)
          Else
            Parametro.Valore = FunzioniStringhe.Stringa_to_SQL(CurrentUser.CodiceFiscale)
          End If
          Parametri.Add(Parametro)

          Parametro = New GestioneDB.ParametroSql
          Parametro.Nome = "@PIVA"
          ' PartitaIva and Mail are passed as they are, with no fallback, even when empty.
          Parametro.Valore = FunzioniStringhe.Stringa_to_SQL(CurrentUser.PartitaIva)
          Parametri.Add(Parametro)

          Parametro = New GestioneDB.ParametroSql
          Parametro.Nome = "@EMAIL"
          Parametro.Valore = FunzioniStringhe.Stringa_to_SQL(CurrentUser.Mail)
          Parametri.Add(Parametro)

          Parametro = New GestioneDB.ParametroSql
          Parametro.Nome = "@USER_INS"
          ' The inserting user is taken from Sigla, which returns the same fixed string for
          ' every User.
          Parametro.Valore = FunzioniStringhe.Stringa_to_SQL(CurrentUser.Sigla)
          Parametri.Add(Parametro)

          ' Ris is replaced by whatever SP_Execute returns, so after an insert the caller gets
          ' that string instead of "OK".
          Ris = FunzioniDb.SP_Execute(Connessione, Cmd, Parametri)
        End If

        ' Close and Dispose run whether or not an insert happened, releasing the connection
        ' before the method returns.
        Connessione.Close()
        Connessione.Dispose()
    End Select

    Return Ris
  End Function

  ''' <summary>
  ''' HasData reports whether the user file was found by the last Read or written by Write;
  ''' callers may also set it directly.
  ''' </summary>
  Public Property HasData() As Boolean
    Get
      Return _HasData
    End Get
    Set(ByVal value As Boolean)
      _HasData = value
    End Set
  End Property

  ''' <summary>
  ''' The reference is fixed for the life of the User; callers change its contents and call its
  ''' Read or Write.
  ''' </summary>
  Public ReadOnly Property License() As LicenseClass
    Get
      Return _License
    End Get
  End Property

  Public ReadOnly Property Trial() As TrialClass
    Get
      Return _Trial
    End Get
  End Property

  Public Property Mail() As String
    Get
      Return _Mail
    End Get
    Set(ByVal value As String)
      _Mail = value
    End Set
  End Property

  Public Property Cognome() As String
    Get
      Return _Cognome
    End Get
    Set(ByVal value As String)
      _Cognome = value
    End Set
  End Property

  Public Property Nome() As String
    Get
      Return _Nome
    End Get
    Set(ByVal value As String)
      _Nome = value
    End Set
  End Property

  Public Property CodiceFiscale() As String
    Get
      Return _CodiceFiscale
    End Get
    Set(ByVal value As String)
      _CodiceFiscale = value
    End Set
  End Property

  Public Property RagioneSociale() As String
    Get
      Return _RagioneSociale
    End Get
    Set(ByVal value As String)
      _RagioneSociale = value
    End Set
  End Property

  Public Property PartitaIva() As String
    Get
      Return _PartitaIva
    End Get
    Set(ByVal value As String)
      _PartitaIva = value
    End Set
  End Property

  Public Property CodiceFiscaleAzienda() As String
    Get
      Return _CodiceFiscaleAzienda
    End Get
    Set(ByVal value As String)
      _CodiceFiscaleAzienda = value
    End Set
  End Property

  Public Property CodiceDestinatario() As String
    Get
      Return _CodiceDestinatario
    End Get
    Set(ByVal value As String)
      _CodiceDestinatario = value
    End Set
  End Property

  Public Property Telefono() As String
    Get
      Return _Telefono
    End Get
    Set(ByVal value As String)
      _Telefono = value
    End Set
  End Property

  Public Property Fax() As String
    Get
      Return _Fax
    End Get
    Set(ByVal value As String)
      _Fax = value
    End Set
  End Property

  Public Property Indirizzo() As String
    Get
      Return _Indirizzo
    End Get
    Set(ByVal value As String)
      _Indirizzo = value
    End Set
  End Property

  Public Property CAP() As String
    Get
      Return _CAP
    End Get
    Set(ByVal value As String)
      _CAP = value
    End Set
  End Property

  Public Property Citta() As String
    Get
      Return _Citta
    End Get
    Set(ByVal value As String)
      _Citta = value
    End Set
  End Property

  Public Property Provincia() As String
    Get
      Return _Provincia
    End Get
    Set(ByVal value As String)
      _Provincia = value
    End Set
  End Property

  Public Property Nazione() As String
    Get
      Return _Nazione
    End Get
    Set(ByVal value As String)
      _Nazione = value
    End Set
  End Property

  Public Property Richieste() As String
    Get
      Return _Richieste
    End Get
    Set(ByVal value As String)
      _Richieste = value
    End Set
  End Property

  ''' <summary>
  ''' Sigla is the same for every instance and is not stored in the user file; Save uses it as the
  ''' inserting user.
  ''' </summary>
  Public ReadOnly Property Sigla() As String
    Get
      Return "fendebex"
    End Get
  End Property

End Class

''' <summary>
''' LicenseClass keeps the registration key and two last-check dates as strings, stored in an XML
''' file under the short column names Cxa, Dxa and D4A. FileName must be set before Read or Write;
''' User.Read sets it from the configuration.
''' </summary>
Public Class LicenseClass
  Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

  Private _RegistrationKey As String = String.Empty
  Private _HasData As Boolean
  Private _DataUltimoTest As String = String.Empty
  Private _DataUltimoTestAssistenza As String = String.Empty
  Private _FileName As String = String.Empty

  ''' <summary>
  ''' Read loads the file into a DataSet, adds the D4A column to files that lack it, then copies
  ''' the first row's three values. A missing column or a DBNull value gives an empty string, so
  ''' older files still load.
  ''' </summary>
  Public Sub Read()
    If FunzioniFiles.File.TestaEsistenza(FileName) Then
      'License
      Dim licenseDs As New DataSet
      Dim licenseDt As New DataTable
      ' ReadXml builds the tables from the file's embedded schema or from its contents;
      ' Tables(0) and Rows(0) throw if the file yields no table or no row.
      licenseDs.ReadXml(FileName)
      licenseDt = licenseDs.Tables(0)

      'Controllo dell'esistenza del campo D4A
      Dim t As DataTable = licenseDt
      With t
        ' A file without D4A is upgraded on the spot: the column is added and the whole DataSet
        ' is rewritten with its schema, so the file has the column from then on. The existing
        ' row keeps its values and gets DBNull for D4A.
        If Not .Columns.Contains("D4A") Then
          .Columns.Add("D4A", GetType(String))
          licenseDs.WriteXml(FileName, XmlWriteMode.WriteSchema)
        End If
      End With

      t = Nothing

      Dim licenseRow As DataRow
      licenseRow = licenseDt.Rows(0)

      ' The Contains checks let a file that lacks Cxa or Dxa still load, with an empty key or
      ' date instead of an exception.
      If licenseDt.Columns.Contains("Cxa") Then
        If licenseRow("Cxa") IsNot DBNull.Value Then RegistrationKey = licenseRow("Cxa").ToString Else RegistrationKey = String.Empty
      Else
        RegistrationKey = String.Empty
      End If

      If licenseDt.Columns.Contains("Dxa") Then
        If licenseRow("Dxa") IsNot DBNull.Value Then DataUltimoTest = licenseRow("Dxa").ToString Else DataUltimoTest = String.Empty
      Else
        DataUltimoTest = String.Empty
      End If

      If licenseDt.Columns.Contains("D4A") Then
        If licenseRow("D4A") IsNot DBNull.Value Then DataUltimoTestAssistenza = licenseRow("D4A").ToString Else DataUltimoTestAssistenza = String.Empty
      Else
        DataUltimoTestAssistenza = String.Empty
      End If

      licenseRow = Nothing
      licenseDt.Dispose()
      licenseDs.Dispose()

      ' HasData is True only after all three values have been copied; a missing file sets it
      ' False and leaves the previous values in place.
      HasData = True
    Else
      HasData = False
    End If
  End Sub

  ''' <summary>
  ''' Write overwrites the file with a fixed three-column schema and a single row built from the
  ''' current values, then adjusts the file's dates and marks HasData True. The column names must
  ''' stay the ones Read looks up.
  ''' </summary>
  Public Sub Write()
    Dim licenseDs As New DataSet
    Dim licenseDt As New DataTable
    With licenseDt.Columns
      .Add("Cxa", GetType(String)) ' RegistrationKey
      .Add("Dxa", GetType(String)) ' Data ultimo test
      .Add("D4A", GetType(String)) ' Data ultimo test per l'assistenza
    End With

    Dim licenseRow As DataRow
    licenseRow = licenseDt.Rows.Add

    licenseRow("Cxa") = RegistrationKey
    licenseRow("Dxa") = DataUltimoTest

    licenseRow("D4A") = DataUltimoTestAssistenza

    licenseDs.Tables.Add(licenseDt)
    licenseDs.WriteXml(FileName, XmlWriteMode.WriteSchema)
    licenseDt.Dispose()
    licenseDs.Dispose()

    ' ChangeFileDates runs after WriteXml so that the write itself does not overwrite whatever
    ' dates it sets on the file.
    FunzioniFiles.File.ChangeFileDates(FileName)
    HasData = True
  End Sub

  Public Property RegistrationKey() As String
    Get
      Return _RegistrationKey
    End Get
    Set(ByVal value As String)
      _RegistrationKey = value
    End Set
  End Property
  Public Property HasData() As Boolean
    Get
      Return _HasData
    End Get
    Set(ByVal value As Boolean)
      _HasData = value
    End Set
  End Property
  Public Property DataUltimoTest() As String
    Get
      Return _DataUltimoTest
    End Get
    Set(ByVal value As String)
      _DataUltimoTest = value
    End Set
  End Property
  Public Property DataUltimoTestAssistenza() As String
    Get
      Return _DataUltimoTestAssistenza
    End Get
    Set(ByVal value As String)
      _DataUltimoTestAssistenza = value
    End Set
  End Property
  Public Property FileName() As String
    Get
      Return _FileName
    End Get
    Set(ByVal value As String)
      _FileName = value
    End Set
  End Property
End Class

''' <summary>
''' TrialClass keeps the install date, last access date, an integer control value and the
''' activation-request date in an XML file under columns Dx1a to Dx4a. GiorniUtilizzoResiduo and
''' Validita are never written or read by this class; they live only in memory.
''' </summary>
Public Class TrialClass
  Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
  Private _HasData As Boolean
  Private _DataInstallazione As String = String.Empty
  Private _DataUltimoAccesso As String = String.Empty
  Private _DataInvioRichiestaAttivazione As String = String.Empty
  ''' <summary>
  ''' This is persisted as the only Integer column, Dx3a.
  ''' </summary>
  Private _ControlloTrial As Integer
  Private _GiorniUtilizzoResiduo As Integer
  Private _FileName As String = String.Empty
  Private _Validita As ControlloTrialResult

  ''' <summary>
  ''' Read works like LicenseClass.Read but has no schema upgrade: each of the four columns is
  ''' optional, and a missing column or a DBNull value gives an empty string, or 0 for the control
  ''' value.
  ''' </summary>
  Public Sub Read()
    If FunzioniFiles.File.TestaEsistenza(FileName) Then
      'Trial
      Dim trialDs As New DataSet
      Dim trialDt As DataTable
      trialDs.ReadXml(FileName)
      trialDt = trialDs.Tables(0)

      Dim trialRow As DataRow
      trialRow = trialDt.Rows(0)

      If trialDt.Columns.Contains("Dx1a") Then
        If trialRow("Dx1a") IsNot DBNull.Value Then DataInstallazione = trialRow("Dx1a").ToString Else DataInstallazione = String.Empty
      Else
        DataInstallazione = String.Empty
      End If

      If trialDt.Columns.Contains("Dx2a") Then
        If trialRow("Dx2a") IsNot DBNull.Value Then DataUltimoAccesso = trialRow("Dx2a").ToString Else DataUltimoAccesso = String.Empty
      Else
        DataUltimoAccesso = String.Empty
      End If

      If trialDt.Columns.Contains("Dx3a") Then
        ' CInt turns the stored Dx3a value into an Integer. A schema-typed value of 12 gives 12,
        ' while a non-numeric text value throws InvalidCastException.
        If trialRow("Dx3a") IsNot DBNull.Value Then ControlloTrial = CInt(trialRow("Dx3a")) Else ControlloTrial = 0
      Else
        ControlloTrial = 0
      End If

      If trialDt.Columns.Contains("Dx4a") Then
        If trialRow("Dx4a") IsNot DBNull.Value Then DataInvioRichiestaAttivazione = trialRow("Dx4a").ToString Else DataInvioRichiestaAttivazione = String.Empty
      Else
        DataInvioRichiestaAttivazione = String.Empty
      End If

      trialRow = Nothing
      trialDt.Dispose()
      trialDs.Dispose()

      HasData = True
    Else
      HasData = False
    End If
  End Sub

  ''' <summary>
  ''' Write replaces the file with one row of the four persisted values, written with an inline
  ''' schema so that Dx3a comes back as an Integer, then adjusts the file dates and sets HasData.
  ''' </summary>
  Public Sub Write()
    Dim trialDs As New DataSet
    Dim trialDt As New DataTable
    With trialDt.Columns
      .Add("Dx1a", GetType(String))  'DataInstallazione
      .Add("Dx2a", GetType(String))  'DataUltimoAccesso
      ' Dx3a is the only Integer column, which keeps it consistent with the CInt conversion in
      ' Read.
      .Add("Dx3a", GetType(Integer)) 'ControlloTrial
      .Add("Dx4a", GetType(String))  'DataInvioRichiestaAttivazione
    End With

    Dim trialRow As DataRow
    trialRow = trialDt.Rows.Add

    trialRow("Dx1a") = DataInstallazione
    trialRow("Dx2a") = DataUltimoAccesso
    trialRow("Dx3a") = ControlloTrial
    trialRow("Dx4a") = DataInvioRichiestaAttivazione

    trialDs.Tables.Add(trialDt)
    trialDs.WriteXml(FileName, XmlWriteMode.WriteSchema)
    trialDt.Dispose()
    trialDs.Dispose()

    ' The dates are changed only after WriteXml has finished, so the write does not overwrite
    ' them.
    FunzioniFiles.File.ChangeFileDates(FileName)
    HasData = True
  End Sub

  Public Property HasData() As Boolean
    Get
      Return _HasData
    End Get
    Set(ByVal value As Boolean)
      _HasData = value
    End Set
  End Property

  Public Property DataInstallazione() As String
    Get
      Return _DataInstallazione
    End Get
    Set(ByVal value As String)
      _DataInstallazione = value
    End Set
  End Property

  Public Property DataUltimoAccesso() As String
    Get
      Return _DataUltimoAccesso
    End Get
    Set(ByVal value As String)
      _DataUltimoAccesso = value
    End Set
  End Property

  Public Property DataInvioRichiestaAttivazione() As String
    Get
      Return _DataInvioRichiestaAttivazione
    End Get
    Set(ByVal value As String)
      _DataInvioRichiestaAttivazione = value
    End Set
  End Property

  ''' <summary>
  ''' Attributo di controllo della data installazione
  ''' </summary>
  ''' <value>Intero</value>
  ''' <returns>Intero</returns>
  ''' <remarks>Codice di controllo sulla data di installazione</remarks>
  Public Property ControlloTrial() As Integer
    Get
      Return _ControlloTrial
    End Get
    Set(ByVal value As Integer)
      _ControlloTrial = value
    End Set
  End Property

  ''' <summary>
  ''' Numero di informazione dell'utilizzo residuo del trial
  ''' </summary>
  ''' <value>Intero</value>
  ''' <returns>Intero</returns>
  Public Property GiorniUtilizzoResiduo() As Integer
    Get
      ' Neither Write nor Read touches this value, so it resets to 0 whenever a new TrialClass
      ' is created.
      Return _GiorniUtilizzoResiduo
    End Get
    Set(ByVal value As Integer)
      _GiorniUtilizzoResiduo = value
    End Set
  End Property

  ''' <summary>
  ''' Nome del file di riferimento per la memorizzazione delle informazioni del trial
  ''' </summary>
  ''' <value>Stringa</value>
  ''' <returns>Stringa</returns>
  Public Property FileName() As String
    Get
      Return _FileName
    End Get
    Set(ByVal value As String)
      _FileName = value
    End Set
  End Property

  Public Property Validita() As ControlloTrialResult
    Get
      ' Validita is not stored in the trial file; it keeps only what a caller assigns during the
      ' current session.
      Return _Validita
    End Get
    Set(ByVal value As ControlloTrialResult)
      _Validita = value
    End Set
  End Property
End Class
