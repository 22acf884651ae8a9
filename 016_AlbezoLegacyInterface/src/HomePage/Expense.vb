' Gives COM callers expense figures for a resource: two totals computed in SQL and a recordset
' listing reports or expenses by status. The total methods bind ResourceId as a GUID parameter,
' read one aggregate row, turn a NULL sum into 0 and close the recordset. GetExpenses instead
' builds its SQL text by concatenation, escaping each value through SqlText, and returns the open
' recordset. Errors go to a local handler that sets a fallback result and passes the error to
' COMUtils.RaiseErrorToEventLog.
Option Strict Off
Option Explicit On

Namespace HomePage
    <System.Runtime.InteropServices.Guid("43e27189-0390-4cc4-af13-226d71e3f4fd"), _
     System.Runtime.InteropServices.ComVisible(True), _
     System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
     System.Runtime.InteropServices.ProgId("CPHomePage.Expense")> _
    Public Class Expense
        Inherits Executor

        Const msOBJECT_NAME As String = "Albezo.HomePage.Expense" 'Class name

        ''' <summary>
        ''' Get the Expense Reports with the status "In-correct" (Unsubmitted)
        ''' </summary>
        ''' <param name="ResourceId">ResrouceId (String)</param>
        ''' <return>The total amount of the Expense Reports</return>

        Public Function GetUnSubmittedExpenseReports(ByVal ResourceId As Object) As Object
            Dim vParams As Object
            Dim rsADO As ADODB.Recordset
            Dim sSQL As String
            On Error GoTo ErrHandler

            ' Starting at 0 means both no rows and a NULL sum return 0.
            GetUnSubmittedExpenseReports = 0
            ' Each line's amount is rounded to two places before summing, then cast to real.
            ' Example: two lines of 1 × 0.333 × 1 each round to 0.33 and total 0.66, where the
            ' unrounded sum would be 0.666. Only non-deleted reports with status D count.
            sSQL = "Select Cast(Sum(Round((e.Quantity * e.UnitPrice * e.ExchangeRate),2)) as real) as Total" & _
                " from Expense e  WITH (NOLOCK), ExpenseReport er  WITH (NOLOCK)" & _
                " where  er.ResourceId=? and e.ExpenseReportId=er.ExpenseReportId " & _
                " and er.Deleted=0 and er.ExpenseReportStatusId = 'D'"

            vParams = New Object(0) {}

            vParams(0) = New Object() {"ResourceID", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}

            rsADO = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSQL, vParams)

            If Not rsADO.EOF Then
                ' SUM over no matching rows still yields one row whose Total is NULL, so this
                ' test, not EOF, is what keeps the result at 0.
                If Not IsDBNull(rsADO.Fields.Item("Total").Value) Then
                    GetUnSubmittedExpenseReports = rsADO.Fields.Item("Total").Value
                End If
            End If

            rsADO.Close()
            rsADO.ActiveConnection = Nothing
            rsADO = Nothing
            Exit Function
ErrHandler:
            If Not rsADO Is Nothing Then
                If rsADO.State = ADODB.ObjectStateEnum.adStateOpen Then rsADO.Close()
                rsADO = Nothing
            End If
            GetUnSubmittedExpenseReports = 0
            COMUtils.RaiseErrorToEventLog(True)

        End Function

        ''' <summary>
        ''' Get the Expenses forming the Expense Report
        ''' </summary>
        ''' <param name="ResourceId">ResrouceId (String)</param>
        ''' <return>The total amount of the Expenses</return>

        Public Function GetUnSubmittedExpenses(ByVal ResourceId As Object) As Object
            Dim vParams As Object
            Dim rsADO As ADODB.Recordset
            Dim sSQL As String
            On Error GoTo ErrHandler

            ' Counts only expenses not attached to any report, not submitted and still editable;
            ' the inner join with ExpenseType drops expenses whose type has no matching row.
            ' Unlike GetUnSubmittedExpenseReports, amounts are not rounded.
            sSQL = "SELECT sum(e.ExchangeRate * e.Quantity * e.UnitPrice) as Total FROM Expense E  WITH (NOLOCK), " & _
                " ExpenseType ET  WITH (NOLOCK) WHERE E.SubmittedForApproval = 0 AND E.ResourceId = ? AND E.ExpenseReportId is null" & _
                " AND E.Editable = 1 AND E.ExpenseType = ET.ExpenseTypeId"
            vParams = New Object(0) {}
            vParams(0) = New Object() {"Resourceid", ADODB.DataTypeEnum.adGUID, _
                                       ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}

            rsADO = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSQL, vParams)

            ' Holds the sum as a Double and stays 0 when the aggregate is NULL.
            Dim iUnsumitted As Double = 0
            If Not rsADO.EOF Then
                rsADO.MoveFirst()
                If Not IsDBNull(rsADO.Fields.Item("Total").Value) Then
                    iUnsumitted = rsADO.Fields.Item("Total").Value
                End If
            End If
            GetUnSubmittedExpenses = iUnsumitted

            rsADO.Close()
            rsADO.ActiveConnection = Nothing
            rsADO = Nothing
            Exit Function
