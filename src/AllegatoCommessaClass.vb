''' <summary>
''' Pairs a description with a file name for an attachment; both start empty, and the setters store
''' any value unchanged, Nothing included.
''' </summary>
Public Class AllegatoCommessaClass
	Private _Descrizione As String = String.Empty
	Private _FileName As String = String.Empty
	Public Property Descrizione() As String
		Get
			Return _Descrizione
		End Get
		Set(ByVal value As String)
			_Descrizione = value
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
