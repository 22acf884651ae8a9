' Reads budget service lines for COM callers as ADODB recordsets. BudgetServices is joined to its
' revision and, through left outer joins, to lookup tables such as billing role and resource, so
' lines with a missing lookup still appear. GetServices returns the cumulative view up to a
' revision, combining that revision's lines with earlier-revision lines kept by CopyTo.
' GetRevisionServices returns the lines of one revision number. Each method picks one of two SQL
' texts by bExcludedFromBudget, fills a positional parameter array and runs it through
' COMUtils.MainExecute with msConnectionString.
Imports COM = System.Runtime.InteropServices

Namespace Budget

	<COM.ClassInterface(COM.ClassInterfaceType.AutoDual),
	COM.ComVisible(True),
	COM.Guid("74659d8f-7ff4-4383-bf51-1e4e34e38dff"),
	COM.ProgId("JalroVio.Services")>
	Public Class Services : Inherits Executor

		Private Const msOBJECT_NAME As String = "Albezo.Budget.Services"

#Region " Get Services "
		''' <summary>
		''' An empty sBudgetId returns Nothing. Otherwise sRevisionId picks the revision's own
		''' lines, and sRevisionNum bounds which earlier revisions contribute carried-forward lines.
		''' </summary>
		Public Function GetServices(ByVal oDBConnection As Object, ByVal sBudgetId As String, Optional ByVal sRevisionId As String = "", Optional ByVal sRevisionNum As Integer = 0, Optional ByVal bExcludedFromBudget As Boolean = False) As ADODB.Recordset

			Dim sLookupSQL As String = String.Empty
			Dim paServices(3)
			Dim iRevisionNum As Short = 0

			On Error GoTo errHandler

			' The Integer is narrowed to Short before the budget check. A value outside
			' -32768..32767 therefore raises an overflow that lands in errHandler, even when
			' sBudgetId is empty.
			iRevisionNum = sRevisionNum

			If Len(sBudgetId) = 0 Then
				Return Nothing
			End If

			' True keeps only non-deleted lines with no fixed fee and drops lines whose item type
			' is flagged ExcludedFromBudget. The conditions BudgetFixedFeeID IS NULL and Deleted =
			' 0 sit in the inner join, where they act as filters. False keeps all of these lines
			' and adds task, fixed-fee deliverable and commit columns; DeliverableAmount is
			' reported as 0 when no fixed fee matches.
			If bExcludedFromBudget Then
				' Example with a requested number of 2: a line of the requested revision is kept
				' directly. A line from revision 1 with CopyTo 3 or NULL is carried forward, but
				' one with CopyTo 2 is not, because CopyTo must be strictly greater. Output is
				' ordered by revision number, then StartDate.
				sLookupSQL = " SELECT B.*, FD.Name As FunctionName, RH.RevisionDate, RH.RevisionNum, BR.Description AS BillingRole, " & _
				" R.Name AS Resources, R.AlternateName, BO.Description AS BillingOfficeName,BC.Description as BOCurrencyName " & _
				" FROM BudgetServices B  WITH (NOLOCK)" & _
				" INNER JOIN  RevisionHistory RH  WITH (NOLOCK)" & _
				" ON B.BudgetId = RH.BudgetId AND B.RevisionId = RH.RevisionId " & _
				" AND B.BudgetFixedFeeID IS NULL AND B.Deleted = 0" & _
				" LEFT OUTER JOIN  BillingRole BR  WITH (NOLOCK)" & _
				" ON B.BillingRoleId = BR.BillingRoleId" & _
				" LEFT OUTER JOIN  Resources R  WITH (NOLOCK)" & _
				" ON B.ResourceId = R.ResourceId " & _
				" LEFT OUTER JOIN FunctionDescription FD  WITH (NOLOCK)" & _
				" ON B.FunctionId = FD.FunctionId " & _
				" LEFT OUTER JOIN CurrencyDescription BC  WITH (NOLOCK)" & _
				" ON B.BOBillCurr = BC.Code " & _
				" LEFT OUTER JOIN Billingoffice BO  WITH (NOLOCK)" & _
				" ON BO.BillingofficeId =B.BillingOfficeId " & _
				" WHERE NOT EXISTS(SELECT * FROM " & _
				" BudgetItemType BI  WITH (NOLOCK)" & _
				" WHERE BI.code =B.BudgetItemType " & _
				" AND BI.Deleted = 0 and ISNULL(BI.ExcludedFromBudget,0)=1) AND " & _
				" (B.RevisionId = ? OR " & _
				" B.RevisionId IN (SELECT RevisionID FROM RevisionHistory  WITH (NOLOCK)" & _
				" WHERE  " & _
				" RevisionNum < ? AND BudgetID = ? AND (B.CopyTo > ? OR B.CopyTo IS NULL))) " & _
				" ORDER BY RevisionNum, StartDate "
			Else
					' This WHERE is a bare A OR B. Any condition added to it must be parenthesized
					' together with both sides, or AND precedence will attach it to only the
					' second side.
					sLookupSQL = " SELECT B.*, FD.Name As FunctionName, RH.RevisionDate, RH.RevisionNum, RH.Commited, BR.Description AS BillingRole, " & _
			" R.Name AS Resources, R.AlternateName, T.Name AS Tasks, BF.DeliverableName , " & _
			" ISNULL(BF.DeliverableAmount, 0) AS DeliverableAmount, " & _
			" BF.BudgetFixedFeeDate AS FFDate , BI.ExcludedFromBudget, BO.Description AS BillingOfficeName,BC.Description as BOCurrencyName " & _
			" FROM BudgetServices B  WITH (NOLOCK)" & _
			" INNER JOIN  RevisionHistory RH  WITH (NOLOCK)" & _
			" ON B.BudgetId = RH.BudgetId AND B.RevisionId = RH.RevisionId" & _
			" LEFT OUTER JOIN  BillingRole BR  WITH (NOLOCK)" & _
			" ON B.BillingRoleId = BR.BillingRoleId" & _
			" LEFT OUTER JOIN  Tasks T  WITH (NOLOCK)" & _
			" ON B.TaskId = T.TaskId" & _
			" LEFT OUTER JOIN  BudgetFixedFee BF  WITH (NOLOCK)" & _
			" ON B.BudgetFixedFeeID = BF.BudgetFixedFeeId" & _
			" LEFT OUTER JOIN  Resources R  WITH (NOLOCK)" & _
			" ON B.ResourceId = R.ResourceId " & _
			" LEFT OUTER JOIN FunctionDescription FD  WITH (NOLOCK)" & _
			" ON B.FunctionId = FD.FunctionId " & _
			" LEFT OUTER JOIN CurrencyDescription BC  WITH (NOLOCK)" & _
			" ON B.BOBillCurr = BC.Code " & _
			" LEFT OUTER JOIN BudgetItemType BI  WITH (NOLOCK)" & _
			" ON BI.code =B.BudgetItemType " & _
			" AND BI.Deleted = 0 " & _
			" LEFT OUTER JOIN Billingoffice BO  WITH (NOLOCK)" & _
			" ON BO.BillingofficeId =B.BillingOfficeId " & _
			" WHERE B.RevisionId = ? OR " & _
			" B.RevisionId IN (SELECT RevisionID FROM RevisionHistory  WITH (NOLOCK)" & _
			" WHERE  " & _
			" RevisionNum < ? AND BudgetID = ? AND (B.CopyTo > ? OR B.CopyTo IS NULL)) " & _
			" ORDER BY RevisionNum, StartDate "

			End If

			' These bind by position: revision id, revision number for RevisionNum <, budget id,
			' revision number for CopyTo >. The same Short is sent twice.
			paServices(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sRevisionId}
			paServices(1) = New Object() {"P2", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
			paServices(2) = New Object() {"P3", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
			paServices(3) = New Object() {"P4", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}

			Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sLookupSQL, New Object() {paServices})

errHandler:
			' If RaiseErrorToEventLog returns after a trapped error, the function yields Nothing.
			COMUtils.RaiseErrorToEventLog(True)

		End Function
#End Region

#Region " Get Revision Services "
		''' <summary>
		''' Returns the lines of one revision number plus lines from any revision whose CopyTo
		''' equals that number, sorted by StartDate. It omits the cumulative earlier-revision lines
		''' that GetServices includes.
		''' </summary>
		Public Function GetRevisionServices(ByVal oDBConnection As Object, ByVal sBudgetId As String, ByVal iRevisionNum As Short, Optional ByVal bExcludedFromBudget As Boolean = False) As ADODB.Recordset

			Dim sLookupSQL As String = String.Empty
			Dim paServices(2)

			On Error GoTo errHandler

			If Len(sBudgetId) = 0 Then
				Return Nothing
			End If

			' In both texts the budget, revision-number and CopyTo filters sit in the inner join's
			' ON clause, which for an inner join has the same effect as WHERE. The True text also
			' drops deleted and fixed-fee lines there and excludes flagged item types. Example
			' with iRevisionNum = 4: a line of revision 4 and a line whose CopyTo is 4 both
			' qualify.
			If bExcludedFromBudget Then
					sLookupSQL = " SELECT B.*, RH.RevisionDate , RH.RevisionNum , BR.Description AS BillingRole, " & _
					" R.Name AS Resources, R.AlternateName  FROM BudgetServices B  WITH (NOLOCK)" & _
					" INNER JOIN  RevisionHistory RH  WITH (NOLOCK)" & _
					" ON B.RevisionId = RH.RevisionId AND B.BudgetFixedFeeID IS NULL " & _
					" AND B.BudgetId = ? AND B.Deleted = 0 AND (RH.RevisionNum = ? OR B.CopyTo = ?)" & _
					" LEFT OUTER JOIN  BillingRole BR  WITH (NOLOCK)" & _
					" ON B.BillingRoleId = BR.BillingRoleId" & _
					" LEFT OUTER JOIN  Resources R  WITH (NOLOCK)" & _
					" ON B.ResourceId = R.ResourceId " & _
					" WHERE NOT EXISTS(SELECT * FROM " & _
					" BudgetItemType BI  WITH (NOLOCK)" & _
					" WHERE BI.code =B.BudgetItemType " & _
					" AND BI.Deleted = 0 and ISNULL(BI.ExcludedFromBudget,0)=1)" & _
					" ORDER BY B.StartDate "
			Else
				sLookupSQL = " SELECT B.*, RH.RevisionDate , RH.RevisionNum , BR.Description AS BillingRole, " & _
				" R.Name AS Resources, R.AlternateName , BI.ExcludedFromBudget " & _
				" FROM BudgetServices B  WITH (NOLOCK)" & _
				" INNER JOIN  RevisionHistory RH  WITH (NOLOCK)" & _
				" ON B.RevisionId = RH.RevisionId " & _
				" AND B.BudgetId = ? " & _
				" AND (RH.RevisionNum = ? OR B.CopyTo = ?)" & _
				" LEFT OUTER JOIN  BillingRole BR  WITH (NOLOCK)" & _
				" ON B.BillingRoleId = BR.BillingRoleId" & _
				" LEFT OUTER JOIN  Resources R  WITH (NOLOCK)" & _
				" ON B.ResourceId = R.ResourceId " & _
				" LEFT OUTER JOIN BudgetItemType BI  WITH (NOLOCK)" & _
				" ON BI.code =B.BudgetItemType " & _
				" AND BI.Deleted = 0 " & _
				" ORDER BY B.StartDate "
			End If


			' Budget id comes first, then the revision number twice, once for RH.RevisionNum and
			' once for B.CopyTo, matching the ? order in both SQL texts.
			paServices(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
			paServices(1) = New Object() {"P2", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
			paServices(2) = New Object() {"P3", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}

			Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sLookupSQL, New Object() {paServices})

errHandler:
			' Reached from any runtime error in this method. If the call returns, the function
			' ends with Nothing.
			COMUtils.RaiseErrorToEventLog(True)

		End Function
#End Region


	End Class


End Namespace
