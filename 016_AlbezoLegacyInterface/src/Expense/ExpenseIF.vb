Imports System
Imports ADODB
Imports System.EnterpriseServices
Imports AlbeZo.Licensing
Imports System.Runtime.InteropServices

Namespace Expense
	''' <summary>
	''' COM clients create this class through the ProgId CPExpense.Expense; AutoDual exposes its
	''' public methods on a dual class interface for both early- and late-bound callers.
	''' </summary>
	<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("935807af-35b1-4668-9b8f-d1afa3d975d6"), ProgId("CPExpense.Expense")> _
	Public Class Expense : Inherits Executor

		Private Const msOBJECT_NAME As String = "Albezo.Expense.Main"

        ''' <summary>
        ''' Returns 0 when an input is missing or the procedure yields no numeric rate, and -1.0
        ''' when any runtime error occurs, so callers can tell "no rate" from "lookup failed".
        ''' </summary>
        Public Function GetExchangeRate(ByRef oDBConnection As Object, ByVal sResourceId As String, ByVal sCurrency As String, ByVal daDate As Date) As Double

            Dim oParams(3) As Object
            Dim Results As Object = Nothing

            ' From here on, any runtime error, including indexing into an empty Results, jumps to
            ' ERROR_HANDLER instead of propagating to the COM caller.
            On Error GoTo ERROR_HANDLER

            'check for missing values
            If Len(sResourceId) = 0 Or Len(sCurrency) = 0 Or daDate = Date.FromOADate(0) Then
                ' Len treats Nothing as length 0, and the OLE Automation zero date counts as "no
                ' date"; leaving without assigning the result returns the Double default of 0.
                Exit Function
            End If

            'set up params
            oParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
            oParams(1) = New Object() {"ExpenseCurrency", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sCurrency}
            oParams(2) = New Object() {"ExpenseDate", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, daDate}
            oParams(3) = New Object() {"ExchangeRate", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamOutput, 9}

            ' The code then reads Results(n)(1) as the value of the n-th output parameter, in the
            ' order the outputs were declared; here the only output is ExchangeRate, at index 0.
            COMUtils.MainExecuteSPParams(oDBConnection, msConnectionString, True, "COM_FindExchangeRate", Results, New Object() {oParams})

            ' A NULL or otherwise non-numeric rate fails IsNumeric, so the function returns 0
            ' instead of letting CDbl raise an error.
            If IsNumeric(Results(0)(1)) Then
                GetExchangeRate = CDbl(Results(0)(1))
            Else
                Exit Function
            End If
            ' Without this exit, a successful call would fall through into ERROR_HANDLER and
            ' overwrite the rate with -1.
            Exit Function

