''' <summary>
''' Builds lookup lists of the twelve months, the half-hour times of a day and the hiring types,
''' returning a new List of GenericListClass on every call. Month and hiring-type texts come from
''' ConfigurazioniSoftware.DescrizioniInLingua, so that property must be assigned before LoadMesi or
''' LoadDipendentiTipiAssunzione runs, otherwise reading it throws a NullReferenceException; LoadOre
''' does not use it. GenericListClass is the shared item type, carrying a numeric ID, a text Key and
''' a display Descrizione.
''' </summary>
Public Class GlobalCollections

    Private _ConfigurazioniSoftware As ConfigurazioniSoftware

    Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property

    ''' <summary>
    ''' IDs run from 1 to 12, and item n takes its text from index n + 84, so 85 through 96; Key is
    ''' left unset.
    ''' </summary>
    Function LoadMesi() As List(Of GenericListClass)
        Dim Lista As New List(Of GenericListClass)
        Dim Item As GenericListClass = Nothing
        Item = New GenericListClass
        Item.ID = 1
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(85)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 2
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(86)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 3
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(87)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 4
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(88)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 5
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(89)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 6
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(90)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 7
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(91)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 8
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(92)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 9
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(93)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 10
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(94)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 11
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(95)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = 12
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(96)
        Lista.Add(Item)

        Return Lista
    End Function
    ''' <summary>
    ''' Produces 48 items from 00:00 to 23:30; ID stays 0 and Descrizione repeats Key.
    ''' </summary>
    Function LoadOre() As List(Of GenericListClass)
        Dim Lista As New List(Of GenericListClass)
        Dim Item As GenericListClass = Nothing
        Dim FormattaStringhe As New FunzioniComuni.FormattaStringhe
        Dim OraCorrente As Double = 0
        ' Steps of 0.5 are exact in binary floating point, so the sum reaches 23.5 exactly and the
        ' last half hour is included.
        Do While OraCorrente <= 23.5
            Item = New GenericListClass
            With Item
                ' Hours come from Floor and minutes from the fractional part times 60, each
                ' prefixed with "0" before Stringa_Destra with length 2: for 9.5 the inputs are
                ' "09" and "030", and for 0 they are "00" and "00".
                .Key = FormattaStringhe.Stringa_Destra("0" & Math.Floor(OraCorrente).ToString, 2) & ":" & FormattaStringhe.Stringa_Destra("0" & ((OraCorrente - Math.Floor(OraCorrente)) * 60).ToString, 2)
                .Descrizione = .Key
            End With
            Lista.Add(Item)
            OraCorrente = OraCorrente + 0.5
        Loop

        Return Lista
    End Function

    ''' <summary>
    ''' Four items in a fixed order; IDs come from the DipendenteTipoAssunzione values and texts
    ''' from indices 824 to 827, with Key unset.
    ''' </summary>
    Function LoadDipendentiTipiAssunzione() As List(Of GenericListClass)
        Dim Lista As New List(Of GenericListClass)
        Dim Item As GenericListClass = Nothing
        Item = New GenericListClass
        Item.ID = DipendenteTipoAssunzione.Indeterminato
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(824)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = DipendenteTipoAssunzione.ProgettoDeterminato
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(825)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = DipendenteTipoAssunzione.StagionaleDeterminato
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(826)
        Lista.Add(Item)
        Item = New GenericListClass
        Item.ID = DipendenteTipoAssunzione.Determinato
        Item.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(827)
        Lista.Add(Item)
        Return Lista
    End Function


End Class

''' <summary>
''' Key and Descrizione have no initializer, so unlike the data classes they start as Nothing, and
''' ID starts at 0.
''' </summary>
Public Class GenericListClass

    Private _ID As Integer
    Private _Key As String
    Private _Descrizione As String

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            If Value = _ID Then Exit Property
            _ID = Value
        End Set
    End Property

    Public Property Key() As String
        Get
            Return _Key
        End Get
        Set(ByVal Value As String)
            ' VB's = treats Nothing and an empty string as equal, so assigning "" to a Key that is
            ' still Nothing is skipped and Key stays Nothing.
            If Value = _Key Then Exit Property
            _Key = Value
        End Set
    End Property

    Public Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal Value As String)
            If Value = _Descrizione Then Exit Property
            _Descrizione = Value
        End Set
    End Property

End Class
