Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking
Imports Albezo.Base.BusinessBase.Interfaces

''' <summary>
''' An implementer must satisfy both IBusinessPropertyBase and IWorkCodeLocation.
''' </summary>
Public Interface IRequestTime : Inherits IBusinessPropertyBase, IWorkCodeLocation

    Property RequestTimeId() As String
    Property Request() As Identity
    Property Resource() As Identity
    Property BookedByResource() As Identity
    Property StartTime() As Date
    Property EndTime() As Date
    ''' <summary>
    ''' Regular, overtime and the two adjusted hour values are four independent Doubles. The
    ''' contract derives none from another or from StartTime and EndTime.
    ''' </summary>
    Property RegularHours() As Double
    Property OvertimeHours() As Double
    Property AdjustedRegularHours() As Double
    Property AdjustedOvertimeHours() As Double
    Property TimeCode1() As Identity
    Property TimeCode2() As Identity
    Property TimeCode3() As Identity
    Property AdjustmentTimeParent() As String
    Property AdjustmentStatus() As Boolean
    Property AdjustmentTimeStatus() As String
    Property TimeZone() As Identity


    Property Description() As String
    Property HistoryComments() As String
    Property Customer() As Identity
    Property Engagement() As Identity
    Property FedAudit() As Boolean
    Property Editable() As Boolean
    Property ByPassLagDayCheck() As Boolean

End Interface