ERROR_HANDLER:

            ' -1.0 is set before logging, so the result stays -1 no matter what the logging call
            ' does.
            GetExchangeRate = -1.0
            COMUtils.RaiseErrorToEventLog(True)

        End Function


    End Class

    ''' <summary>
    ''' COM-visible wrapper, created through the ProgId CPExpense.ExpenseReport, for queries keyed
    ''' on an expense report id.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("4d9ca865-820d-41e3-809e-f145e1af4089"), ProgId("CPExpense.ExpenseReport")> _
    Public Class ExpenseReport : Inherits Executor

        Private Const msOBJECT_NAME As String = "Albezo.Expense.ExpenseReport"

        ''' <summary>
        ''' Results come back through the two ByRef Object arguments; the Integer return stays 0 on
        ''' success and on missing input, and becomes the logging call's result after an error.
        ''' </summary>
        Public Function GetExpenseTotal(ByRef oDBConnection As Object, ByVal sExpenseReportId As String, ByRef sExpenseReportCurrency As Object, ByRef dExpenseReportTotal As Object) As Integer

            Dim oParams(2) As Object
            Dim Results As Object = Nothing

            On Error GoTo ERROR_HANDLER

            'check for missing values
            If Len(sExpenseReportId) = 0 Then
                Exit Function
            End If

            'set up params
            oParams(0) = New Object() {"ExpenseReportId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sExpenseReportId}
            oParams(1) = New Object() {"ExpenseCurrency", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamOutput, 3}
            ' Unlike the other parameter entries, this one carries extra elements after its empty
            ' value slot, 33 and 2.
            oParams(2) = New Object() {"ExpenseTotal", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamOutput, 33, Nothing, 33, 2}

            COMUtils.MainExecuteSPParams(oDBConnection, msConnectionString, True, "COM_ExpTotByExpReport", Results, New Object() {oParams})

            ' The total is checked before either output is assigned, so a NULL total also leaves
            ' the currency argument untouched.
            If Not IsNumeric(Results(1)(1)) Then Exit Function

            ' The raw field value is passed back without conversion, so the caller receives
            ' whatever numeric type the procedure produced.
            dExpenseReportTotal = Results(1)(1)
            sExpenseReportCurrency = CStr(Results(0)(1))

            Exit Function

ERROR_HANDLER:

            ' The handler's return value replaces the default 0, which signals failure to the
            ' caller.
            GetExpenseTotal = COMUtils.RaiseErrorToEventLog(True)

        End Function

        ''' <summary>
        ''' With no column names the query selects E.*; otherwise each name is bracket-quoted and
        ''' prefixed with the alias E. On error the function returns Nothing.
        ''' </summary>
        Public Function GetExpenseReport(ByVal oDBConnection As Object, ByVal sExpenseReportId As String, ByVal bIncludeDeleted As Boolean, ByVal ParamArray avColumnNames() As Object) As ADODB.Recordset

            Dim oParams(0) As Object
            Dim iIndx As Short
            Dim iFirst As Short
            Dim iLast As Short
            Dim sColumnString As String = String.Empty
            Dim sSQL As String

            On Error GoTo ERROR_HANDLER

            'check for missing values
            If Len(sExpenseReportId) = 0 Then
                Exit Function
            End If

            'get the column names
            iFirst = CShort(LBound(avColumnNames))
            ' A ParamArray called with no extra arguments has LBound 0 and UBound -1, so iLast is
            ' -1 and the column list stays empty; a count above Short range would overflow here
            ' and go to the handler.
            iLast = CShort(UBound(avColumnNames))

            If iLast > -1 Then
                ' The loop stops one before the last name so the final column can be appended
                ' without a trailing comma.
                For iIndx = iFirst To iLast - 1
                    ' Doubling "]" keeps a name inside its brackets; for example, ("Name", "A]B")
                    ' builds "E.[Name], E.[A]]B]".
                    sColumnString = sColumnString + "E.[" + Replace(CStr(avColumnNames(iIndx)), "]", "]]") + "], "
                Next

                sColumnString = sColumnString + "E.[" + Replace(CStr(avColumnNames(UBound(avColumnNames))), "]", "]]") + "]"
            End If

            'set up sql
            If Len(sColumnString) = 0 Then
                sColumnString = "E.*"
            End If

            ' Both variants read with NOLOCK; only the second excludes rows whose Deleted flag is
            ' set.
            If bIncludeDeleted Then
                sSQL = "SELECT " & sColumnString & " FROM ExpenseReport E " & _
                        " WITH (NOLOCK) " & _
                        "WHERE E.ExpenseReportId = ?"
            Else
                sSQL = "SELECT " & sColumnString & " FROM ExpenseReport E " & _
                                " WITH (NOLOCK) " & _
                                "WHERE E.ExpenseReportId = ? AND E.Deleted = 0"
            End If

            'set up params
            oParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sExpenseReportId}

            'execute sql
            Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParams})

' This label is reached only through On Error, because the success path returns above it; the
' function's result is then still Nothing.
ERROR_HANDLER:

            COMUtils.RaiseErrorToEventLog(True)

        End Function

        ''' <summary>
        ''' ErrorValue reports the outcome: 1 for a missing id, 0 when the query runs, -1 after a
        ''' runtime error.
        ''' </summary>
        Public Function GetExpensesOnReport(ByRef oDBConnection As Object, ByVal sExpenseReportId As String, ByRef ErrorValue As Integer) As ADODB.Recordset

            Dim oParams(0) As Object
            Dim sSQL As String

            On Error GoTo ERROR_HANDLER

            'check for missing values
            If Len(sExpenseReportId) = 0 Then
                GetExpensesOnReport = Nothing
                ErrorValue = 1
                Exit Function
            End If

            ' ErrorValue is cleared before the query so a caller reusing a variable does not see a
            ' stale code on success.
            ErrorValue = 0

            ' Inner joins drop any expense whose category, type or project has no matching row;
            ' the remaining rows come back ordered by expense date.
            sSQL = "Select E.*, EC.Name as ECName, ET.Description as ETName, " & _
                    "P.Name as PName from Expense E join ExpenseCategory ec on " & _
                    "EC.Id = E.Categoryid join ExpenseType et on Et.ExpenseTypeId = E.ExpenseType join " & _
                    "Project p on p.ProjectId = E.ProjectId where E.ExpenseReportid = ? " & _
                    "order by E.ExpenseDate"

            'set up params
            oParams(0) = New Object() {"ExpenseReportId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sExpenseReportId}

            Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParams})

ERROR_HANDLER:

            ErrorValue = -1

            COMUtils.RaiseErrorToEventLog(True)

            Exit Function

        End Function

        ''' <summary>
        ''' Follows the same ErrorValue convention as GetExpensesOnReport: 1 for a missing id, 0
        ''' when the query runs, -1 after an error.
        ''' </summary>
        Public Function GetCategoryGLAs(ByRef oDBConnection As Object, ByVal sExpenseReportId As String, ByRef ErrorValue As Integer) As ADODB.Recordset
            Dim oParams(0) As Object
            Dim sSQL As String

            On Error GoTo ERROR_HANDLER

            If Len(sExpenseReportId) = 0 Then
                GetCategoryGLAs = Nothing
                ErrorValue = 1
                Exit Function
            End If

            ErrorValue = 0
            ' For each category total, the CASE picks the billable or the non-billable GL account
            ' from ExpenseGLAs according to ER.Billable; ISNULL turns a missing index or
            ' description into an empty string.
            sSQL = "SELECT ER.Id, " & _
                   "ER.Billable, " & _
                   "ER.Reimbursable, " & _
                   "ER.Total, " & _
                   "GLA.GLACode, " & _
                   "ISNULL(GLA.GLAIndex,'') GLAIndex, " & _
                   "ISNULL(GLA.Description,'') Description " & _
                   "FROM ExpenseReportCategoryTotals ER, GLACodes GLA, ExpenseGLAs EGLA " & _
                   "WHERE ER.ExpenseReportId = ? " & _
                   "AND EGLA.Id = ER.Id " & _
                   "AND EGLA.GlobalWorkgroupId = ER.GlobalWorkgroupId " & _
                   "AND EGLA.WorkgroupId = ER.WorkgroupId " & _
                   "AND GLA.Id = Case when ER.Billable = 1 then EGLA.BillableGLAId else EGLA.NONBillableGLAID end"

            oParams(0) = New Object() {"ExpenseReportId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sExpenseReportId}
            Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParams})
' Reached only on error, since the query result is returned directly on the line above.
ERROR_HANDLER:
            GetCategoryGLAs = Nothing
            ErrorValue = -1
            COMUtils.RaiseErrorToEventLog(True)
            Exit Function

        End Function

    End Class


    ''' <summary>
    ''' COM-visible wrapper, created through the ProgId CPExpense.Resource, for resource lookups.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("2d9d0ced-9256-4682-b840-45409b099c78"), ProgId("CPExpense.Resource")> _
    Public Class Resource : Inherits Executor

        Private Const msOBJECT_NAME As String = "Albezo.Expense.Resource"

        ''' <summary>
        ''' Yields an empty string for a missing id, for a base currency code with no match in
        ''' Currency, and after any error.
        ''' </summary>
        Public Function GetBaseCurrency(ByRef oDBConnection As Object, ByVal sResourceId As String) As String

            Dim sSQL As String
            Dim oParams(0) As Object
            Dim oRS As ADODB.Recordset

            ' Setting the result first means every exit path, including the error handler, returns
            ' an empty string unless a row is found.
            GetBaseCurrency = String.Empty

            On Error GoTo ERROR_HANDLER

            'check for missing values
            If Len(sResourceId) = 0 Then
                GetBaseCurrency = String.Empty
                Exit Function
            End If

            'set up sql

            sSQL = "SELECT R.BaseCurrency FROM Currency C, Resources R WHERE R.BaseCurrency = C.Code AND R.ResourceId = ?"

            'set up params
            oParams(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sResourceId}

            'execute sql
            oRS = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParams})

            ' An empty recordset leaves the preset empty string in place.
            If Not oRS.EOF Then

                ' Concatenating with Nothing turns a NULL field into an empty string rather than
                ' letting CStr fail on it.
                GetBaseCurrency = CStr(oRS.Fields(0).Value & Nothing)

            End If

            oRS.Close()
            oRS = Nothing

            Exit Function

ERROR_HANDLER:

            COMUtils.RaiseErrorToEventLog(True)

            ' oRS is still Nothing if the error happened before the query returned, and Close is
            ' called only on an open recordset, so cleanup itself cannot raise a second error.
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRS.Close()
                End If
                oRS = Nothing
            End If

        End Function

    End Class
End Namespace
