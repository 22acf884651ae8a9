' Declares a time entry's properties and the operations callers run on it. Because it inherits
' IBusinessPropertyBase and ITimeEngagementItem, implementers expose those members too. Alongside
' the hours, dates and references, it defines add, update, delete and XML-based create, read and
' update calls. It also defines DataSet list and lookup queries, plus submit and approve/reject
' calls over a resource, task and date range.
#Region " Namespaces "

Imports System

#End Region

Public Interface ITimeBase
    Inherits IBusinessPropertyBase
    Inherits ITimeEngagementItem

    Property TimeId() As String
    Property Billable() As Boolean
    Property Customer() As Identity
    Property Engagement() As Identity
    Property Project() As Identity
    Property Editable() As Boolean
    Property Task() As Identity
    Property Resource() As Identity
    Property StartTime() As DateTime
    Property TimeDate() As DateTime
    Property RegularHours() As Decimal
    Property OvertimeHours() As Decimal
    Property Description() As String
    Property BookedByResource() As Identity
    Property WorkLocationGroup() As Identity
    Property WorkLocation() As Identity
    Property WorkCodeCategory() As Identity
    Property WorkCode() As Identity
    Property AdjustmentStatus() As Boolean
    Property AdjustmentTimeStatus() As String
    Property AdjustmentTimeParent() As String
    Property AdjustedRegularHours() As Decimal
    Property AdjustedOvertimeHours() As Decimal

    Property TimeCode1 As Identity
    Property TimeCode2 As Identity
    Property TimeCode3 As Identity

    ''' <summary>
    ''' Time Entry history comments.
    ''' </summary>
    Property HistoryComments() As String
    Property ByPassLagDayCheck() As Boolean
    Property FedAudit() As Boolean
    Property Comments() As String

    ''' <summary>
    ''' sId is ByRef, so an implementation can hand a value back to the caller through it, besides
    ''' the Integer result.
    ''' </summary>
    Function Add(Optional ByRef sId As String = "") As Integer
    Function ApproveRejectTimes(sResourceId As String, sTaskId As String, daStartDate As Date, daEndDate As Date, bAction As Boolean, Optional sReason As String = "") As Integer
    ''' <summary>
    ''' Like Add, CreateByXML takes sId ByRef, while UpdateByXML takes it ByVal, so only the first
    ''' two can pass a value back.
    ''' </summary>
    Function CreateByXML(sXML As String, Optional ByRef sId As String = "") As Integer
    Function Delete(Optional ByVal sId As String = "") As Integer
    Function Exists(Optional ByVal sId As String = "") As Boolean
    Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sTimeId As String = "") As String
    Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet
    ''' <summary>
    ''' Each lookup is scoped by resource and task. The work code and work location queries also
    ''' need a category or group id, such as one taken from the matching category or group query.
    ''' </summary>
    Function GetWorkCodeCategories(sResourceId As String, sTaskId As String, Optional sSearchString As String = "") As DataSet
    Function GetWorkCodes(sResourceId As String, sTaskId As String, sWorkCodeCategoryId As String, Optional sSearchString As String = "") As DataSet
    Function GetWorkLocationGroups(sResourceId As String, sTaskId As String, Optional sSearchString As String = "") As DataSet
    Function GetWorkLocations(sResourceId As String, sTaskId As String, sWorkLocationGroupId As String, Optional sSearchString As String = "") As DataSet
    Function GetXMLStructure() As String
    Function SubmitTimes(sResourceId As String, sTaskId As String, daStartDate As Date, daEndDate As Date) As Integer
    Function UpdateByXML(sXML As String, Optional sId As String = "") As Integer
    Function Update() As Integer

End Interface
