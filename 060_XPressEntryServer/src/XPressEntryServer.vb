''' <summary>
''' Windows service-control values. Two flag enums hold access rights for a single service and for
''' the service control manager, and plain enums hold start type, service state, control codes and
''' error severity. Flag members combine with Or, so QueryStatus Or Start gives &amp;H14.
''' </summary>
<Flags()>
Public Enum ServiceAccessRights
    QueryConfig = &H1
    ChangeConfig = &H2
    QueryStatus = &H4
    EnumerateDependants = &H8
    Start = &H10
    [Stop] = &H20
    PauseContinue = &H40
    Interrogate = &H80
    UserDefinedControl = &H100
    Delete = &H10000
    StandardRightsRequired = &HF0000
    ''' <summary>
    ''' Every right ORed together: the low rights make &amp;H1FF, and Delete falls inside
    ''' StandardRightsRequired, so the total is &amp;HF01FF.
    ''' </summary>
    AllAccess = QueryConfig Or ChangeConfig Or QueryStatus Or
         EnumerateDependants Or Start Or [Stop] Or
         PauseContinue Or Interrogate Or UserDefinedControl Or
         Delete Or StandardRightsRequired
End Enum

<Flags()>
Public Enum ScmAccessRights
    Connect = &H1
    CreateService = &H2
    EnumerateService = &H4
    Lock = &H8
    QueryLockStatus = &H10
    ModifyBootConfig = &H20
    StandardRightsRequired = &HF0000
    ''' <summary>
    ''' Connect through ModifyBootConfig make &amp;H3F, and with StandardRightsRequired the total is
    ''' &amp;HF003F.
    ''' </summary>
    AllAccess = Connect Or CreateService Or
         EnumerateService Or Lock Or QueryLockStatus Or
         ModifyBootConfig Or StandardRightsRequired
End Enum

Public Enum ServiceBootFlag
    Start = &H0
    SystemStart = &H1
    AutoStart = &H2
    DemandStart = &H3
    Disabled = &H4
End Enum

Public Enum ServiceState
    Unknown = -1 'The state cannot be (has not been) retrieved.
    NotFound = 0 'The service is not known on the host server.
    Stopped = 1
    StartPending = 2
    StopPending = 3
    Running = 4
    ContinuePending = 5
    PausePending = 6
    Paused = 7
End Enum

Public Enum ServiceControl
    [Stop] = &H1
    Pause = &H2
    [Continue] = &H3
    Interrogate = &H4
    Shutdown = &H5
    ParamChange = &H6
    NetBindAdd = &H7
    NetBindRemove = &H8
    NetBindEnable = &H9
    NetBindDisable = &HA
End Enum

Public Enum ServiceError
    Ignore = &H0
    Normal = &H1
    Severe = &H2
    Critical = &H3
End Enum
