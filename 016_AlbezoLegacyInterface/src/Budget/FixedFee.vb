' Builds read-only SQL Server queries over fixed-fee budget data and returns the inherited
' MainExecute result to COM callers as ADODB recordsets. GetFixedFees gives the fees in effect at
' one revision, GetRevisionFixedFees gives the rows that touch one revision number, and
' GetFixedFeeCost totals hours and costs of the services under one fee. Each method checks its key
' id, fills a positional parameter array, picks a SQL text, and calls MainExecute with the
' inherited msConnectionString. Carry-over between revisions is expressed by CopyTo, a revision
' number compared with the requested one.
Option Explicit On


Imports System.Runtime.InteropServices
Imports ADODB

Namespace Budget
''' <summary>
''' AutoDual exposes the public methods to COM clients, and the Guid and ProgId fix the identity
''' they register under, so changing either breaks existing COM callers.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)>
<Guid("095cc912-35d0-49e7-b446-ec50ff7898ba"), ProgId("CPBudget.FixedFee")> _
Public Class FixedFee
    Inherits Executor
    Private Const msOBJECT_NAME As String = "Albezo.Budget.FixedFee"

''************************************************
' Function name: GetFixedFees
' Purpose:      Returns all the FixedFees information for the specified RevisionId
' Parameters:   oDBConnection <IN> - sql server connection
'               sBudgetId - Budget ID
'               sRevisionId - Revision ID
'               sRevisionNum - Revision number
' Output:       ADODB.Recordset
'************************************************
    Public Function GetFixedFees(ByVal oDBConnection As Object, _
                                  ByVal sBudgetId As String, _
                                  Optional ByVal sRevisionId As String = "", _
                                  Optional ByVal sRevisionNum As Integer = Nothing, _
                                  Optional bExcludedFromBudget As Boolean = False) As ADODB.Recordset

        Dim sSQL As String = String.Empty
        ' Upper bound 3 gives four slots, one per ? mark in either SQL text below; each slot holds
        ' name, ADO type, direction, size and value in the ADODB CreateParameter order.
        Dim oParam(3) As Object
        Dim iRevisionNum As Short = Nothing

        On Error GoTo LocalErrHandler
        ' The optional revision number defaults to 0 and is narrowed to Short for the adInteger
        ' parameters; a value above 32767, such as 40000, overflows here and jumps to
        ' LocalErrHandler.
        iRevisionNum = CType(sRevisionNum, Short)


        ' An empty or Nothing budget id returns Nothing before any query runs, so callers must
        ' handle a Nothing recordset.
        If Len(sBudgetId) = 0 Then Return Nothing


        ' Placeholders bind by position, not by the P names: P1 fills B.RevisionID = ?, P2 fills
        ' RevisionNum < ?, P3 fills BudgetID = ?, and P4 fills B.CopyTo > ?, in both SQL texts, so
        ' reordering entries or ? marks binds wrong values.
        oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sRevisionId}
        oParam(1) = New Object() {"P2", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
        oParam(2) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
        oParam(3) = New Object() {"P4", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}

        ' Both texts return a fee that belongs to the requested revision, or to an earlier
        ' revision of the budget without being copied up to the requested number: for revision
        ' number 3, a fee from revision 1 with CopyTo 5 or NULL is returned, while CopyTo 3 or 2
        ' drops it because the test is strictly greater.
        If bExcludedFromBudget Then
            ' This text keeps only non-deleted fees and adds ExDeliverableAmount, the amount times
            ' one minus the item type's ExcludedFromBudget flag: 1000 with flag 1 gives 0, with
            ' flag 0 or no matching type gives 1000. The WHERE clause passes a fee whose own item
            ' type is non-deleted and not excluded, one with a non-deleted service carrying such a
            ' type, or one whose type equals the literal shown.
            sSQL = "SELECT B.*, RH.RevisionDate, RH.RevisionNum ," _
                    & "isnull(B.DeliverableAmount,0) * (1-isnull(BI.ExcludedFromBudget,0)) as ExDeliverableAmount " _
                    & "FROM BudgetFixedFee B " _
                   & " WITH (NOLOCK) " _
                    & "INNER JOIN RevisionHistory RH " _
                   & " WITH (NOLOCK) " _
                    & "ON B.BudgetId = RH.BudgetId AND B.RevisionID = RH.RevisionID " _
                    & "AND B.Deleted = 0 " _
                    & "AND ((B.RevisionID = ?) OR B.RevisionID in " _
                    & "(Select RevisionID FROM RevisionHistory " _
                   & " WITH (NOLOCK) " _
                    & "WHERE RevisionNum< ? " _
                    & "AND BudgetID = ? AND (B.CopyTo > ? OR B.CopyTo is NULL))) " _
                    & "LEFT OUTER JOIN BudgetItemType BI " _
                   & " WITH (NOLOCK) " _
                    & "ON B.BudgetItemType = BI.code AND BI.Deleted = 0 " _
                    & "WHERE ( B.BudgetItemType = '00000000-0000-0000-0000-000000000000' OR EXISTS" _
                    & "(SELECT * FROM  BudgetItemType BI " _
                   & " WITH (NOLOCK) " _
                    & "WHERE BI.code =B.BudgetItemType " _
                    & "AND BI.Deleted = 0 and ISNULL(BI.ExcludedFromBudget,0)=0 " _
                    & "OR BI.code IN (SELECT S.BudgetItemType FROM BudgetServices S " _
                   & " WITH (NOLOCK)" _
                    & ",BudgetItemType BI " _
                   & " WITH (NOLOCK) " _
                    & "WHERE BI.code =S.BudgetItemType and S.BudgetFixedFeeId =B.BudgetFixedFeeId " _
                    & "and S.Deleted = 0 AND BI.Deleted = 0 " _
                    & "and ISNULL(BI.ExcludedFromBudget,0)=0 " _
                    & "OR S.BudgetItemType = '00000000-0000-0000-0000-000000000000'))) " _
                    & "ORDER BY RevisionNum, BudgetFixedFeeDate"
        Else
            ' This text applies no Deleted test to the fee, so deleted fees come back too; it
            ' returns the raw ExcludedFromBudget, the revision's Commited column, and HasSchedule
            ' and HasMilestone from the two database functions per row. The LEFT join keeps fees
            ' whose item type is missing or deleted, with ExcludedFromBudget then NULL.
            sSQL = "SELECT B.*, RH.RevisionDate, RH.RevisionNum, RH.Commited," _
                    & "BI.ExcludedFromBudget, " _
                    & " dbo.F_FixedFeeHasSchedule(B.FixedFeeId) As HasSchedule," _
                    & " dbo.F_FixedFeeHasMilestone(B.FixedFeeId) As HasMilestone " _
                    & " FROM BudgetFixedFee B " _
                   & " WITH (NOLOCK)" _
                    & "LEFT OUTER JOIN BudgetItemType BI " _
                   & " WITH (NOLOCK) " _
                    & " ON BI.code =B.BudgetItemType " _
                    & " AND BI.Deleted = 0, RevisionHistory RH " _
                   & " WITH (NOLOCK) " _
                    & " Where " _
                    & " B.BudgetId = RH.BudgetId AND " _
                    & " B.RevisionID = RH.RevisionID AND " _
                    & " ((B.RevisionID = ?) OR " _
                    & " B.RevisionID in " _
                    & "(Select RevisionID FROM " _
                    & " RevisionHistory " _
                   & " WITH (NOLOCK) " _
                    & "WHERE RevisionNum< ? " _
                    & " AND BudgetID = ? " _
                   & " AND (B.CopyTo > ? OR B.CopyTo is NULL))) " _
                    & " ORDER BY RevisionNum, BudgetFixedFeeDate"
        End If
        ' oParam travels as the single element of an outer array, and the recordset MainExecute
        ' gives back is returned as is.
        Return MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParam})

' Reached only through On Error; if RaiseErrorToEventLog returns, the function ends without a
' Return and the caller gets Nothing.
LocalErrHandler:
        Call RaiseErrorToEventLog(True)

    End Function

''************************************************
' Function name: GetRevisionFixedFees
' Purpose:      Returns all the FixedFees information for the specified RevisionId
' Parameters:   oDBConnection <IN> - sql server connection
'               sRevisionId - Revision ID
'               iRevisionNum - Revision number
' Output:       ADODB.Recordset
'************************************************
    Public Function GetRevisionFixedFees(ByVal oDBConnection As Object, _
                                   ByVal sBudgetId As String, _
                                   ByVal iRevisionNum As Short, _
                                   Optional bExcludedFromBudget As Boolean = False) As ADODB.Recordset

        Dim sSQL As String = String.Empty
        ' Nine slots for the nine ? marks across the four UNION parts: each part pairs a budget id
        ' with the revision number, and the last part needs the number twice.
        Dim oParam(8) As Object

        On Error GoTo LocalErrHandler
        ' An empty budget id returns Nothing without querying.
        If Len(sBudgetId) = 0 Then Return Nothing
        If Len(iRevisionNum) = 0 Then Return Nothing

        ' P1 and P2 bind the first part's budget and RevisionNum, P3 and P4 the second part's
        ' budget and CopyTo, P5 and P6 the third part's service budget and revision number, and P7
        ' to P9 the fourth part's budget, service CopyTo and fee CopyTo; the same order serves
        ' both texts.
        oParam(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
        oParam(1) = New Object() {"P2", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
        oParam(2) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
        oParam(3) = New Object() {"P4", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
        oParam(4) = New Object() {"P5", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
        oParam(5) = New Object() {"P6", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
        oParam(6) = New Object() {"P7", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
        oParam(7) = New Object() {"P8", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
        oParam(8) = New Object() {"P9", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
        ' Both texts UNION four row sets for revision number N: fees created in N, fees whose
        ' CopyTo equals N, fees of another revision that have services in N, and fees whose
        ' services have CopyTo N while the fee's own CopyTo is NULL or different. The last two
        ' report DeliverableAmount as 0; a 500 fee from revision 2 with a service added in
        ' revision 4 appears, for N = 4, with amount 0 under the service's revision.
        If bExcludedFromBudget Then
            ' Here every part keeps non-deleted fees only and applies the same item-type test as
            ' GetFixedFees, and the first two parts zero the amount of excluded types. Comments
            ' are cast to nvarchar(2048), so longer comments come back truncated.
            sSQL = "SELECT BF.BudgetFixedFeeId, BF.BudgetFixedFeeDate,BF.deleted, BF.DeliverableName, " _
                & " BF.RevisionId, " _
                & "isnull(BF.DeliverableAmount,0) * (1-isnull(BI.ExcludedFromBudget,0)) as DeliverableAmount, " _
                & " CAST(BF.Comments AS nvarchar(2048)) AS Comments, RH.RevisionDate, RH.RevisionNum " _
                & " FROM BudgetFixedFee BF " _
               & " WITH (NOLOCK) " _
                & "INNER JOIN RevisionHistory RH " _
               & " WITH (NOLOCK) " _
                & "ON BF.BudgetID =? " _
                & "AND RH.RevisionNum = ? AND BF.RevisionId = RH.RevisionId " _
                & "AND BF.Deleted = 0 " _
                & "LEFT OUTER JOIN BudgetItemType BI " _
               & " WITH (NOLOCK) " _
                & "ON BF.BudgetItemType = BI.code AND BI.Deleted = 0 " _
                & " WHERE (BF.BudgetItemType = '00000000-0000-0000-0000-000000000000' OR EXISTS" _
                & "(SELECT * FROM  BudgetItemType BI " _
               & " WITH (NOLOCK) " _
                & "WHERE BI.code = BF.BudgetItemType " _
                & " AND BI.Deleted = 0 and ISNULL(BI.ExcludedFromBudget,0)=0 OR  " _
                & " BI.code IN (SELECT S.BudgetItemType FROM BudgetServices S " _
               & " WITH (NOLOCK)" _
                & ",BudgetItemType BI " _
               & " WITH (NOLOCK) " _
                & " WHERE BI.code =S.BudgetItemType and S.BudgetFixedFeeId =BF.BudgetFixedFeeId " _
                & "and S.Deleted = 0 " _
                & " AND BI.Deleted = 0 and  " _
                & " ISNULL(BI.ExcludedFromBudget,0)=0 OR " _
                & "S.BudgetItemType = '00000000-0000-0000-0000-000000000000'))) "

            ' Second part: fees of the budget carried to revision N through CopyTo, reported with
            ' their own revision's date and number.
            sSQL = sSQL & " UNION " _
                    & " SELECT BF.BudgetFixedFeeId, BF.BudgetFixedFeeDate, BF.deleted, BF.DeliverableName , " _
                    & " BF.RevisionId, " _
                    & "isnull(BF.DeliverableAmount,0) * (1-isnull(BI.ExcludedFromBudget,0)) as DeliverableAmount, " _
                    & " CAST(BF.Comments AS nvarchar(2048)) AS Comments, RH.RevisionDate, RH.RevisionNum " _
                    & "  FROM BudgetFixedFee BF " _
                   & " WITH (NOLOCK) " _
                    & "INNER JOIN RevisionHistory RH " _
                   & " WITH (NOLOCK) " _
                    & "ON BF.BudgetID = ? AND BF.CopyTo = ? AND BF.RevisionId=RH.RevisionId " _
                    & "AND BF.Deleted = 0 " _
                    & " LEFT OUTER JOIN BudgetItemType BI " _
                   & " WITH (NOLOCK) " _
                    & "ON BF.BudgetItemType = BI.code AND BI.Deleted = 0 " _
                    & "  WHERE (BF.BudgetItemType = '00000000-0000-0000-0000-000000000000' OR EXISTS" _
                    & "(SELECT * FROM  BudgetItemType BI " _
                   & " WITH (NOLOCK) " _
                    & "WHERE BI.code =BF.BudgetItemType " _
                    & " AND BI.Deleted = 0 " _
                    & " and ISNULL(BI.ExcludedFromBudget,0)=0 OR BI.code IN " _
                    & " (SELECT S.BudgetItemType FROM BudgetServices S " _
                   & " WITH (NOLOCK)" _
                    & ",BudgetItemType BI " _
                   & " WITH (NOLOCK) " _
                    & " WHERE BI.code =S.BudgetItemType and S.BudgetFixedFeeId =BF.BudgetFixedFeeId " _
                    & "and S.Deleted = 0 AND BI.Deleted = 0 " _
                    & "and ISNULL(BI.ExcludedFromBudget,0)=0 OR  S.BudgetItemType = '00000000-0000-0000-0000-000000000000'))) "
            ' Third part: fees reached through a service of revision N; requiring the fee's
            ' revision to differ from the service's keeps a fee created in N from appearing again
            ' here with a 0 amount. RevisionId, date and number come from the service's revision.
            sSQL = sSQL & " UNION " _
                    & " SELECT BF.BudgetFixedFeeId, BF.BudgetFixedFeeDate, BF.deleted, BF.DeliverableName , " _
                    & " BS.RevisionId, 0 AS DeliverableAmount,  " _
                    & " CAST(BF.Comments AS nvarchar(2048)) AS Comments, RHS.RevisionDate, RHS.RevisionNum " _
                    & " FROM BudgetFixedFee BF " _
                   & " WITH (NOLOCK) " _
                    & "INNER JOIN BudgetServices BS " _
                   & " WITH (NOLOCK) " _
                    & "ON BS.BudgetFixedFeeId = BF.BudgetFixedFeeId INNER JOIN RevisionHistory RHS " _
                   & " WITH (NOLOCK) " _
                    & "ON BS.RevisionId=RHS.RevisionId " _
                    & "WHERE EXISTS(SELECT * FROM  BudgetItemType BI " _
                   & " WITH (NOLOCK) " _
                    & "WHERE BI.code =BF.BudgetItemType AND BI.Deleted = 0 " _
                    & "and ISNULL(BI.ExcludedFromBudget,0)=0 " _
                    & " OR BF.BudgetItemType = '00000000-0000-0000-0000-000000000000' OR  " _
                    & " BI.code IN (SELECT S.BudgetItemType FROM BudgetServices S " _
                   & " WITH (NOLOCK)" _
                    & ",BudgetItemType BI " _
                   & " WITH (NOLOCK) " _
                    & " WHERE BI.code =S.BudgetItemType and S.BudgetFixedFeeId =BF.BudgetFixedFeeId " _
                    & "and S.Deleted = 0 " _
                    & " AND BI.Deleted = 0 and  " _
                    & " ISNULL(BI.ExcludedFromBudget,0)=0 OR S.BudgetItemType = '00000000-0000-0000-0000-000000000000')) " _
                    & " AND  BS.BudgetID = ? AND RHS.RevisionNum = ? " _
                    & " AND BF.RevisionId <> BS.RevisionId AND BF.Deleted = 0 "
            ' Fourth part: fees whose services are carried to revision N while the fee is not;
            ' unlike the third part, the revision columns come from the fee's revision. The
            ' trailing ORDER BY sorts the whole union by fee date.
            sSQL = sSQL & " UNION " _
                   & " SELECT BF.BudgetFixedFeeId, BF.BudgetFixedFeeDate, BF.deleted, BF.DeliverableName, " _
                   & " BS.RevisionId, 0 AS DeliverableAmount, " _
                   & " CAST(BF.Comments AS nvarchar(2048)) AS Comments, " _
                   & " RHS.RevisionDate, RHS.RevisionNum " _
                   & " FROM BudgetFixedFee BF " _
                  & " WITH (NOLOCK) " _
                   & "INNER JOIN BudgetServices BS " _
                  & " WITH (NOLOCK) " _
                   & "ON BS.BudgetFixedFeeId = BF.BudgetFixedFeeId INNER JOIN RevisionHistory RHS " _
                  & " WITH (NOLOCK) " _
                   & "ON BF.RevisionId=RHS.RevisionId " _
                   & "WHERE EXISTS(SELECT * FROM  BudgetItemType BI " _
                  & " WITH (NOLOCK) " _
                   & "WHERE BI.code =BF.BudgetItemType  " _
                   & " AND BI.Deleted = 0 and ISNULL(BI.ExcludedFromBudget,0)=0 OR  " _
                   & "BF.BudgetItemType = '00000000-0000-0000-0000-000000000000'  " _
                   & " OR BI.code IN (SELECT S.BudgetItemType FROM BudgetServices S " _
                  & " WITH (NOLOCK)" _
                   & ",BudgetItemType BI " _
                  & " WITH (NOLOCK) " _
                   & "WHERE BI.code =S.BudgetItemType  and S.BudgetFixedFeeId =BF.BudgetFixedFeeId " _
                   & "and  S.Deleted = 0 " _
                   & "AND BI.Deleted = 0  " _
                   & " and ISNULL(BI.ExcludedFromBudget,0)=0 OR S.BudgetItemType = '00000000-0000-0000-0000-000000000000')) " _
                   & " AND BS.BudgetID = ? AND BS.CopyTo = ? " _
                   & " AND (BF.CopyTo IS NULL OR BF.CopyTo <> ?) AND BF.Deleted = 0 " _
                   & " ORDER BY BudgetFixedFeeDate"
        Else

            ' The same four parts without the Deleted and item-type filters: deleted fees and
            ' excluded types are returned, the first two parts keep the raw DeliverableAmount, and
            ' ExcludedFromBudget is a column for the caller. UNION, not UNION ALL, collapses
            ' identical rows, such as one fee reached through two services of the same revision in
            ' the third part.
            sSQL = "SELECT BF.BudgetFixedFeeId, BF.BudgetFixedFeeDate, BF.deleted, " _
                    & "BF.DeliverableName,BI.ExcludedFromBudget, " _
                    & "BF.RevisionId, BF.DeliverableAmount, CAST(BF.Comments AS nvarchar(2048)) AS Comments, " _
                    & "RH.RevisionDate, RH.RevisionNum FROM BudgetFixedFee BF LEFT OUTER JOIN " _
                    & "BudgetItemType BI " _
                   & " WITH (NOLOCK)" _
                    & "ON BI.code =BF.BudgetItemType  AND BI.Deleted = 0, RevisionHistory RH" _
                   & " WITH (NOLOCK) " _
                    & " WHERE BF.BudgetID = ? AND RH.RevisionNum = ? AND BF.RevisionId = RH.RevisionId " _
                    & "UNION " _
                    & "SELECT BF.BudgetFixedFeeId, BF.BudgetFixedFeeDate, BF.deleted, BF.DeliverableName , " _
                    & "BI.ExcludedFromBudget , " _
                    & "BF.RevisionId, BF.DeliverableAmount, CAST(BF.Comments AS nvarchar(2048)) AS Comments, " _
                    & "RH.RevisionDate, RH.RevisionNum FROM BudgetFixedFee BF LEFT OUTER JOIN " _
                    & "BudgetItemType BI " _
                   & " WITH (NOLOCK)" _
                    & "ON BI.code =BF.BudgetItemType  AND BI.Deleted = 0, RevisionHistory RH WHERE BF.BudgetID = ? AND BF.CopyTo = ? " _
                    & "AND BF.RevisionId=RH.RevisionId " _
                    & "UNION " _
                    & "SELECT BF.BudgetFixedFeeId, BF.BudgetFixedFeeDate, BF.deleted, BF.DeliverableName , " _
                    & "BI.ExcludedFromBudget , " _
                    & "BS.RevisionId, 0 AS DeliverableAmount, CAST(BF.Comments AS nvarchar(2048)) AS Comments, " _
                    & "RHS.RevisionDate, RHS.RevisionNum " _
                    & "FROM BudgetFixedFee BF  WITH (NOLOCK)" _
                   & " LEFT OUTER JOIN " _
                    & "BudgetItemType BI " _
                   & " WITH (NOLOCK)" _
                    & "ON BI.code =BF.BudgetItemType  AND BI.Deleted = 0, " _
                    & "BudgetServices BS WITH (NOLOCK) , RevisionHistory RHS " _
                   & " WITH (NOLOCK) " _
                    & "WHERE BS.BudgetID = ? AND BS.BudgetFixedFeeId = BF.BudgetFixedFeeId AND RHS.RevisionNum = ? " _
                    & "AND BF.RevisionId <> BS.RevisionId AND BS.RevisionId=RHS.RevisionId UNION SELECT BF.BudgetFixedFeeId, " _
                    & "BF.BudgetFixedFeeDate, BF.deleted, BF.DeliverableName , BI.ExcludedFromBudget , " _
                    & "BS.RevisionId, " _
                    & "0 AS DeliverableAmount, CAST(BF.Comments AS nvarchar(2048)) AS Comments, RHS.RevisionDate, " _
                    & "RHS.RevisionNum FROM BudgetFixedFee BF  WITH (NOLOCK)" _
                   & " LEFT OUTER JOIN BudgetItemType BI " _
                   & " WITH (NOLOCK)" _
                    & "ON BI.code =BF.BudgetItemType AND BI.Deleted = 0, " _
                    & "BudgetServices BS WITH (NOLOCK) , RevisionHistory RHS WITH (NOLOCK)  WHERE BS.BudgetID = ? AND BS.BudgetFixedFeeId = BF.BudgetFixedFeeId " _
                    & "AND BS.CopyTo = ? AND (BF.CopyTo IS NULL OR BF.CopyTo <> ?) AND BF.RevisionId=RHS.RevisionId ORDER BY BudgetFixedFeeDate"
        End If


        ' The nine entries must follow the ? order of whichever text was chosen; the recordset is
        ' returned unchanged.
        Return MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParam})

' Same error path as GetFixedFees: a returning handler leaves the result Nothing.
LocalErrHandler:
        Call RaiseErrorToEventLog(True)

    End Function

''************************************************
' Function name: GetFixedFeeCost
' Purpose:      Returns sum of fees and cost of services forming given non-deleted fixed fee in given revision
' Parameters:   oDBConnection <IN> - sql server connection
'               sFixedFeeId: A unique identifier for fee
'               iRevisionNum: current revision number

' Output:       ADODB.Recordset
'************************************************
    Public Function GetFixedFeeCost(ByVal oDBConnection As Object, _
                                         ByVal sFixedFeeId As String, _
                                         ByVal iRevisionNum As Short _
                                         ) As ADODB.Recordset

        Dim sSQL As String = String.Empty
        ' Three slots: P0 the fee id, P1 the upper revision bound, P2 the CopyTo bound; the size
        ' element is 0 here rather than Nothing.
        Dim oParam(2) As Object

        On Error GoTo LocalErrHandler
        ' An empty fee id returns Nothing without querying.
        If Len(sFixedFeeId) = 0 Or Len(iRevisionNum) = 0 Then Return Nothing

        oParam(0) = New Object() {"P0", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sFixedFeeId}
        oParam(1) = New Object() {"P1", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iRevisionNum}
        oParam(2) = New Object() {"P2", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 0, iRevisionNum}

        ' Sums hours and hour-weighted rates over the fee's non-deleted services in revisions
        ' numbered up to N whose CopyTo is NULL or above N, skipping services whose non-deleted
        ' item type is flagged excluded. With 10 hours at billing rate 50 and 5 hours at 60 the
        ' row reads Hours 15, BillingCost 800. Without GROUP BY the aggregate yields one row, and
        ' HAVING removes it when total hours are NULL or 0, so callers get no rows instead of
        ' zeros.
        sSQL = "SELECT SUM(B.Hours) Hours, SUM(B.BillingRoleCostRate*Hours) BillingCost, SUM(B.ResourceCostRate*Hours) ResourceCost " _
            & "FROM BudgetServices B  WITH (NOLOCK) " _
            & "INNER JOIN RevisionHistory RH  WITH (NOLOCK) ON B.RevisionId = RH.RevisionId " _
            & "WHERE NOT EXISTS(SELECT * FROM  BudgetItemType BI  WITH (NOLOCK) " _
            & "WHERE BI.code =B.BudgetItemType AND BI.Deleted = 0 " _
            & "and ISNULL(BI.ExcludedFromBudget,0)=1) AND B.BudgetFixedFeeId = ? AND RH.RevisionNum <= ? " _
            & "AND (B.CopyTo IS NULL OR B.CopyTo > ?) AND B.Deleted=0 " _
            & "HAVING SUM(B.Hours) IS NOT NULL AND SUM(B.Hours)<> 0"

        ' At most one row comes back from this query.
        Return MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParam})

LocalErrHandler:
        Call RaiseErrorToEventLog(True)

    End Function

End Class
End Namespace
