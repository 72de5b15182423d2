Imports System.Windows.Forms

''' <summary>
''' Groups the application's fixed settings into one object. Each group is created once per
''' ConstantsClass instance, and every read of its property returns that same instance.
''' StandardDescriptions is a public read-only field rather than a property, but it behaves the
''' same way.
''' </summary>
Public Class ConstantsClass

  Private _Application As New ApplicationClass
  Private _Site As New SiteClass
  Private _Messages As New MessagesClass
  Private _Key As New KeyClass
  Public ReadOnly StandardDescriptions As New StandardDescriptionsClass
  Private _Screen As New ScreenClass()

  ReadOnly Property Application As ApplicationClass
    Get
      Return _Application
    End Get
  End Property

  ReadOnly Property Site As SiteClass
    Get
      Return _Site
    End Get
  End Property

  ReadOnly Property Messages As MessagesClass
    Get
      Return _Messages
    End Get
  End Property

  ReadOnly Property Key As KeyClass
    Get
      Return _Key
    End Get
  End Property

  ReadOnly Property Screen As ScreenClass
    Get
      Return _Screen
    End Get
  End Property

End Class

''' <summary>
''' Holds the identifying values and trial length of the application. Every value is hard-coded in
''' its getter, so nothing here can be changed at run time.
''' </summary>
Public Class ApplicationClass

  ''' <summary>
  ''' Trial length in days.
  ''' </summary>
  ReadOnly Property GiorniValiditaTrial As Integer
    Get
      Return 30
    End Get
  End Property

  ReadOnly Property NomeSoftware As String
    Get
      Return "flin4time"
    End Get
  End Property

  ReadOnly Property Versione As String
    Get
      Return "2007-2023"
    End Get
  End Property

  ReadOnly Property Release As String
    Get
      Return "4.7"
    End Get
  End Property

End Class

Public Class SiteClass

  ReadOnly Property WebUrl As String
    Get
      Return "www.timesheet-vendor.example"
    End Get
  End Property

  ReadOnly Property WebSupport As String
    Get
      Return "support@timesheet-vendor.example"
    End Get
  End Property

  ''' <summary>
  ''' Returns a bare folder name with no directory separator, so it must be combined with a base
  ''' path before it is used as a location.
  ''' </summary>
  ReadOnly Property ArchiviPath As String
    Get
      Return "flin4time"
    End Get
  End Property


End Class

''' <summary>
''' Returns integer message codes rather than message text. The numbers are kept exactly as they
''' are, because callers compare against them or look them up.
''' </summary>
Public Class MessagesClass

  ReadOnly Property Attenzione As Integer
    Get
      Return 101
    End Get
  End Property

  ReadOnly Property EliminaRigaGrid As Integer
    Get
      Return 152
    End Get
  End Property

  ReadOnly Property Connessione As Integer
    Get
      Return 102
    End Get
  End Property

End Class

''' <summary>
''' Like MessagesClass, these are integer codes for standard captions, not the captions
''' themselves.
''' </summary>
Public Class StandardDescriptionsClass

  ReadOnly Property Versione As Integer
    Get
      Return 1
    End Get
  End Property

  ReadOnly Property OK As Integer
    Get
      Return 17
    End Get
  End Property

  ReadOnly Property Annulla As Integer
    Get
      Return 9
    End Get
  End Property

  ReadOnly Property Elaborazione As Integer
    Get
      Return 844
    End Get
  End Property

  Public ReadOnly Property Trova As Integer
    Get
      Return 47
    End Get
  End Property
  Public ReadOnly Property Primo As Integer
    Get
      Return 43
    End Get
  End Property

  Public ReadOnly Property Precedente As Integer
    Get
      Return 44
    End Get
  End Property

  Public ReadOnly Property Successivo As Integer
    Get
      Return 45
    End Get
  End Property

  Public ReadOnly Property Ultimo As Integer
    Get
      Return 46
    End Get
  End Property

  Public ReadOnly Property Excel As Integer
    Get
      Return 749
    End Get
  End Property

  Public ReadOnly Property ExportExcelForm As Integer
    Get
      Return 750
    End Get
  End Property

End Class

''' <summary>
''' Binds editing actions to function keys of the Windows Forms Keys enumeration. The values carry
''' no modifier flags, so a comparison against KeyData matches only when no Shift, Ctrl or Alt key
''' is held.
''' </summary>
Public Class KeyClass

  ReadOnly Property Help As Keys
    Get
      Return Keys.F1
    End Get
  End Property

  ReadOnly Property Ricerca As Keys
    Get
      Return Keys.F3
    End Get
  End Property

  ReadOnly Property Nuovo As Keys
    Get
      Return Keys.F4
    End Get
  End Property

  ReadOnly Property Salva As Keys
    Get
      Return Keys.F5
    End Get
  End Property

  ReadOnly Property Abbandona As Keys
    Get
      Return Keys.F8
    End Get
  End Property

  ReadOnly Property Elimina As Keys
    Get
      Return Keys.F9
    End Get
  End Property

End Class

''' <summary>
''' Scale factors that stretch a layout designed for 1024×768 to the primary screen. They are
''' recomputed from My.Computer.Screen on every read, so a change of resolution shows up at once.
''' </summary>
Public Class ScreenClass

  ReadOnly Property Width_FattoreMoltiplicativo As Double
    Get
      ' For example, a 1920-pixel-wide screen gives 1920 / 1024 = 1.875. The division is
      ' floating-point because the property is typed Double.
      Return My.Computer.Screen.Bounds.Width / 1024
    End Get
  End Property

  ReadOnly Property Height_FattoreMoltiplicativo As Double
    Get
      ' For example, a 1080-pixel-high screen gives 1080 / 768 = 1.40625.
      Return My.Computer.Screen.Bounds.Height / 768
    End Get
  End Property

End Class
