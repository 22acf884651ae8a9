' Declares the contract for an opportunity record. Besides names and Identity references for
' customer, sales rep, contact, type, billing, status, currency, priority, product, campaign and
' cost center, it holds forecast and close values as strings. Outcome is four separate Boolean
' flags plus a competitor reference and a description. GetUDF is the only function, returning the
' user-defined field data as a String.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

Public Interface IOpportunityBase
    Inherits IBusinessPropertyBase

    Property OpportunityId() As String
    Property Name() As String
    Property AlternateName() As String
    Property Customer() As Identity
    Property Description() As String
    Property SalesRep() As Identity
    Property Request() As Identity
    Property PrimaryContact() As Identity
    Property OpportunityType() As Identity
    Property BillingOffice() As Identity
    Property BillingType() As Identity
    Property FPBillingOffice() As Identity
    Property StaffingWorkgroup() As Identity
    Property Status() As Identity
    ''' <summary>
    ''' Probability, revenue forecast and the three close values are declared as String, so callers
    ''' must parse them before comparing or adding.
    ''' </summary>
    Property Probability() As String
    Property IncludeInForecast() As Boolean
    Property RevenueForecast() As String
    Property InitialClose() As String
    Property RevisedClose() As String
    Property ActualClose() As String
    Property AvailableToAll() As Boolean
    ''' <summary>
    ''' The interface does not force exactly one of the four outcome flags to be set; any such rule
    ''' belongs to the implementation.
    ''' </summary>
    Property OutcomeWon() As Boolean
    Property OutcomeLost() As Boolean
    Property OutcomeNoDecision() As Boolean
    Property OutcomeOther() As Boolean
    Property AwardedToCompetitor() As Identity
    Property OutcomeDescription() As [String]
    Property OpportunityCurrency() As Identity
    Property OpportunityPriority() As Identity
    Property Product() As Identity
    Property Campaign() As Identity
    Property CostCenter() As Identity
    Property LockBudget() As Boolean
    Property ByPassWorkflow() As Boolean
    Property sxmlUDF() As [String]

    ''' <summary>
    ''' All three arguments are optional; with none given, the return type defaults to
    ''' CPUDFReturnType_Label.
    ''' </summary>
    Function GetUDF(Optional ByVal UDFOption As Albezo.Base.UIBase.CPUDFReturnType = Albezo.Base.UIBase.CPUDFReturnType.CPUDFReturnType_Label, Optional ByVal sOpportunityId As String = "", Optional ByVal actionResourceId As String = "") As String

End Interface
