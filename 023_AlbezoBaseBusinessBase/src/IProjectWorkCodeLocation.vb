' Declares project-level location and work-code settings on top of IWorkCodeLocation from the
' imported interfaces namespace, adding all-locations and all-work-codes flags plus two location
' override flags.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking
Imports Albezo.Base.BusinessBase.Interfaces


Public Interface IProjectWorkCodeLocation
    Inherits IWorkCodeLocation
    '*********************************************************
    ' WORK LOCATIONS TAB
    '*********************************************************
    Property AllLocations() As Boolean
    '*********************************************************
    ' WORK CODES TAB
    '*********************************************************
    Property AllWorkCodes() As Boolean
    ''' <summary>
    ''' Both flags are plain Booleans, declared next to AllLocations and AllWorkCodes above.
    ''' </summary>
    Property AllowExpenseLocOverride() As Boolean
    Property AllowNonProjectLocations() As Boolean

End Interface
