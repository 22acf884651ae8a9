' Declares the property contract a task object exposes, on top of IBusinessPropertyBase. It
' carries names, planned, actual and baseline scheduling values, WBS ordering, status flags and
' references to linked records. Only the actual start, finish and hours are read-only; every other
' member can be set by callers holding this interface.
#Region " Namespaces "

Imports System

#End Region

#Region " ITaskBase "
Public Interface ITaskBase
    Inherits IBusinessPropertyBase

#Region " Properties "

    Property TaskId() As String

    Property Name() As String
    Property Description() As String

    Property Project() As Identity
    Property BillingRole() As Identity
    Property Functions() As Identity

    ''' <summary>
    ''' These are read-only through this interface, so callers can only read actual start, finish
    ''' and hours, and setting them is left to the implementing class.
    ''' </summary>
    ReadOnly Property ActualStart() As DateTime
    ReadOnly Property ActualFinish() As DateTime
    ReadOnly Property ActualHours() As Double

    Property PlannedStart() As DateTime
    Property PlannedFinish() As DateTime
    Property PlannedHours() As Double

    Property Billable() As Boolean

    Property BaselineStart() As DateTime
    Property BaselineFinish() As DateTime
    Property BaseLineHours() As Double
    Property BaselineId() As String

    Property AffectUtilization() As Boolean
    Property WBS() As String
    Property WBSOrder() As Integer

    Property OpenTask() As Boolean
    Property Locked() As Boolean
    Property Capital() As Boolean

    Property AllowTALocOverride() As Boolean
    Property AllowTAWorkCodeOverride() As Boolean

    Property Milestone() As Boolean
    Property Completed() As Boolean

    Property Phase() As String
    Property FixedFee() As Boolean

    Property FixedFeeId() As String

    Property MSP_TaskUniqueId() As Integer

    Property UpdateAvailability() As Boolean

    Property ParentTaskId() As String


    Property StatusNotRequired() As Boolean

    Property RequestId() As String

    Property sxmlUDF() As String
    Property ProductReadyToInvoice() As Boolean
    Property PPActivityId() As String
    Property PPActivityLink() As String
    Property IsPPActivityComplete() As Boolean
    ''' <summary>
    ''' This is Nullable, so a task with no completion date can report Nothing instead of a
    ''' placeholder DateTime, and callers must check HasValue before using Value.
    ''' </summary>
    Property PPActivityCompletionDate() As Nullable(Of DateTime)
#End Region

End Interface

#End Region
