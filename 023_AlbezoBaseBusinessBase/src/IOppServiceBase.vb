' Declares the contract for opportunity service lines and a separate per-fiscal-period breakdown.
' A service line holds a role, resource and function reference together with standard, negotiated,
' resource and role rates, billing-office variants of those rates, dates, estimated time, totals
' and a CPObjectAction. Its functions look up billing offices, roles, currencies, fixed fees,
' resources and the line list, each returning a DataSet, plus an existence check.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IOppServiceBase
    Inherits IBusinessPropertyBase

    Property ServiceId() As String
    Property BillingRole() As Identity
    Property StandardBillingRate() As Decimal
    Property NegotiatedBillingRate() As Decimal
    Property StandardCostRate() As Decimal
    Property NegotiatedCostRate() As Decimal
    Property StartDate() As Date
    Property EndDate() As Date
    Property EstimatedTime() As Double
    Property Comments() As String
    Property OSFunction() As Identity
    Property Resource() As Identity
    Property Cost() As Decimal
    Property ServiceTotal() As Decimal
    Property TotalCost() As Decimal
    Property IsCapital() As Boolean
    Property ResourceCostRate() As Decimal
    Property RoleCostRate() As Decimal
    Property BillingOffice() As Identity
    ''' <summary>
    ''' These billing-office rates and the office currency sit beside the standard rates above, so
    ''' an implementer keeps both sets of values.
    ''' </summary>
    Property BOBillingRate() As Decimal
    Property BORoleCostRate() As Decimal
    Property BOResourceCostRate() As Decimal
    Property BOBillingCurrency() As Identity
    Property Discount() As Decimal
    Property FixedFee() As Identity
    Property IsFixedFee() As Boolean
    ''' <summary>
    ''' The CPObjectAction value tells the implementation what to do with this line when the changes
    ''' are saved.
    ''' </summary>
    Property Action() As CPObjectAction

    Function Exists(Optional ByVal sId As String = "") As Boolean
    Function GetBillingOfficeList(ByVal salesRepId As String, Optional ByVal searchCriteria As String = "") As DataSet
    Function GetBillingRoleList(Optional ByVal billingOfficeId As String = "") As DataSet
    ''' <summary>
    ''' Both arguments are required, so the currency list always depends on a role and an effective
    ''' date.
    ''' </summary>
    Function GetCurrencyByBillingRoleList(ByVal billingRoleId As String, ByVal effectiveDate As Date) As DataSet
    Function GetFixedFeeList(Optional ByVal sOpportunityId As String = "") As DataSet
    ''' <summary>
    ''' iRetRows defaults to -1 when omitted; the opportunity id must always be given.
    ''' </summary>
    Function GetList(ByVal sOpportunityId As String, Optional ByVal iRetRows As Short = -1) As DataSet
    Function GetResourceList(Optional ByVal searchCriteria As String = "") As DataSet

End Interface

''' <summary>
''' This interface does not inherit IBusinessPropertyBase, so it requires only the ten members
''' listed here; its Delete flag is a property, not a method.
''' </summary>
Public Interface IOppServiceFiscalPeriodBase

    Property BillingRate() As Decimal
    Property CostRate() As Decimal
    Property StartDate() As Date
    Property Effort() As Double
    Property BillingAmount() As Decimal
    Property CostAmount() As Decimal
    Property Margin() As Decimal
    Property FPStartDate() As Date
    Property FPEndDate() As Date
    Property Delete() As Boolean

End Interface
