Public Class CommessaClass
	Private _Codice As Integer = 0
	Private _Descrizione As String = String.Empty
	Private _Cliente As String = String.Empty
	''' <summary>
	''' Unlike the employee list, this list is not created here, so OrariValidi returns Nothing
	''' until a list is assigned.
	''' </summary>
	Private _OrariValidi As Generic.List(Of Int32)
	Private _DipendentiValidi As New Generic.List(Of Int32)
	''' <summary>
	''' Date.MinValue on either date means that side of the range is open in IsAttiva.
	''' </summary>
	Private _DataInizio As DateTime = Date.MinValue
	Private _DataFine As DateTime = Date.MinValue
	Private _Note As String = String.Empty

	Public Property Codice() As Integer
	Get
		Return _Codice
	End Get
	Set(ByVal value As Integer)
		If value <> _Codice Then
			_Codice = value
		End If
	End Set
	End Property
	Public Property Descrizione() As String
	Get
        Return _Descrizione
    End Get
    Set(ByVal value As String)
        ' VB string <> treats Nothing as equal to String.Empty, so assigning Nothing over an empty
        ' description leaves String.Empty stored.
        If value <> _Descrizione Then
            _Descrizione = value
        End If
    End Set
    End Property
	Public Property Cliente() As String
	Get
        Return _Cliente
    End Get
    Set(ByVal value As String)
        If value <> _Cliente Then
            _Cliente = value
        End If
    End Set
    End Property

    Public Property OrariValidi() As Generic.List(Of Int32)
        Get
            Return _OrariValidi
        End Get
        Set(ByVal value As Generic.List(Of Int32))
            ' Stores the caller's list reference, so later changes to that list show here.
            _OrariValidi = value
        End Set
	End Property
	Public Property DipendentiValidi() As Generic.List(Of Int32)
		Get
			Return _DipendentiValidi
		End Get
		Set(ByVal value As Generic.List(Of Int32))
			_DipendentiValidi = value
		End Set
	End Property
	Public Property DataInizio() As DateTime
		Get
			Return _DataInizio
		End Get
		Set(ByVal value As DateTime)
			_DataInizio = value
		End Set
	End Property
	Public Property DataFine() As DateTime
		Get
			Return _DataFine
		End Get
		Set(ByVal value As DateTime)
			_DataFine = value
		End Set
	End Property
	Public Property Note() As String
		Get
			Return _Note
		End Get
		Set(ByVal value As String)
			If value <> _Note Then
				_Note = value
			End If
		End Set
	End Property
	''' <summary>
	''' AndAlso binds tighter than OrElse, so equal start and end dates make the order active at any
	''' time of that day, and on every date when both are unset. Example: 1 Mar to 31 Mar checked on
	''' 15 Apr gives False, and comparisons include the time of day.
	''' </summary>
	Public ReadOnly Property IsAttiva(ByVal DataConsiderata As DateTime) As Boolean
		Get
			If (DataInizio = DateTime.MinValue OrElse DataInizio <= DataConsiderata) AndAlso _
				(DataFine = DateTime.MinValue OrElse DataFine >= DataConsiderata) _
			OrElse DataInizio = DataFine AndAlso DataInizio.Date = DataConsiderata.Date Then
				Return True
			Else
				Return False
			End If
		End Get
    End Property

End Class
