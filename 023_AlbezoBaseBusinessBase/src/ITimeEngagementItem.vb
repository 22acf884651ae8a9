''' <summary>
''' The customer, engagement, project and task a time entry is booked against.
''' </summary>
Public Interface ITimeEngagementItem
    Property Customer() As Identity
    Property Engagement() As Identity
    Property Project() As Identity
    Property Task() As Identity

End Interface
