''' <summary>
''' Pairs a description with a file name for one attachment; both start empty, and the setters store
''' any value, including Nothing, without checking that the file exists.
''' </summary>
Public Class AllegatoDipendenteClass

    Private _Descrizione As String = String.Empty
    Private _FileName As String = String.Empty

    Property Descrizione As String
        Get
            Return _Descrizione
        End Get
        Set(value As String)
            _Descrizione = value
        End Set
    End Property
    Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

End Class
