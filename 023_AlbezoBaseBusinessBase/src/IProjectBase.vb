' Declares the contract for a project record. It covers identity and its engagement and customer,
' baseline and planned dates and hours, budgets, status schedule, ordering, currency and value,
' contacts and approvers, and a set of Boolean permissions for co-managers and summary managers.
' The functions read baseline history, find a project id by user-defined field text, list
' user-defined code options and save a baseline, which return DataSet, String and Integer results
' respectively.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

Public Interface IProjectBase
    Inherits IBusinessPropertyBase

    Property ProjectId() As String
    Property Name() As String
    Property AlternateName() As String
    Property Description() As String
    Property Customer() As Identity
    Property Engagement() As Identity
    Property UserDefinedProjectId() As String
    Property Billable() As Boolean
    ''' <summary>
    ''' The member name is spelled AllowExpenseOveride, and implementers must match that exact
    ''' spelling.
    ''' </summary>
    Property AllowExpenseOveride() As Boolean
    Property ProjectPriority() As Double
    Property ProjectType() As String
    Property ProjectStatus() As String
    Property BaselineStart() As Date
    Property BaselineFinish() As Date
    Property BaseLineHours() As Double
    Property PlannedStart() As Date
    Property PlannedFinish() As Date
    Property PlannedHours() As Double
    Property LabourBudget() As Decimal
    Property ExpenseBudget() As Decimal
    Property OtherExpenseBudget() As Decimal
    Property FirstStatus() As Date
    ''' <summary>
    ''' StatusFrequency is an Int16, so it holds -32768 to 32767, while SubProjectOrder is an Int32.
    ''' </summary>
    Property StatusFrequency() As Int16
    Property SubProjectOrder() As Int32
    ''' <summary>
    ''' Nullable, so a project can have no value here at all rather than a zero.
    ''' </summary>
    Property MSP_ProjectId() As System.Nullable(Of Int32)
    Property CPProjectType() As Identity
    Property Currency() As String
    Property ProjectValue() As Decimal
    Property ProposedPhase() As String
    Property AvailToGuest() As Boolean
    Property AllowTransfer() As Boolean
    Property ProjectManager() As Identity
    Property ProjectContact() As Identity
    Property BillingContact() As Identity
    Property WorkPerformedFor() As Identity
    Property SecondLevelApproval() As Boolean
    Property SecondLevelApprover() As Identity
    Property AltSecondLevelApprover() As Identity
    ''' <summary>
    ''' Six Boolean permissions split by role: three for co-managers (assign summary task, add,
    ''' delete) and three for summary managers (edit, add, delete).
    ''' </summary>
    Property CoMgrAssignSumTask() As Boolean
    Property CoMgrAddNewTask() As Boolean
    Property CoMgrDeleteTask() As Boolean
    Property SumMgrEditTask() As Boolean
    Property SumMgrAddNewTask() As Boolean
    Property SumMgrDeleteTask() As Boolean
    Property AllowCreateSubProject() As Boolean
    Property DisplaySubProject() As Boolean
    Property IncludePlannedInRollup() As Boolean
    Property InheritProjectManager() As Boolean
    Property ProjectBillingOfficeId() As String
    Property sxmlUDF() As String
    Property PPWorkspaceId() As String
    Property PPWorkspaceLink() As String

    Function GetBaselineHistory(ByVal sProjectId As String) As DataSet
    Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String
    Function GetUDFCodeOptions(codeName As String, Optional searchString As String = "") As String
    ''' <summary>
    ''' Takes the project id explicitly and returns an Integer; GetBaselineHistory reads back the
    ''' saved baselines for that id.
    ''' </summary>
    Function SaveBaseline(ByVal sProjectId As String) As Integer

End Interface
