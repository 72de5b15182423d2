' Stand-in for the vendor's web services, which cannot be had here. It listens on 127.0.0.1 at the
' port given on its command line and serves as the HTTP proxy that the http_proxy setting points
' the program's requests at, so they arrive with their absolute URL. The release service
' (getrelease.php) answers with the release given on the command line; the maintenance-contract
' service (verificaassistenza.php) is a licence server's stand-in and always refuses with NO USER.
' Anything else gets 404. Each request is written on standard output.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Program

    Function Main(ByVal Argomenti() As String) As Integer
        If Argomenti.Length < 2 Then
            Console.Error.WriteLine("usage: VendorWebStandIn.exe PORT RELEASE")
            Return 2
        End If
        Dim Release As String = Argomenti(1)
        Dim Ascolto As New TcpListener(IPAddress.Loopback, Integer.Parse(Argomenti(0)))
        Ascolto.Start()
        Console.WriteLine("Vendor web stand-in listening on 127.0.0.1:" & Argomenti(0))
        Do
            Dim Client As TcpClient = Ascolto.AcceptTcpClient()
            Call New Threading.Thread(Sub() Rispondi(Client, Release)) With {.IsBackground = True}.Start()
        Loop
    End Function

    Private Sub Rispondi(ByVal Client As TcpClient, ByVal Release As String)
        Using Client
            Dim Flusso As NetworkStream = Client.GetStream()
            Dim Lettore As New StreamReader(Flusso, Encoding.ASCII)
            Dim Richiesta As String = Lettore.ReadLine()
            If Richiesta Is Nothing Then Return
            Do While Not String.IsNullOrEmpty(Lettore.ReadLine())
            Loop
            Console.WriteLine(Richiesta)

            Dim Stato As String = "404 Not Found"
            Dim Corpo As String = "Not found"
            Dim Parti() As String = Richiesta.Split(" "c)
            Dim Indirizzo As Uri = Nothing
            If Parti.Length >= 2 AndAlso Parti(0) = "GET" AndAlso Uri.TryCreate(Parti(1), UriKind.Absolute, Indirizzo) Then
                Select Case Indirizzo.AbsolutePath.Substring(Indirizzo.AbsolutePath.LastIndexOf("/"c) + 1)
                    Case "getrelease.php"
                        Stato = "200 OK"
                        Corpo = Release
                    Case "verificaassistenza.php"
                        Stato = "200 OK"
                        Corpo = "NO USER"
                End Select
            End If

            Dim Testo As Byte() = Encoding.UTF8.GetBytes(Corpo)
            Dim Intestazioni As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & Stato & vbCrLf &
                "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Length: " & Testo.Length & vbCrLf &
                "Connection: close" & vbCrLf & vbCrLf)
            Flusso.Write(Intestazioni, 0, Intestazioni.Length)
            Flusso.Write(Testo, 0, Testo.Length)
        End Using
    End Sub

End Module
