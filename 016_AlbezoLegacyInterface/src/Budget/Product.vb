' Reads budget product lines for COM callers as ADODB recordsets, joining each BudgetProduct row
' to its revision, product and product category. GetProducts returns the cumulative view up to a
' revision: that revision's own lines plus earlier-revision lines still carried forward by CopyTo.
' GetRevisionProducts returns only the lines tied to one revision number. Both methods choose one
' of two SQL texts by bExcludedFromBudget, fill a parameter array whose order must match the ?
' placeholders, and hand the SQL and parameters to COMUtils.MainExecute together with
' msConnectionString.
Imports COM = System.Runtime.InteropServices

Namespace Budget

	''' <summary>
	''' AutoDual exposes the public methods through a dual interface, so both early-bound and
	''' late-bound COM clients can call them. The fixed Guid keeps the class identifier stable
	''' across registrations, and the ProgId is the name COM clients create the class by.
	''' </summary>
	<COM.ClassInterface(COM.ClassInterfaceType.AutoDual),
	COM.ComVisible(True),
	COM.Guid("dd48a7c0-4388-4ab0-817f-1d6f8dfc4df3"),
	COM.ProgId("JalroVio.Product")>
	Public Class Product : Inherits Executor

		Private Const msOBJECT_NAME As String = "Albezo.Budget.Product"

#Region " GetProducts "
		''' <summary>
		''' An empty sBudgetId returns Nothing without running a query. Otherwise sRevisionId
		''' selects the revision's own lines, and iRevisionNum bounds which earlier revisions can
		''' contribute carried-forward lines.
		''' </summary>
		Public Function GetProducts(ByVal oDBConnection As Object, ByVal sBudgetId As String, Optional ByVal sRevisionId As String = "", Optional ByVal iRevisionNum As Short = 0, Optional ByVal bExcludedFromBudget As Boolean = False) As ADODB.Recordset

			Dim sLookupSQL As String = String.Empty
			' Four slots (upper bound 3), one for each ? placeholder; both SQL texts use the same
			' four.
			Dim paProducts(3)

			On Error GoTo errHandler

			If Len(sBudgetId) = 0 Then
				Return Nothing
			End If

			' True drops deleted lines and lines whose BudgetItemType matches a non-deleted type
			' flagged ExcludedFromBudget. False keeps both kinds and returns BI.ExcludedFromBudget
			' and RH.Commited as extra columns. NOLOCK reads without taking shared locks, so
			' uncommitted rows can appear.
			If bExcludedFromBudget Then
				' Example with iRevisionNum = 3: a line of the requested revision is kept
				' directly. A line from revision 1 with CopyTo 5 or NULL is carried forward, but
				' one with CopyTo 2 is not, because CopyTo must be strictly greater than the
				' requested number. Rows sort by revision number, then by BudgetProductDate.
				sLookupSQL = " SELECT B.*, RH.RevisionDate, RH.RevisionNum, P.ProductName AS Product, " & _
				" PC.ProductCategoryName AS Category FROM BudgetProduct B  WITH (NOLOCK) " & _
				"INNER JOIN RevisionHistory RH  WITH (NOLOCK)" & _
				" ON B.BudgetId = RH.BudgetId AND " & _
				" B.RevisionID = RH.RevisionID " & _
				"INNER JOIN Product P  WITH (NOLOCK)" & _
				" ON B.ProductId= P.ProductId " & _
				"INNER JOIN ProductCategory PC  WITH (NOLOCK)" & _
				" ON P.ProductCategoryId = PC.ProductCategoryId" & _
				" WHERE NOT EXISTS(SELECT * FROM " & _
				" BudgetItemType BI  WITH (NOLOCK)" & _
				" WHERE BI.code =B.BudgetItemType " & _
				" AND BI.Deleted = 0 and ISNULL(BI.ExcludedFromBudget,0)=1) AND" & _
				" B.Deleted = 0 AND" & _
				" ((B.RevisionID = ?) OR " & _
				" B.RevisionID in (Select RevisionID FROM " & _
				" RevisionHistory WHERE RevisionNum< ? " & _
				" AND BudgetID = ? " & _
				" AND (B.CopyTo > ? OR B.CopyTo is NULL))) " & _
				" ORDER BY RevisionNum, BudgetProductDate "
			Else
					sLookupSQL = " SELECT B.*, RH.RevisionDate, RH.RevisionNum, RH.Commited, " & _
				" P.ProductName AS Product, PC.ProductCategoryName AS Category, " & _
				"BI.ExcludedFromBudget From BudgetProduct B  WITH (NOLOCK)" & _
				" LEFT OUTER JOIN BudgetItemType BI  WITH (NOLOCK)" & _
				" ON BI.code =B.BudgetItemType " & _
				" AND BI.Deleted = 0 " & _
				"INNER JOIN RevisionHistory RH  WITH (NOLOCK)" & _
				" ON B.BudgetId = RH.BudgetId AND" & _
				" B.RevisionID = RH.RevisionID " & _
				"INNER JOIN Product P  WITH (NOLOCK)" & _
				" ON B.ProductId= P.ProductId " & _
				"INNER JOIN ProductCategory PC  WITH (NOLOCK)" & _
				" ON P.ProductCategoryId = PC.ProductCategoryId" & _
				" WHERE ((B.RevisionID = ?) OR " & _
				" B.RevisionID in (Select RevisionID FROM " & _
				" RevisionHistory WHERE RevisionNum< ? " & _
				" AND BudgetID = ? " & _
				" AND (B.CopyTo > ? OR B.CopyTo is NULL)))" & _
				" ORDER BY RevisionNum, BudgetProductDate "
			End If

			' The ? markers bind by position, so these entries must stay in this order: revision
			' id, revision number for RevisionNum <, budget id, revision number for CopyTo >.
			' iRevisionNum is sent twice because the SQL uses it in two places.
			paProducts(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sRevisionId}
			paProducts(1) = New Object() {"P2", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
			paProducts(2) = New Object() {"P3", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
			paProducts(3) = New Object() {"P4", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}

			' The parameter array is wrapped in a one-element Object array before it is passed on.
			Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sLookupSQL, New Object() {paProducts})

' Any runtime error jumps here. If RaiseErrorToEventLog returns, the function reaches its end
' without a Return and yields Nothing.
errHandler:
			COMUtils.RaiseErrorToEventLog(True)

		End Function
#End Region


#Region " GetRevisionProducts "
		''' <summary>
		''' Unlike GetProducts, this takes only a revision number. It returns the lines belonging to
		''' that number or copied to it, without the cumulative earlier-revision lines.
		''' </summary>
		Public Function GetRevisionProducts(ByVal oDBConnection As Object, ByVal sBudgetId As String, ByVal iRevisionNum As Short, Optional ByVal bExcludedFromBudget As Boolean = False) As ADODB.Recordset

			Dim sLookupSQL As String = String.Empty
			Dim paProducts(2)

			On Error GoTo errHandler

			If Len(sBudgetId) = 0 Then
				Return Nothing
			End If

			' Here RevisionHistory is joined on RevisionId alone, and the budget is restricted
			' through B.BudgetID. Example with iRevisionNum = 4: a line of revision 4 and a line
			' from revision 2 whose CopyTo is 4 both qualify; a line with CopyTo 5 does not.
			If bExcludedFromBudget Then
				sLookupSQL = " SELECT B.*, RH.RevisionDate, RH.RevisionNum, P.ProductName AS Product, " & _
				" PC.ProductCategoryName AS Category FROM BudgetProduct B  WITH (NOLOCK) " & _
				"INNER JOIN RevisionHistory RH  WITH (NOLOCK)" & _
				" ON B.RevisionId = RH.RevisionId " & _
				"INNER JOIN Product P  WITH (NOLOCK)" & _
				" ON B.ProductId= P.ProductId " & _
				"INNER JOIN ProductCategory PC  WITH (NOLOCK)" & _
				" ON P.ProductCategoryId = PC.ProductCategoryId" & _
				" WHERE NOT EXISTS(SELECT * FROM " & _
				" BudgetItemType BI  WITH (NOLOCK)" & _
				" WHERE BI.code =B.BudgetItemType " & _
				" AND BI.Deleted = 0 and ISNULL(BI.ExcludedFromBudget,0)=1)" & _
				" AND B.BudgetID = ? AND (RH.RevisionNum = ? OR B.CopyTo = ?) AND B.Deleted = 0" & _
				" ORDER BY BudgetProductDate "
			Else
				sLookupSQL = " SELECT B.*, RH.RevisionDate, RH.RevisionNum, P.ProductName AS Product, " & _
				" PC.ProductCategoryName AS Category, BI.ExcludedFromBudget" & _
				" FROM BudgetProduct B  WITH (NOLOCK)" & _
				" LEFT OUTER JOIN BudgetItemType BI  WITH (NOLOCK)" & _
				" ON BI.code =B.BudgetItemType " & _
				" AND BI.Deleted = 0" & _
				" INNER JOIN RevisionHistory RH  WITH (NOLOCK)" & _
				" ON B.RevisionId = RH.RevisionId " & _
				"INNER JOIN Product P  WITH (NOLOCK)" & _
				" ON B.ProductId= P.ProductId " & _
				"INNER JOIN ProductCategory PC  WITH (NOLOCK) " & _
				" ON P.ProductCategoryId = PC.ProductCategoryId" & _
				" WHERE B.BudgetID = ?" & _
				" AND (RH.RevisionNum = ? OR B.CopyTo = ?)" & _
				" ORDER BY BudgetProductDate "
			End If

			' The order matches the placeholders: budget id, then the revision number twice, once
			' for RH.RevisionNum and once for B.CopyTo.
			paProducts(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
			paProducts(1) = New Object() {"P2", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}
			paProducts(2) = New Object() {"P3", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}

			Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sLookupSQL, New Object() {paProducts})

errHandler:
			COMUtils.RaiseErrorToEventLog(True)

		End Function
#End Region

	End Class

End Namespace
