#Region " Namespaces "

Imports System

#End Region

Public Interface ITimeBase
    Inherits IBusinessPropertyBase

    Property TimeId() As String
    Property Billable() As Boolean
    Property Customer() As Identity
    Property Engagement() As Identity
    Property Project() As Identity
    Property Editable() As Boolean
    Property Task() As Identity
    Property Resource() As Identity
    ''' <summary>
    ''' StartTime and TimeDate are separate non-nullable DateTime values; an unset one reads as
    ''' DateTime.MinValue.
    ''' </summary>
    Property StartTime() As DateTime
    Property TimeDate() As DateTime
    ''' <summary>
    ''' Time hours are Decimal, so summing entries avoids binary rounding; task and assignment
    ''' hours are Double.
    ''' </summary>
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
    ''' <summary>
    ''' Holds a String, the same type as TimeId.
    ''' </summary>
    Property AdjustmentTimeParent() As String
    ''' <summary>
    ''' Adjusted hours are separate members beside RegularHours and OvertimeHours, so both the
    ''' entered and the adjusted figures can be held at once.
    ''' </summary>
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
End Interface
