' Declares one split-billing override for a project: the split engagement id, the project,
' customer, main contact and main engagement, and a Decimal percentage.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IProjectSplitBillOverrideBase
    Inherits IBusinessPropertyBase

    Property SplitEngagementId() As String
    Property Project() As Identity
    Property Customer() As Identity
    Property MainContact() As Identity
    Property MainEngagement() As Identity
    Property Percentage() As Decimal

End Interface
