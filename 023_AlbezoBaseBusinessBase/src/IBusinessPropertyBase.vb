''' <summary>
''' Base of the business property interfaces: the IBusinessBase members plus the Deleted flag.
''' </summary>
Public Interface IBusinessPropertyBase
    Inherits IBusinessBase

    Property Deleted() As Boolean

End Interface
