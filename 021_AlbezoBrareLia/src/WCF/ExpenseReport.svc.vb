' Publishes expense-report reads and the batch marker over WCF by passing each call to one
' Albezo.BrareLia.ExpenseReport field. GetExpenseReports takes a batched flag, and
' MarkExpenseReportAsBatched changes that state for a single report id. The inner object decides
' what the flag selects and what marking changes.
Imports System.ServiceModel
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

Namespace WCF
''' <summary>
''' WCF endpoint for expense reports. Each operation forwards unchanged to one
''' Albezo.BrareLia.ExpenseReport held for the life of this instance.
''' </summary>
Public Class ExpenseReport
    Implements IExpenseReport

    ''' <summary>
    ''' Created once with the service instance and never reassigned.
    ''' </summary>
    Private ReadOnly _expenseReport As New Albezo.BrareLia.ExpenseReport

    Public Function GetExpenseReports(bBatched As Boolean) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IExpenseReport.GetExpenseReports
        Return _expenseReport.GetExpenseReports(bBatched)
    End Function
    Public Function GetExpenseReport(expenseReportId As String) As Albezo.BrareLia.ExpenseReport.WSExpenseReport Implements Albezo.BrareLia.WCF.IExpenseReport.GetExpenseReport
        Return _expenseReport.GetExpenseReport(expenseReportId)
    End Function
    Public Function MarkExpenseReportAsBatched(expenseReportId As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IExpenseReport.MarkExpenseReportAsBatched
        Return _expenseReport.MarkExpenseReportAsBatched(expenseReportId)
    End Function
End Class
End Namespace
