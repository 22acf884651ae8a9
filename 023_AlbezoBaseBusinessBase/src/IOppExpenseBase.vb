' Declares the fields of one expense line on an opportunity: category and type references, date,
' quantity, unit cost, multiplier, billable and capital flags, comments, and a CPObjectAction that
' tells the implementation what to do with the line.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

Public Interface IOppExpenseBase
    Inherits IBusinessPropertyBase

    Property OpportunityExpenseId() As [String]
    Property Category() As Identity
    Property ExpenseType() As Identity
    Property ExpenseDate() As Date
    Property Quantity() As Decimal
    Property UnitCost() As Decimal
    Property Billable() As Boolean
    Property ExpenseMultiplier() As Decimal
    Property Capital() As Boolean
    Property Comments() As String
    Property Action() As CPObjectAction

End Interface
