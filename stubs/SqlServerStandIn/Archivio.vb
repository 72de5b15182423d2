' Stand-in for Microsoft SQL Server (see Program.vb): the tables of companies, people and
' qualifications, kept in memory, and the stored procedures that the library calls, worked out from
' their callers. Parameter values arrive as text and are converted to the column's type.
Imports System.Globalization

Friend Class Archivio

    ''' <summary>
    ''' The tables live only in this process's memory. They start empty on every run and are lost
    ''' when it stops, whereas a SQL Server database keeps its rows on disk.
    ''' </summary>
    Private ReadOnly Compagnie As DataTable = NuovaTabella("CODICE", "DENOMINAZIONE", "TIPO_MASTER", "CODFISCALE", "PIVA", "EMAIL", "USER_INS")
    Private ReadOnly Persone As DataTable = NuovaTabella("COGNOME", "NOME", "TIPO_MASTER", "CELLULARE", "EMAIL", "COMMENTI",
        "Indirizzo", "Cap", "Citta", "Provincia", "Telefono", "DataNascita:date", "DataAssunzione:date", "DataLicenziamento:date",
        "TipoAssunzione:int", "Matricola", "Livello", "ContrattoDescrizione", "ContrattoNote", "AutorizzazioneSubAppalto",
        "GeneralitaCommittente", "IdQualifica", "RKID_MASTER:int", "IdzUserRole", "OPERATORE", "USER_INS", "USER_MOD")
    Private ReadOnly Qualifiche As DataTable = NuovaTabella("Codice", "Descrizione", "USER_INS")

    ''' <summary>
    ''' A table with an identity RKID and the given columns: text, or typed with ":int" or ":date".
    ''' </summary>
    Private Shared Function NuovaTabella(ParamArray Colonne() As String) As DataTable
        Dim Tabella As New DataTable
        Tabella.Columns.Add("RKID", GetType(Integer)).AutoIncrement = True
        Tabella.Columns("RKID").AutoIncrementSeed = 1
        For Each Colonna As String In Colonne
            Dim Parti() As String = Colonna.Split(":"c)
            Dim Tipo As Type = GetType(String)
            If Parti.Length > 1 Then Tipo = If(Parti(1) = "int", GetType(Integer), GetType(Date))
            Tabella.Columns.Add(Parti(0), Tipo)
        Next
        Return Tabella
    End Function

    Public Function Esegui(ByVal Procedura As String, ByVal Parametri As Dictionary(Of String, String)) As Risultato
        ' One lock makes every procedure of every connection run one at a time, whereas SQL Server
        ' runs the requests of different sessions concurrently.
        SyncLock Me
            Select Case Procedura.ToLowerInvariant
                Case "usp_acompagnie_selectbycodice"
                    Return Seleziona(Compagnie.Rows.Cast(Of DataRow).Where(Function(r) Uguale(r("CODICE"), Valore(Parametri, "Codice")) AndAlso
                                                                            Uguale(r("TIPO_MASTER"), Valore(Parametri, "TipoMaster"))), Compagnie.Columns("RKID"))
                Case "usp_acompagnie_insert"
                    Return Inserisci(Compagnie, Parametri)
                Case "usp_apersone_selectall"
                    Return SelezionaPersone()
                Case "usp_apersone_selectbyparameter"
                    Return Seleziona(Persone.Rows.Cast(Of DataRow).Where(Function(r) Uguale(r("COGNOME"), Valore(Parametri, "COGNOME")) AndAlso
                                                                          Uguale(r("NOME"), Valore(Parametri, "NOME"))), Persone.Columns("RKID"))
                Case "usp_apersone_insert"
                    Return Inserisci(Persone, Parametri)
                Case "usp_apersone_update"
                    Return Aggiorna(Persone, Parametri)
                Case "usp_tqualifiche_selectall"
                    Return Seleziona(Qualifiche.Rows.Cast(Of DataRow), Qualifiche.Columns("Codice"), Qualifiche.Columns("Descrizione"))
                Case "usp_tqualifiche_selectbyparameter"
                    Return Seleziona(Qualifiche.Rows.Cast(Of DataRow).Where(Function(r) Uguale(r("Descrizione"), Valore(Parametri, "Descrizione"))), Qualifiche.Columns("Codice"))
                Case "usp_tqualifiche_insert"
                    Return Inserisci(Qualifiche, Parametri)
                Case Else
                    Throw New ProceduraException("Could not find stored procedure '" & Procedura & "'.", 2812)
            End Select
        End SyncLock
    End Function

    ''' <summary>
    ''' Every person with the columns the library reads; Qualifica is the description of the
    ''' person's qualification.
    ''' </summary>
    Private Function SelezionaPersone() As Risultato
        Dim Qualifica As New DataColumn("Qualifica", GetType(String))
        Dim Colonne As New List(Of DataColumn)
        For Each Nome As String In {"RKID", "COGNOME", "NOME", "Indirizzo", "Cap", "Citta", "Provincia", "Telefono", "CELLULARE", "EMAIL",
                                    "DataAssunzione", "DataLicenziamento", "DataNascita", "TipoAssunzione", "Matricola", "Livello",
                                    "ContrattoDescrizione", "ContrattoNote", "Qualifica", "AutorizzazioneSubAppalto", "GeneralitaCommittente", "COMMENTI"}
            Colonne.Add(If(Nome = "Qualifica", Qualifica, Persone.Columns(Nome)))
        Next
        Dim Esito As New Risultato With {.Colonne = Colonne}
        For Each Persona As DataRow In Persone.Rows
            Esito.Righe.Add(Colonne.Select(Function(c) If(c Is Qualifica, DescrizioneQualifica(Persona("IdQualifica")), Persona(c))).ToArray)
        Next
        Return Esito
    End Function

    Private Function DescrizioneQualifica(ByVal Codice As Object) As Object
        For Each Riga As DataRow In Qualifiche.Rows
            If Uguale(Riga("Codice"), CStr(If(Codice Is DBNull.Value, Nothing, Codice))) Then Return Riga("Descrizione")
        Next
        Return DBNull.Value
    End Function

    Private Shared Function Seleziona(ByVal Righe As IEnumerable(Of DataRow), ParamArray Colonne() As DataColumn) As Risultato
        Dim Esito As New Risultato With {.Colonne = Colonne.ToList}
        For Each Riga As DataRow In Righe
            Esito.Righe.Add(Colonne.Select(Function(c) Riga(c)).ToArray)
        Next
        Return Esito
    End Function

    Private Shared Function Inserisci(ByVal Tabella As DataTable, ByVal Parametri As Dictionary(Of String, String)) As Risultato
        Dim Riga As DataRow = Tabella.NewRow
        Assegna(Tabella, Riga, Parametri)
        Tabella.Rows.Add(Riga)
        Return New Risultato With {.RigheToccate = 1}
    End Function

    ''' <summary>
    ''' Sets the given columns of the row whose RKID is @RKID.
    ''' </summary>
    Private Shared Function Aggiorna(ByVal Tabella As DataTable, ByVal Parametri As Dictionary(Of String, String)) As Risultato
        Dim Chiave As Object = Converti(Tabella.Columns("RKID"), Valore(Parametri, "RKID"))
        Dim Esito As New Risultato
        For Each Riga As DataRow In Tabella.Rows
            If Riga("RKID").Equals(Chiave) Then
                Assegna(Tabella, Riga, Parametri.Where(Function(p) Not p.Key.Equals("RKID", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(p) p.Key, Function(p) p.Value))
                Esito.RigheToccate += 1
            End If
        Next
        Return Esito
    End Function

    Private Shared Sub Assegna(ByVal Tabella As DataTable, ByVal Riga As DataRow, ByVal Parametri As Dictionary(Of String, String))
        ' A bad parameter name or value is found only while the row is being filled. In an update,
        ' the columns set before it therefore stay changed. SQL Server rejects an unknown
        ' parameter before the procedure runs and undoes a failed statement.
        For Each Parametro In Parametri
            If Parametro.Key.Equals("RKID", StringComparison.OrdinalIgnoreCase) OrElse Not Tabella.Columns.Contains(Parametro.Key) Then
                Throw New ProceduraException("@" & Parametro.Key & " is not a parameter of this procedure.", 8145)
            End If
            Riga(Parametro.Key) = Converti(Tabella.Columns(Parametro.Key), Parametro.Value)
        Next
    End Sub

    Private Shared Function Converti(ByVal Colonna As DataColumn, ByVal Testo As String) As Object
        If Testo Is Nothing Then Return DBNull.Value
        Try
            If Colonna.DataType Is GetType(Integer) Then Return Integer.Parse(Testo, CultureInfo.InvariantCulture)
            If Colonna.DataType Is GetType(Date) Then Return Date.Parse(Testo, CultureInfo.InvariantCulture)
            Return Testo
        Catch ex As FormatException
            Throw New ProceduraException("Error converting data type nvarchar to " & Colonna.DataType.Name & " for " & Colonna.ColumnName & ".", 8114)
        End Try
    End Function

    Private Shared Function Valore(ByVal Parametri As Dictionary(Of String, String), ByVal Nome As String) As String
        If Not Parametri.ContainsKey(Nome) Then Throw New ProceduraException("The procedure expects parameter '@" & Nome & "', which was not supplied.", 201)
        Return Parametri(Nome)
    End Function

    ''' <summary>
    ''' Text comparison as the default collation makes it: case does not count, NULL equals nothing.
    ''' </summary>
    Private Shared Function Uguale(ByVal Campo As Object, ByVal Testo As String) As Boolean
        ' Trailing blanks count here. SQL Server's = pads the shorter text with blanks, so 'abc'
        ' and 'abc ' are equal there but not here.
        Return Campo IsNot DBNull.Value AndAlso Testo IsNot Nothing AndAlso String.Equals(CStr(Campo), Testo, StringComparison.OrdinalIgnoreCase)
    End Function

End Class

''' <summary>
''' What a procedure gives back: a result set (Colonne and Righe), or the rows it touched.
''' </summary>
Friend Class Risultato
    Public Property Colonne As List(Of DataColumn)
    Public ReadOnly Property Righe As New List(Of Object())
    Public Property RigheToccate As Integer
End Class

Friend Class ProceduraException
    Inherits Exception

    Public ReadOnly Property Numero As Integer

    Public Sub New(ByVal Messaggio As String, ByVal Numero As Integer)
        MyBase.New(Messaggio)
        Me.Numero = Numero
    End Sub
End Class
