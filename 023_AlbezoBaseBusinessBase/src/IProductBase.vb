' Declares the contract for a product record: identity and category, status, number, open and
' close dates, manager and developers as strings, cost and currency, visibility flags for
' opportunities, engagements and requests, revenue-recognition accounts, workgroup, team and price
' lists, and user-defined fields.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IProductBase
    Inherits IBusinessPropertyBase

    Property ProductCategoryId() As String
    Property ProductId() As String
    Property ProductName() As String
    Property ProductDescription() As String
    Property ProductStatus() As String
    Property ProductNumber() As String
    Property ProductOpenDate() As Date
    Property ProductCloseDate() As Date
    Property ProductManager() As String
    Property ProductDevelopers() As String
    ''' <summary>
    ''' The unit cost is a String, not a Decimal, so numeric use needs parsing.
    ''' </summary>
    Property ProductUnitCost() As String
    Property ProductFixedUnitCost() As Boolean
    Property ProductCurrency() As String
    Property ShowOnOpp() As Boolean
    Property ShowOnEng() As Boolean
    Property ShowOnReq() As Boolean
    Property ProductDetailDescription() As String
    Property ConvertOnCurrChg() As Boolean
    Property CR_RevRec_GL() As String
    Property DR_RevRec_GL() As String
    Property WorkgroupId() As String
    ''' <summary>
    ''' arrTeam and arrPrice are untyped ArrayLists, so elements come back as Object and must be
    ''' cast by the caller.
    ''' </summary>
    Property arrTeam() As ArrayList
    Property arrPrice() As ArrayList 'PST020
    Property AvailToGuest() As Boolean
    Property sxmlUDF() As String

End Interface
