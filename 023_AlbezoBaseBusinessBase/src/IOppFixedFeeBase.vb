' Declares one fixed-fee line on an opportunity: id, date, description, amount, comments, capital
' flag, and a CPObjectAction that marks how the line should be handled.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

Public Interface IOppFixedFeeBase
    Inherits IBusinessPropertyBase

    Property OpportunityFixedFeeId() As String
    Property FixedFeeDate() As Date
    Property Description() As String
    Property FixedFeeAmount() As Decimal
    Property Comments() As String
    Property Capital() As Boolean
    Property Action() As CPObjectAction

End Interface
