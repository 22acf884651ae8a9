''' <summary>
''' Defines the property contract for a task assignment, with no methods. Because it inherits
''' IBusinessPropertyBase and IWorkCodeLocation, implementers must also expose work code and work
''' location references. It groups planned, forecast and baseline dates and hours, lock,
''' soft-booking and override flags, and an sxmlUDF string.
''' </summary>
Public Interface ITaskAssignmentBase
	Inherits IBusinessPropertyBase
	Inherits IWorkCodeLocation

	Property TaskAssignmentId() As String
	Property Task() As Identity
	Property Resource() As Identity
	Property BillingRole() As Identity
	Property Locked() As Boolean
	Property SoftBooked() As Boolean
	Property PlannedStart() As DateTime
	Property PlannedFinish() As DateTime
	Property PlannedHours() As Double

	Property ManagerComment() As String
	Property Functions() As Identity
	Property AllowTALocOverride() As Boolean
	Property AllowTAWorkCodeOverride() As Boolean
	Property StatusNotRequired() As Boolean

	Property ForecastStart() As DateTime
	Property ForecastFinish() As DateTime
       Property RemainingHours() As Double

	Property PercentComplete() As Double

	Property BaselineStart() As DateTime
	Property BaselineFinish() As DateTime
	Property BaselineHours() As Double
	Property BaselineResourceAssigned() As Identity
	Property sxmlUDF() As String

End Interface
