''' <summary>
''' Contract of one API object: the members its implementing class maps to it.
''' </summary>
Public Interface IEngFixedFeeItemSplitBillOverrideBase
    Inherits IBusinessPropertyBase

    Property Amount() As Decimal
    Property Customer() As Identity
    Property EngagementFixedFee() As Identity
    Property MainContact() As Identity
    Property MainEngagement() As Identity
    Property ParentFixedFee() As Identity
    Property Percentage() As Decimal
    Property SplitByAmount() As Boolean
    Property SplitEngagementId() As String

End Interface
