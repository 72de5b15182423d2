' Stand-in for Microsoft SQL Server, which cannot be had here. It listens on 127.0.0.1 at the port
' given on its command line and speaks enough TDS (7.4, no encryption) for the managed SqlClient:
' PRELOGIN, LOGIN7 and RPC calls of stored procedures with NVARCHAR parameters. The procedures that
' the library calls run over its own tables, kept in memory (Archivio.vb). One thread a connection.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Program

    Function Main(ByVal Argomenti() As String) As Integer
        If Argomenti.Length < 1 Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe PORT")
            Return 2
        End If
        Dim Ascolto As New TcpListener(IPAddress.Loopback, Integer.Parse(Argomenti(0)))
        Ascolto.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & Argomenti(0))
        Dim Dati As New Archivio
        Do
            Dim Sessione As New Sessione(Ascolto.AcceptTcpClient(), Dati)
            Call New Threading.Thread(AddressOf Sessione.Esegui) With {.IsBackground = True}.Start()
        Loop
    End Function

End Module

''' <summary>
''' One client connection: reads TDS messages and answers each one.
''' </summary>
Friend Class Sessione

    Private Const PRELOGIN As Byte = &H12, LOGIN7 As Byte = &H10, RPC As Byte = &H3, ATTENTION As Byte = &H6
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collazione As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly Client As TcpClient
    Private ReadOnly Flusso As NetworkStream
    Private ReadOnly Dati As Archivio
    Private DimensionePacchetto As Integer = 4096

    Public Sub New(ByVal Client As TcpClient, ByVal Dati As Archivio)
        Me.Client = Client
        Me.Flusso = Client.GetStream()
        Me.Dati = Dati
    End Sub

    Public Sub Esegui()
        Try
            Do
                Dim Tipo As Byte
                Dim Messaggio As Byte() = LeggiMessaggio(Tipo)
                If Messaggio Is Nothing Then Exit Do
                Select Case Tipo
                    Case PRELOGIN
                        Invia(RispostaPrelogin())
                    Case LOGIN7
                        ' Only the packet size is read from LOGIN7. User, password and database
                        ' are ignored, so any login succeeds and the session is always in master.
                        ' SQL Server checks the login and opens the requested database.
                        DimensionePacchetto = BitConverter.ToInt32(Messaggio, 8)
                        Invia(RispostaLogin())
                    Case RPC
                        Invia(EseguiRpc(Messaggio))
                    Case ATTENTION
                        Invia(Done(&HFD, &H20, 0, 0))
                    Case Else
                        ' SQL batches, transaction-manager requests and every other message type
                        ' get only an error, where SQL Server would carry them out.
                        Invia(Errore("This stand-in runs stored procedures only.", 0).Concat(Done(&HFD, &H2, 0, 0)).ToArray)
                End Select
            Loop
        Catch ex As IOException
            ' The client went away.
        Finally
            Client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The payload of one message, joined from its packets; Nothing when the connection closes.
    ''' </summary>
    Private Function LeggiMessaggio(ByRef Tipo As Byte) As Byte()
        Dim Payload As New MemoryStream
        Do
            Dim Intestazione As Byte() = LeggiEsatti(8)
            If Intestazione Is Nothing Then Return Nothing
            Tipo = Intestazione(0)
            Dim Lunghezza As Integer = Intestazione(2) * 256 + Intestazione(3)
            Dim Corpo As Byte() = LeggiEsatti(Lunghezza - 8)
            If Corpo Is Nothing Then Return Nothing
            Payload.Write(Corpo, 0, Corpo.Length)
            If (Intestazione(1) And 1) = 1 Then Return Payload.ToArray
        Loop
    End Function

    Private Function LeggiEsatti(ByVal Quanti As Integer) As Byte()
        Dim Buffer(Quanti - 1) As Byte
        Dim Letti As Integer = 0
        Do While Letti < Quanti
            Dim n As Integer = Flusso.Read(Buffer, Letti, Quanti - Letti)
            If n = 0 Then Return Nothing
            Letti += n
        Loop
        Return Buffer
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets no larger than the agreed packet size.
    ''' </summary>
    Private Sub Invia(ByVal Payload As Byte())
        Dim Massimo As Integer = DimensionePacchetto - 8
        Dim Posizione As Integer = 0
        Dim Numero As Byte = 1
        Do
            Dim Parte As Integer = Math.Min(Massimo, Payload.Length - Posizione)
            Dim Ultimo As Boolean = Posizione + Parte >= Payload.Length
            Dim Pacchetto(7 + Parte) As Byte
            Pacchetto(0) = &H4
            Pacchetto(1) = If(Ultimo, CByte(1), CByte(0))
            Pacchetto(2) = CByte((Parte + 8) >> 8)
            Pacchetto(3) = CByte((Parte + 8) And &HFF)
            Pacchetto(6) = Numero
            Array.Copy(Payload, Posizione, Pacchetto, 8, Parte)
            Flusso.Write(Pacchetto, 0, Pacchetto.Length)
            Posizione += Parte
            Numero = CByte((Numero + 1) And &HFF)
            If Ultimo Then Exit Do
        Loop
    End Sub

    Private Shared Function RispostaPrelogin() As Byte()
        ' VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off), then their data.
        Return {&H0, &H0, &H15, &H0, &H6,
                &H1, &H0, &H1B, &H0, &H1,
                &H2, &H0, &H1C, &H0, &H1,
                &H4, &H0, &H1D, &H0, &H1,
                &HFF,
                &HF, &H0, &H7, &HD0, &H0, &H0,
                &H2, &H0, &H0}
    End Function

    Private Function RispostaLogin() As Byte()
        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)
        ScriviEnvChange(w, 1, TestoB("master"), TestoB("master"))
        ScriviEnvChange(w, 7, {CByte(5)}.Concat(Collazione).ToArray, {CByte(0)})
        ScriviEnvChange(w, 4, TestoB(DimensionePacchetto.ToString), TestoB("4096"))
        Dim Nome As Byte() = TestoB("SqlServerStandIn")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + Nome.Length + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, &H0, &H0, &H4})
        w.Write(Nome)
        w.Write(New Byte() {&HF, &H0, &H7, &HD0})
        w.Write(Done(&HFD, 0, 0, 0))
        Return m.ToArray
    End Function

    Private Shared Sub ScriviEnvChange(ByVal w As BinaryWriter, ByVal Tipo As Byte, ByVal Nuovo As Byte(), ByVal Vecchio As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + Nuovo.Length + Vecchio.Length))
        w.Write(Tipo)
        w.Write(Nuovo)
        w.Write(Vecchio)
    End Sub

    ''' <summary>
    ''' B_VARCHAR: a length in characters on one byte, then UCS-2.
    ''' </summary>
    Private Shared Function TestoB(ByVal Testo As String) As Byte()
        Return {CByte(Testo.Length)}.Concat(Encoding.Unicode.GetBytes(Testo)).ToArray
    End Function

    Private Shared Function Done(ByVal Token As Byte, ByVal Stato As UShort, ByVal Comando As UShort, ByVal Righe As Long) As Byte()
        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)
        w.Write(Token)
        w.Write(Stato)
        w.Write(Comando)
        w.Write(Righe)
        Return m.ToArray
    End Function

    Private Shared Function Errore(ByVal Testo As String, ByVal Numero As Integer) As Byte()
        Dim Server As Byte() = TestoB("SqlServerStandIn")
        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + Testo.Length * 2 + Server.Length + 1 + 4))
        w.Write(Numero)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(Testo.Length))
        w.Write(Encoding.Unicode.GetBytes(Testo))
        w.Write(Server)
        w.Write(CByte(0))
        w.Write(1)
        Return m.ToArray
    End Function

    ''' <summary>
    ''' Reads the procedure's name and its parameters, runs it on the tables and encodes the answer.
    ''' </summary>
    Private Function EseguiRpc(ByVal Messaggio As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(Messaggio), Encoding.Unicode)
        ' The ALL_HEADERS block, which carries the transaction descriptor, is skipped, so a call
        ' never joins the client's transaction as it would on SQL Server.
        r.ReadBytes(r.ReadInt32() - 4)
        Dim LunghezzaNome As UShort = r.ReadUInt16()
        ' A call by well-known procedure number, as SqlClient makes for sp_executesql, gets an
        ' error; SQL Server runs it.
        If LunghezzaNome = &HFFFF Then
            Return Errore("Procedures are called by name only.", 2812).Concat(Done(&HFE, &H2, 0, 0)).ToArray
        End If
        Dim Procedura As String = Encoding.Unicode.GetString(r.ReadBytes(LunghezzaNome * 2))
        r.ReadUInt16()

        Dim Parametri As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim Nome As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c)
            ' The parameter's status flags are skipped, so an output parameter is never sent back,
            ' unlike SQL Server, which returns its value.
            r.ReadByte()
            Dim TipoDato As Byte = r.ReadByte()
            ' Only NVARCHAR parameters are accepted, whereas SQL Server takes parameters of any
            ' type.
            If TipoDato <> &HE7 Then
                Return Errore("Parameter @" & Nome & " is not NVARCHAR.", 8016).Concat(Done(&HFE, &H2, 0, 0)).ToArray
            End If
            Dim Massimo As UShort = r.ReadUInt16()
            r.ReadBytes(5)
            Parametri(Nome) = If(Massimo = &HFFFF, LeggiPlp(r), LeggiNVarChar(r))
        Loop

        Dim Risultato As Risultato
        Try
            Risultato = Dati.Esegui(Procedura, Parametri)
        Catch ex As ProceduraException
            Return Errore(ex.Message, ex.Numero).Concat(Done(&HFE, &H2, 0, 0)).ToArray
        End Try

        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)
        If Risultato.Colonne IsNot Nothing Then
            ScriviRighe(w, Risultato)
            w.Write(Done(&HFF, &H10, &HC1, Risultato.Righe.Count))
        Else
            w.Write(Done(&HFF, &H10, &HC3, Risultato.RigheToccate))
        End If
        ' The return status is always 0, while SQL Server sends the value the procedure returns.
        w.Write(CByte(&H79))
        w.Write(0)
        w.Write(Done(&HFE, 0, &HE0, 0))
        Return m.ToArray
    End Function

    Private Shared Function LeggiNVarChar(ByVal r As BinaryReader) As String
        Dim Lunghezza As UShort = r.ReadUInt16()
        If Lunghezza = &HFFFF Then Return Nothing
        Return Encoding.Unicode.GetString(r.ReadBytes(Lunghezza))
    End Function

    Private Shared Function LeggiPlp(ByVal r As BinaryReader) As String
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim Testo As New MemoryStream
        Do
            Dim Pezzo As Integer = r.ReadInt32()
            If Pezzo = 0 Then Exit Do
            Testo.Write(r.ReadBytes(Pezzo), 0, Pezzo)
        Loop
        Return Encoding.Unicode.GetString(Testo.ToArray)
    End Function

    ''' <summary>
    ''' COLMETADATA, then a ROW token a row: int as INTN, datetime as DATETIMN, text as NVARCHAR.
    ''' </summary>
    Private Shared Sub ScriviRighe(ByVal w As BinaryWriter, ByVal Risultato As Risultato)
        w.Write(CByte(&H81))
        w.Write(CUShort(Risultato.Colonne.Count))
        For Each Colonna As DataColumn In Risultato.Colonne
            w.Write(0)
            w.Write(CUShort(1))
            If Colonna.DataType Is GetType(Integer) Then
                w.Write(New Byte() {&H26, 4})
            ElseIf Colonna.DataType Is GetType(Date) Then
                w.Write(New Byte() {&H6F, 8})
            Else
                w.Write(CByte(&HE7))
                w.Write(CUShort(8000))
                w.Write(Collazione)
            End If
            w.Write(TestoB(Colonna.ColumnName))
        Next
        For Each Riga As Object() In Risultato.Righe
            w.Write(CByte(&HD1))
            For i As Integer = 0 To Risultato.Colonne.Count - 1
                Dim Valore As Object = Riga(i)
                Dim Tipo As Type = Risultato.Colonne(i).DataType
                If Tipo Is GetType(Integer) Then
                    If Valore Is DBNull.Value Then
                        w.Write(CByte(0))
                    Else
                        w.Write(CByte(4))
                        w.Write(CInt(Valore))
                    End If
                ElseIf Tipo Is GetType(Date) Then
                    If Valore Is DBNull.Value Then
                        w.Write(CByte(0))
                    Else
                        Dim Data As Date = CDate(Valore)
                        w.Write(CByte(8))
                        w.Write(CInt((Data.Date - New Date(1900, 1, 1)).TotalDays))
                        w.Write(CUInt(Math.Round(Data.TimeOfDay.TotalMilliseconds * 0.3)))
                    End If
                Else
                    If Valore Is DBNull.Value Then
                        w.Write(CUShort(&HFFFF))
                    Else
                        Dim Testo As Byte() = Encoding.Unicode.GetBytes(CStr(Valore))
                        w.Write(CUShort(Testo.Length))
                        w.Write(Testo)
                    End If
                End If
            Next
        Next
    End Sub

End Class
