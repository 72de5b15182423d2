Public Class NC4DemoSite
    ''' <summary>
    ''' Returns a fixed host name without a scheme, identical on every read.
    ''' </summary>
    Public ReadOnly Property WebUrl As String
        Get
            Return "webdemo.example"
        End Get
    End Property
End Class
