' Reads budget expense rows for reporting, each method building a parameterized SQL query whose
' positional parameters are passed with it to the inherited MainExecute, which returns a
' Recordset. GetExpenses returns a revision's own rows plus rows carried forward from earlier
' revisions of the same budget, and GetRevisionExpenses returns rows of one revision number or
' rows copied to it. Both pick one of two query shapes from bExcludedFromBudget: one drops rows
' whose item type is flagged excluded, the other keeps them and returns the flag as a column. An
' empty budget id or any error yields Nothing, and errors are also logged.
Option Strict Off
Option Explicit On

Imports ADODB

Namespace Budget
''' <summary>
''' The ProgId and Guid identify the class to COM clients, and AutoDual publishes its public methods
''' on a dual interface.
''' </summary>
<System.Runtime.InteropServices.ProgId("JalroVio.Expense")>
<System.Runtime.InteropServices.Guid("426d0554-8204-4501-9262-e051cfcda2b7")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Class Expense
    Inherits Executor
    Private Const msOBJECT_NAME As String = "Albezo.Budget.Expense"
    ''' <summary>
    ''' GetExpenses
    ''' </summary>
    ''' <param name="oDBConnection">The ADODB Database Connection</param>
    ''' <param name="sBudgetId">The current budget id</param>
    ''' <param name="sRevisionId">The current revision of the budget</param>
    ''' <param name="sRevisionNum">The current revision number</param>
    ''' <param name="bExcludedFromBudget">added to include budgetItemtype</param>
    ''' <returns>ADODB RecordSet</returns>
    Public Function GetExpenses(ByVal oDBConnection As Object, ByVal sBudgetId As String, Optional ByVal sRevisionId As String = "", Optional ByVal sRevisionNum As Integer = 0, Optional bExcludedFromBudget As Boolean = False) As Recordset
        Dim lrsReturn As Recordset
        Dim lstrSQL As String = String.Empty
        Dim lavPars(3) As Object
        Dim liRevisionNum As Short = 0
        On Error GoTo ErrHandler
        ' The Integer is narrowed to Short here, before the empty-id check, so a revision number
        ' outside the Short range raises an overflow that goes to ErrHandler.
        liRevisionNum = sRevisionNum
        ' Only a zero-length id skips the query; an id made of spaces is still sent to the
        ' database.
        If Len(sBudgetId) = 0 Then
            GetExpenses = Nothing
            Exit Function
        End If
        ' ADO binds the ? markers by position, so the order must stay revision id, revision
        ' number, budget id, revision number. The number is bound twice, for RevisionNum < ? and
        ' for CopyTo > ?. For revision 3, a row from revision 1 with CopyTo 5 or null is returned,
        ' but one with CopyTo 2 is not.
        lavPars(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sRevisionId}
        lavPars(1) = New Object() {"P2", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, liRevisionNum}
        lavPars(2) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
        lavPars(3) = New Object() {"P4", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, liRevisionNum}
        ' Rows with B.deleted = 0 are kept, and the NOT EXISTS drops rows whose item type has
        ' ExcludedFromBudget = 1. ISNULL turns a null flag into 0, so those rows stay. The
        ' parentheses make this filter apply to both halves of the revision OR.
        If bExcludedFromBudget Then
            lstrSQL = " SELECT B.*, RH.RevisionDate, RH.RevisionNum , " & _
          " ET.Description AS Type, EC.Name AS Category" & _
          " FROM  BudgetExpenses B  WITH (NOLOCK) INNER JOIN " & _
          " RevisionHistory RH  WITH (NOLOCK) ON B.BudgetId = RH.BudgetId AND B.RevisionId = RH.RevisionId " & _
          " and b.deleted = 0" & _
          " INNER JOIN " & _
          " ExpenseCategory EC  WITH (NOLOCK) ON B.ExpCategory = EC.Id" & _
          " LEFT OUTER JOIN " & _
          " ExpenseType ET  WITH (NOLOCK) ON B.ExpType = ET.ExpenseTypeId AND EC.Id = ET.CategoryId " & _
          " WHERE NOT EXISTS(SELECT * FROM " & _
          " BudgetItemType BI  WITH (NOLOCK) WHERE BI.code =B.BudgetItemType " & _
          " AND BI.Deleted = 0 and ISNULL(BI.ExcludedFromBudget,0)=1) and " & _
          " (B.RevisionId = ? OR " & _
          " B.RevisionId IN (SELECT RevisionID FROM RevisionHistory  WITH (NOLOCK) WHERE  " & _
          " RevisionNum < ? AND BudgetID = ? AND  " & _
          " (B.CopyTo > ? OR B.CopyTo IS NULL)))  ORDER BY RH.RevisionNum, B.BudgetExpensesDate "
        Else
            ' This shape applies no deleted filter. The LEFT JOINs keep rows that have no item
            ' type or fixed fee, which then show nulls, except DeliverableAmount, which ISNULL
            ' turns into 0.
            lstrSQL = " SELECT B.*, RH.RevisionDate, RH.RevisionNum , " & _
        " RH.Commited, ET.Description AS Type, EC.Name AS Category, BI.ExcludedFromBudget, " & _
        " BF.DeliverableName , " & _
        " ISNULL(BF.DeliverableAmount, 0) AS DeliverableAmount, " & _
        " BF.BudgetFixedFeeDate AS FFDate " & _
        " FROM  BudgetExpenses B  WITH (NOLOCK) INNER JOIN " & _
        " RevisionHistory RH  WITH (NOLOCK) ON B.BudgetId = RH.BudgetId AND B.RevisionId = RH.RevisionId INNER JOIN " & _
        " ExpenseCategory EC  WITH (NOLOCK) ON B.ExpCategory = EC.Id" & _
        " LEFT OUTER JOIN " & _
        " ExpenseType ET  WITH (NOLOCK) ON B.ExpType = ET.ExpenseTypeId AND EC.Id = ET.CategoryId " & _
        " LEFT OUTER JOIN BudgetItemType BI  WITH (NOLOCK) ON BI.code =B.BudgetItemType " & _
        " AND BI.Deleted = 0 " & _
        " LEFT OUTER JOIN " & _
        " BudgetFixedFee BF  WITH (NOLOCK) ON B.BudgetFixedFeeID = BF.BudgetFixedFeeId  WHERE B.RevisionId = ? OR " & _
        " B.RevisionId IN (SELECT RevisionID FROM RevisionHistory  WITH (NOLOCK) WHERE  " & _
        " RevisionNum < ? AND BudgetID = ? AND  " & _
        " (B.CopyTo > ? OR B.CopyTo IS NULL))  ORDER BY RH.RevisionNum, B.BudgetExpensesDate "
        End If
        ' The parameter array is wrapped in a one-element Object array, the same shape every
        ' MainExecute call in these classes passes.
        GetExpenses = MainExecute(oDBConnection, msConnectionString, True, lstrSQL, New Object() {lavPars})

        Exit Function
ErrHandler:
        ' The function result is never assigned on this path, so the caller receives Nothing after
        ' the error is logged.
        RaiseErrorToEventLog(True)
    End Function
    ''' <summary>
    ''' GetRevisionExpenses
    ''' </summary>
    ''' <param name="oDBConnection">ADODB Database Connection</param>
    ''' <param name="sBudgetId">The Budget Id</param>
    ''' <param name="iRevisionNum">The current revision number</param>
    ''' <param name="bExcludedFromBudget">To include budgetItemtype</param>
    '''  <returns>ADODB RecordSet</returns>
    Public Function GetRevisionExpenses(ByVal oDBConnection As Object, ByVal sBudgetId As String, ByVal iRevisionNum As Short, Optional bExcludedFromBudget As Boolean = False) As Recordset
        Dim lrsReturn As Recordset
        Dim lstrSQL As String = String.Empty
        Dim lavPars(2) As Object

        On Error GoTo ErrHandler
        If Len(sBudgetId) = 0 Then
            GetRevisionExpenses = Nothing
            Exit Function
        End If
        ' The budget id comes first, then the revision number twice, for RevisionNum = ? and
        ' CopyTo = ?. For revision 2 the query returns this budget's rows whose revision is
        ' numbered 2, plus rows from any revision whose CopyTo equals 2.
        lavPars(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
        lavPars(1) = New Object() {"P2", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
        lavPars(2) = New Object() {"P3", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
        ' The filters sit in the inner join's ON clause, so they drop rows just as a WHERE would.
        ' Only this shape adds B.Deleted = 0 and leaves out rows whose item type is flagged
        ' excluded.
        If bExcludedFromBudget Then
            lstrSQL = " SELECT B.*, RH.RevisionDate, RH.RevisionNum, " & _
                  " ET.Description AS Type, EC.Name AS Category  " & _
                  " FROM BudgetExpenses B  WITH (NOLOCK) INNER JOIN " & _
                  " RevisionHistory RH  WITH (NOLOCK) ON B.RevisionId = RH.RevisionId " & _
                  " AND B.BudgetId = ? AND B.Deleted = 0 AND " & _
                  " (RH.RevisionNum = ? OR B.CopyTo = ?) " & _
                  " INNER JOIN " & _
                  " ExpenseCategory EC  WITH (NOLOCK) ON B.ExpCategory = EC.Id" & _
                  " LEFT OUTER JOIN " & _
                  " ExpenseType ET  WITH (NOLOCK) ON B.ExpType = ET.ExpenseTypeId AND EC.Id = ET.CategoryId " & _
                  " WHERE NOT EXISTS(SELECT * FROM " & _
                  " BudgetItemType BI  WITH (NOLOCK) WHERE BI.code =B.BudgetItemType " & _
                  " AND BI.Deleted = 0 and ISNULL(BI.ExcludedFromBudget,0)=1) ORDER BY B.BudgetExpensesDate "
        Else
            ' This shape keeps deleted rows and returns BI.ExcludedFromBudget, which is null when
            ' no live item type matches, so callers can tell excluded rows apart themselves.
            lstrSQL = " SELECT B.*, RH.RevisionDate, RH.RevisionNum, " & _
                " ET.Description AS Type, EC.Name AS Category ,BI.ExcludedFromBudget " & _
                " FROM BudgetExpenses B  WITH (NOLOCK) INNER JOIN " & _
                " RevisionHistory RH  WITH (NOLOCK) ON B.RevisionId = RH.RevisionId " & _
                " AND B.BudgetId = ? AND  " & _
                " (RH.RevisionNum = ? OR B.CopyTo = ?) " & _
                " INNER JOIN " & _
                " ExpenseCategory EC  WITH (NOLOCK) ON B.ExpCategory = EC.Id" & _
                " LEFT OUTER JOIN " & _
                " ExpenseType ET  WITH (NOLOCK) ON B.ExpType = ET.ExpenseTypeId AND EC.Id = ET.CategoryId " & _
                " LEFT OUTER JOIN BudgetItemType BI  WITH (NOLOCK) ON BI.code =B.BudgetItemType " & _
                " AND BI.Deleted = 0 " & _
                " ORDER BY B.BudgetExpensesDate "
        End If
        GetRevisionExpenses = MainExecute(oDBConnection, msConnectionString, True, lstrSQL, New Object() {lavPars})


        Exit Function
ErrHandler:
        ' As in GetExpenses, the result stays unset, so a failure returns Nothing.
        RaiseErrorToEventLog(True)
    End Function
End Class
End Namespace
