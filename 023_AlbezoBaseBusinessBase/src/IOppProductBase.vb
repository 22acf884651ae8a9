' Declares one product line on an opportunity. Qty is a Double, while price, adjusted price, cost
' and discount are Decimal, so mixed arithmetic between them needs an explicit conversion.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IOppProductBase
    Inherits IBusinessPropertyBase

    Property OpportunityDetailId() As [String]
    Property Product() As Identity
    Property DetailDate() As Date
    Property Qty() As Double
    Property Price() As Decimal
    Property AdjustedPrice() As Decimal
    Property Cost() As Decimal
    Property Discount() As Decimal
    Property Capital() As Boolean
    Property Comments() As String
    Property Action() As CPObjectAction

End Interface
