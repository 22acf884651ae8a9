Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

''' <summary>
''' Any implementer must supply every member listed here and also the members of
''' IBusinessPropertyBase and IBusinessUDF, because an interface that inherits two interfaces takes
''' on both contracts.
''' </summary>
Public Interface IExpenseBase
    Inherits IBusinessPropertyBase
    Inherits IBusinessUDF

    Property Customer() As Identity
    Property Engagement() As Identity
    Property Project() As Identity
    Property Resource() As Identity
    Property ExpenseId() As String
    Property Category() As Identity
    Property Description() As String
    Property Billable() As Boolean
    ''' <summary>
    ''' ExpenseDate is a Date, which in Visual Basic is System.DateTime, so it holds a time of day
    ''' as well as a calendar day.
    ''' </summary>
    Property ExpenseDate() As Date
    Property ExpenseType() As Identity
    ''' <summary>
    ''' Quantity, UnitPrice and TaxAmount are Double while ExchangeRate is Decimal. Mixing them
    ''' yields a Double, so 3 × 0.1 gives 0.30000000000000004 unless the values are converted to
    ''' Decimal first.
    ''' </summary>
    Property Quantity() As Double
    Property UnitPrice() As Double
    Property RecoverableTax() As Identity
    Property TaxAmount() As Double
    Property Currency() As Identity
    Property ExchangeRate() As Decimal
    Property Editable() As Boolean
    Property SubmittedForApproval() As Boolean
    Property WorkLocationGroup() As Identity
    Property WorkLocation() As Identity
    Property WorkCodeCategory() As Identity
    Property WorkCode() As Identity
    Property AssociatedTask() As Identity
    Property FixedFee() As Identity
    Property FedAudit() As Boolean
    Property ChangeReason() As String
    Property ReimbursableExpense() As Boolean
    Property sxmlUDF() As String

    ''' <summary>
    ''' sId is passed ByRef, so an implementer can write a value back into the caller's variable. A
    ''' caller that omits the argument passes a temporary and gets nothing back.
    ''' </summary>
    Function CreateByXML(ByVal sXML As String, Optional ByRef sId As String = "") As Integer
    Function GetById(Optional ByVal sId As String = "") As Integer
    Function GetCategories(Optional ByVal sSearchString As String = "") As DataSet
    Function GetUDFCodeOptions(ByVal sCodeName As String, Optional ByVal sSearchString As String = "") As String
    ''' <summary>
    ''' Both parameters are optional, so a bare GetUDF() call asks for the Formatted member of
    ''' CPUDFReturnType.
    ''' </summary>
    Function GetUDF(Optional retOption As Albezo.Base.UIBase.CPUDFReturnType = Albezo.Base.UIBase.CPUDFReturnType.Formatted, Optional actionResourceId As String = "") As String
    ''' <summary>
    ''' sUDF is optional, so the contract allows SaveUDF to be called with no argument at all.
    ''' </summary>
    Function SaveUDF(Optional ByVal sUDF As String = "") As Integer

End Interface
