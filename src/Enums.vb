''' <summary>
''' Where the employees are kept: CurrentOptions.ConnessioneTipo holds the value. UNDEFINED is what
''' a caller passes to mean "the configured type".
''' </summary>
Public Enum ConnectionTypeClass As Integer
    UNDEFINED = -1
    LocalXml = 0
    SqlServer = 1
End Enum

''' <summary>
''' Outcome of Licenza.ControllaLicenza, kept in CurrentUser.Trial.Validita. The default value is
''' TrialMode, never Licensed.
''' </summary>
Public Enum ControlloTrialResult As Integer
    TrialMode = 0
    Licensed = 1
    Disabled = 2
End Enum

Public Enum DipendenteTipoAssunzione As Integer
    Indeterminato = 0
    ProgettoDeterminato = 1
    StagionaleDeterminato = 2
    Determinato = 3
End Enum

Public Enum RicercaTipoEnum As Integer
    Contiene = 0
End Enum

''' <summary>
''' The pages of the vendor's site that ConfigurazioniSoftware.GetSoftwareRequestsPage opens.
''' </summary>
Public Enum RequestTypeEnum As Integer
    RinnovoAssistenza = 0
End Enum
