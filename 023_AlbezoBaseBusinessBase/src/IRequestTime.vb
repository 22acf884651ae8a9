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
    ''' <summary>
    ''' StartTime and EndTime are Date, the same type as the DateTime parameters of GetByRequest,
    ''' GetByRes, Submit and ApproveOrReject, so values pass between them without conversion.
    ''' </summary>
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
    ''' <summary>
    ''' The three time codes are separate Identity properties rather than a collection, so adding a
    ''' fourth means changing this contract and every implementer.
    ''' </summary>
    Property TimeCode1() As Identity
    Property TimeCode2() As Identity
    Property TimeCode3() As Identity
    Property AdjustmentTimeParent() As String
    ''' <summary>
    ''' AdjustmentStatus is a Boolean while AdjustmentTimeStatus is a String, and
    ''' AdjustmentTimeParent is a String rather than an Identity, so these related members take
    ''' different kinds of values.
    ''' </summary>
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

    ''' <summary>
    ''' Add and CreateByXML both take sId ByRef and can return an id through it. UpdateByXML takes
    ''' sId ByVal, so it cannot hand one back.
    ''' </summary>
    Function Add(Optional ByRef sId As String = "") As Integer
    ''' <summary>
    ''' A single Boolean, bAction, chooses between the two outcomes for one resource, request and
    ''' date range. sReason is optional whichever outcome is chosen.
    ''' </summary>
    Function ApproveOrReject(ByVal sResourceId As String, ByVal sRequestId As String, ByVal daStartDate As DateTime, ByVal daEndDate As DateTime, ByVal bAction As Boolean, Optional ByVal sReason As String = "") As Integer
    Function CreateByXML(ByVal sXML As String, Optional ByRef sId As String = "") As Integer
    ''' <summary>
    ''' CreatedOn and UpdatedOn are declared among the methods as read-write Date properties, so the
    ''' contract does not stop callers from setting them.
    ''' </summary>
    Property CreatedOn() As Date
    Function Delete(Optional ByVal sId As String = "") As Integer
    Function Exists(Optional ByVal sId As String = "") As Boolean
    Function GetById(Optional ByVal sId As String = "") As Integer
    Function GetByRequest(ByVal sRequestId As String, ByVal daStartDate As DateTime, ByVal daEndDate As DateTime) As DataSet
    Function GetByRes(ByVal sResourceId As String, ByVal daStartDate As DateTime, ByVal daEndDate As DateTime) As DataSet
    Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sRequestTimeId As String = "") As String
    Function GetIdsWithinPeriod(ByVal daStartDate As DateTime, ByVal daEndDate As DateTime) As DataSet
    ''' <summary>
    ''' iRetRows is a Short here and an Int16 on IRequestBase; these are the same type under two
    ''' names.
    ''' </summary>
    Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet
    Function GetXMLStructure() As String
    ''' <summary>
    ''' Submit selects its records by resource and date range rather than by a single RequestTimeId.
    ''' </summary>
    Function Submit(ByVal sResourceId As String, ByVal daStartDate As DateTime, ByVal daEndDate As DateTime) As Integer
    Function UpdateByXML(ByVal sXML As String, Optional ByVal sId As String = "") As Integer
    Property UpdatedOn() As Date
    Function Update() As Integer

End Interface
