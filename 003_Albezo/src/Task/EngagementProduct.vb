' Plain data holder for one product record linked to a task by its id, with name, date, amount and
' creator details.
Namespace Task
    Public Class EngagementProduct
        Public Property TaskId() As Guid
        Public Property EngagementProductId() As Guid
        Public Property CreatedBy() As Guid
        Public Property CreatedDate() As DateTime
        Public Property ProductName() As String
        Public Property ProductDate() As DateTime
        Public Property ProductAmount() As Decimal
    End Class
End Namespace