ErrHandler:
            If Not rsADO Is Nothing Then
                If rsADO.State = ADODB.ObjectStateEnum.adStateOpen Then rsADO.Close()
                rsADO = Nothing
            End If
            GetUnSubmittedExpenses = 0
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        ''' <summary>
        ''' Gets the expense reports or expenses based on status
        ''' </summary>
        ''' <param name="resourceID">ResourceId</param>
        ''' <param name="expType">Expense Type</param>
        ''' <returns>Recordset of expense reports or expenses</returns>
        Public Function GetExpenses(ByVal ResourceId As Object, ByVal ExpType As Object, Optional ByVal Status As Object = Nothing) As Object
            Dim sSQL As String = String.Empty
            Dim sStatusWhere As String
            On Error GoTo ErrHandler

            ' ExpType selects the query by exact string; any other value leaves sSQL empty when it
            ' is executed.
            Select Case ExpType
                Case "ExpenseReport"
                    '// get expense reports based on status.
                    sStatusWhere = "ExpenseReportStatusId = '" & SqlText(Status) & "'"
                    ' For status R, the single-code filter built above is replaced by a match on
                    ' any of RM, RF or RMT. When Status is omitted, the filter compares against an
                    ' empty code.
                    If Not IsNothing(Status) Then
                        If Status = "R" Then
                            sStatusWhere = "(ExpenseReportStatusId = 'RM' OR ExpenseReportStatusId = 'RF' OR ExpenseReportStatusId = 'RMT')"
                            Status = System.DBNull.Value
                        End If
                    End If
                    ' ResourceId is embedded as quoted text rather than bound, so SqlText's
                    ' doubling of single quotes is what keeps a value such as ab'c from ending the
                    ' literal early.
                    sSQL = "SELECT ExpenseReportId, ExpenseReportNumber FROM ExpenseReport  WITH (NOLOCK)" & _
                        " WHERE ResourceId = '" & SqlText(ResourceId) & "' " & _
                        " AND Deleted = 0 AND " & sStatusWhere & " ORDER BY ExpenseReportNumber"
                Case "Expense"
                    ' Status is compared to the Rejected column as text, and expenses already
                    ' attached to a report are excluded.
                    sSQL = "SELECT ExpenseId FROM Expense  WITH (NOLOCK) WHERE ResourceId = '" & SqlText(ResourceId) & "' AND Rejected = '" & SqlText(Status) & "' AND ExpenseReportId IS NULL "

            End Select

            ' The recordset is returned open and not closed here, so closing it is the caller's
            ' job.
            GetExpenses = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSQL)

            Exit Function
ErrHandler:
            ' Nothing tells the caller that no recordset was produced.
            GetExpenses = Nothing
            COMUtils.RaiseErrorToEventLog(True)
        End Function

        Private Shared Function SqlText(ByVal value As Object) As String
            ' Concatenating with an empty string turns Nothing into empty text before single
            ' quotes are doubled, for example a'b becomes a''b.
            Dim sText As String = "" & value
            Return sText.Replace("'", "''")
        End Function

    End Class

End Namespace
