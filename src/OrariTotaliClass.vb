''' <summary>
''' One time entry: one employee, one job, one time code and one day. Load sets Anno and Mese from
''' the month file the entry was read from.
''' </summary>
Public Class OraClass
    Public Property Dipendente() As Integer
    Public Property Commessa() As Integer = 0
    Public Property Giorno() As Integer = 0
    Public Property Mese() As Integer = 0
    Public Property Anno() As Integer = 0
    Public Property CodiceOrario() As Integer = 0
    Private _Giorni As Double
    ''' <summary>
    ''' The setter stores a value only when it differs, which gives the same result as plain
    ''' assignment. Giorni takes precedence over Ore and Minuti when cost is computed.
    ''' </summary>
    Public Property Giorni() As Double
        Get
            Return _Giorni
        End Get
        Set(value As Double)
            If value <> _Giorni Then
                _Giorni = value
            End If
        End Set
    End Property
    Private _Ore As Integer = 0
    Public Property Ore() As Integer
        Get
            Return _Ore
        End Get
        Set(value As Integer)
            If value <> _Ore Then
                _Ore = value
            End If
        End Set
    End Property
    Private _Minuti As Integer = 0
    Public Property Minuti() As Integer
        Get
            Return _Minuti
        End Get
        Set(value As Integer)
            If value <> _Minuti Then
                _Minuti = value
            End If
        End Set
    End Property
    Private _Note As String = String.Empty
    Public Property Note() As String
        Get
            Return _Note
        End Get
        Set(value As String)
            If value <> _Note Then
                _Note = value
            End If
        End Set
    End Property

End Class

''' <summary>
''' Running total per time code, built by GetTotaliForDipendenteCommessa. Costo and Ricavo stay 0
''' unless cost and revenue were requested.
''' </summary>
Public Class OrariTotaliClass
    Public Property CodiceOrario() As Integer
    Public Property Ore() As Integer = 0
    Public Property Minuti() As Integer = 0
    Public Property Giorni() As Double = 0
    Public Property Costo() As Double = 0
    Public Property Ricavo() As Double = 0
End Class
