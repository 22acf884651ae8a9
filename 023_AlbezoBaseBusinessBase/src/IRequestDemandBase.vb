' Declares one demand entry on a request: request and demand ids, resource or workgroup, function,
' date range, Decimal effort, and flags for soft booking, availability update and timesheet
' display.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IRequestDemandBase
    Inherits IBusinessPropertyBase

    Property RequestDemandId() As String
    Property RequestId() As String
    Property Resource() As Identity
    Property Workgroup() As Identity
    Property RequestNum() As String
    Property RDFunction() As Identity
    Property StartDate() As Date
    Property EndDate() As Date
    Property Effort() As Decimal
    Property Softbooked() As Boolean
    Property UpdateAvailability() As Boolean
    Property ShowOnTimesheet() As Boolean

End Interface
