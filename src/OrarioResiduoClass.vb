''' <summary>
''' Holds a remaining schedule amount between DataDa and DataA for one OrarioCodice, expressed as a
''' Double Giorni plus whole Ore and Minuti. The date and code setters assign directly, while the
''' amount setters skip equal values; nothing checks that DataDa is not after DataA.
''' </summary>
Public Class OrarioResiduoClass

    Private _DataDa As Date = Nothing
    Private _DataA As Date = Nothing
    Private _OrarioCodice As Integer = 0
    ''' <summary>
    ''' Without an initializer this still starts at 0; as a Double it can hold fractional values
    ''' such as 0.5.
    ''' </summary>
    Private _Giorni As Double
    Private _Ore As Integer = 0
    Private _Minuti As Integer = 0

    Property DataDa As Date
        Get
            Return _DataDa
        End Get
        Set(value As Date)
            _DataDa = value
        End Set
    End Property
    Property DataA As Date
        Get
            Return _DataA
        End Get
        Set(value As Date)
            _DataA = value
        End Set
    End Property
    Property OrarioCodice As Integer
        Get
            Return _OrarioCodice
        End Get
        Set(value As Integer)
            _OrarioCodice = value
        End Set
    End Property
    Property Giorni As Double
        Get
            Return _Giorni
        End Get
        Set(value As Double)
            If value = _Giorni Then Exit Property
            _Giorni = value
        End Set
    End Property
    Property Ore As Integer
        Get
            Return _Ore
        End Get
        Set(value As Integer)
            If value = _Ore Then Exit Property
            _Ore = value
        End Set
    End Property
    Property Minuti As Integer
        Get
            Return _Minuti
        End Get
        Set(value As Integer)
            If value = _Minuti Then Exit Property
            _Minuti = value
        End Set
    End Property

End Class
