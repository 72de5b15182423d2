''' <summary>
''' Holds one standard schedule entry that links a DipendenteCodice and a CommessaCodice to a
''' CodiceOrario, a Giorno value and a duration split into Ore and Minuti. All setters assign
''' without checks or equality guards, and every field starts at 0.
''' </summary>
Public Class OrarioStandardClass

    Private _DipendenteCodice As Integer = 0
    Private _CommessaCodice As Integer = 0

    ''' <summary>
    ''' Declared Double here, while OrarioResiduoClass.OrarioCodice is Integer, so moving a value
    ''' between the two needs a conversion.
    ''' </summary>
    Private _CodiceOrario As Double = 0
    Private _Giorno As Integer = 0
    Private _Ore As Integer = 0
    Private _Minuti As Integer = 0

    Property DipendenteCodice As Integer
        Get
            Return _DipendenteCodice
        End Get
        Set(value As Integer)
            _DipendenteCodice = value
        End Set
    End Property
    Property CommessaCodice As Integer
        Get
            Return _CommessaCodice
        End Get
        Set(value As Integer)
            _CommessaCodice = value
        End Set
    End Property
    Property CodiceOrario As Double
        Get
            Return _CodiceOrario
        End Get
        Set(value As Double)
            _CodiceOrario = value
        End Set
    End Property
    Property Giorno As Integer
        Get
            Return _Giorno
        End Get
        Set(value As Integer)
            _Giorno = value
        End Set
    End Property
    Property Ore As Integer
        Get
            Return _Ore
        End Get
        Set(value As Integer)
            _Ore = value
        End Set
    End Property
    ''' <summary>
    ''' Minutes are not folded into Ore: 90 is stored as 90, not as one hour and 30.
    ''' </summary>
    Property Minuti As Integer
        Get
            Return _Minuti
        End Get
        Set(value As Integer)
            _Minuti = value
        End Set
    End Property

End Class
