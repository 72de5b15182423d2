' Stand-in for the maker's helper library (FunzioniComuni), which cannot be had: web helpers,
' written from their callers.
Imports System.Net
Imports System.Threading.Tasks

Public Class GestioneWeb

    ''' <summary>
    ''' Asks the operating system whether any network connection is up; it sends no traffic.
    ''' </summary>
    Public Function WebSiteIsAvailable() As Boolean
        Return NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
    End Function

End Class

''' <summary>
''' Downloads one page in the background through the default proxy: the caller polls IsReady, then
''' reads Exception (Nothing on success) and GetHtml.
''' </summary>
Public Class WEBhtml

    Private ReadOnly Richiesta As Task(Of String)

    Public Sub New(ByVal Url As String)
        Richiesta = Task.Run(Function()
                                 Using Client As New WebClient
                                     Client.Encoding = Text.Encoding.UTF8
                                     Return Client.DownloadString(Url)
                                 End Using
                             End Function)
    End Sub

    Public ReadOnly Property IsReady As Boolean
        Get
            Return Richiesta.IsCompleted
        End Get
    End Property

    Public ReadOnly Property Exception As Exception
        Get
            If Richiesta.Exception Is Nothing Then Return Nothing
            Return Richiesta.Exception.InnerException
        End Get
    End Property

    Public Function GetHtml() As String
        Return Richiesta.Result
    End Function

End Class
