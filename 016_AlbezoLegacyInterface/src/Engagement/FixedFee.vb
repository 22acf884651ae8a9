' Builds and runs a parameterised SELECT over FixedFeeSchedule for one engagement and returns the
' rows as a Recordset. GetFixedFees assembles the column list through QuoteColumnName and adds
' description columns from left-joined lookup tables and the parent schedule row. It then narrows
' the rows according to sType and hands the SQL, with its single GUID parameter, to MainExecute.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Runtime.InteropServices

Namespace Engagement
<Guid("86251a03-e5b0-437e-9b88-ad305d5ee08b"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), ProgId("CPEngagement.FixedFee")> _
Public Class FixedFee
    Inherits DBConnectedObject
	Private Const msOBJECT_NAME As String = "Albezo.Engagement.FixedFee"

	''' <summary>
	''' Caller column names are prefixed with "F."; when none are given, every FixedFeeSchedule
	''' column is returned. An empty sEngagementId returns Nothing without touching the database.
	''' </summary>
	Public Function GetFixedFees(ByVal oDBConnection As Object, ByVal sType As String, ByVal sEngagementId As String, ByVal ParamArray avColumnNames() As Object) As Recordset
		Const ksPROC_NAME As String  = msOBJECT_NAME & ".GetFixedFees"
		Dim avParameters(0) As Object
		Dim iParam As Short
		Dim sProcedure As String
		Dim sColumns As String

		sColumns = vbNullString
		On Error GoTo VBFixesErrorHandler

		'10-20-05 QP-989, Add FixedFeeSchedule.DrGL, FixedFeeSchedule.CrGL, and
		'RevenueMethod.Description to the select list.  These fields are needed for the Expense/Revenue page
		'of the Activation wizard.

		If Len(sEngagementId) = 0 Then Exit Function

		' An empty ParamArray has UBound -1, so the "F.*" default below applies. The loop stops
		' one short of the end so the last name goes on without a trailing comma: ("Amount",
		' "BillingDate") gives "F.[Amount], F.[BillingDate]".
		If UBound(avColumnNames) > -1 Then
			For iParam = LBound(avColumnNames) To UBound(avColumnNames) - 1
				sColumns = sColumns & "F." & QuoteColumnName(avColumnNames(iParam)) & ", "
			Next iParam
			sColumns = sColumns & "F." & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
		End If

		If Len(sColumns) = 0 Then sColumns = "F.*"
		'01-12-06 TIR54560  only check schedule items for the schedule (revenue is adjustable through milestones in NxT)

		sProcedure = " SELECT G1.Description as DrGLDescription, G2.Description as CrGLDescription, " & _
					" R.Description as RevenueMethodDescription, WLG.Name as WorkLocationGroup, " & _
					" WL.Name as WorkLocation, WCC.Name as WorkCodeCategory, " & _
					" WC.Name as WorkCode, F1.Deliverable as ParentDeliverable, " & _
					" F1.BillingDate as ParentDate, " & _
					sColumns

		' The HasScheduleItems flag is added only when sType is empty, since vbNullString compares
		' equal to "". It is 1 when a non-deleted child row with ScheduleItem '1' points to this
		' fee, and 0 otherwise.
		If sType = vbNullString Then
			sProcedure = sProcedure & ", HasScheduleItems = CASE WHEN EXISTS(SELECT F2.ScheduleItem " & _
						 "FROM FixedFeeSchedule F2  WITH (NOLOCK) " & _
						 "WHERE F2.ScheduleItem='1' AND F2.ParentFixedFeeId=F.FixedFeeId " & _
                         "AND F2.Deleted = 0) " & _
						 "THEN 1 " & _
						 " ELSE 0 END "
		End If

		sProcedure = sProcedure & " " & _
					 "FROM FixedFeeSchedule F " & _
					 " WITH (NOLOCK)" & _
					 " left outer join GLACodes G1 " & _
					 " WITH (NOLOCK) on F.DrGL = G1.Id" & _
					 " left outer join GLACodes G2 " & _
					 " WITH (NOLOCK) on F.CrGL = G2.Id" & _
					 " left outer join RevenueMethod R " & _
					 " WITH (NOLOCK) on F.RevenueMethod = R.RevenueMethod" & _
					 " left outer join WorkLocationGroups WLG " & _
					 " WITH (NOLOCK) on F.WorkLocationGroupId = WLG.WorkLocationGroupId" & _
					 " left outer join WorkLocations WL " & _
					 " WITH (NOLOCK) on F.WorkLocationId = WL.WorkLocationId" & _
					 " left outer join WorkCodeCategories WCC " & _
					 " WITH (NOLOCK) on F.WorkCodeCategoryId = WCC.WorkCodeCategoryId" & _
					 " left outer join WorkCodes WC " & _
					 " WITH (NOLOCK) on F.WorkCodeId = WC.WorkCodeId " & _
					 " left outer join FixedFeeSchedule F1 " & _
					 " WITH (NOLOCK) on F.ParentFixedFeeId = F1.FixedFeeId " & _
					 " WHERE F.EngagementId = ? AND F.Deleted=0 "

		' "RT" keeps non-deleted rows whose RevenueMethod is not '1', treating NULL as 0 so those
		' rows stay. Any other sType, including empty, keeps only rows with ScheduleItem '0'.
		If sType = "RT" Then
			sProcedure = sProcedure & " AND (ISNULL(F.RevenueMethod,0) <> '1') "
		Else
			sProcedure = sProcedure & " AND F.ScheduleItem = '0' "
		End If

		sProcedure = sProcedure & " ORDER BY F.BillingDate"

		' The one "?" in the WHERE clause is bound to the engagement id as a GUID input.
		avParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
		GetFixedFees = MainExecute(oDBConnection, msConnectionString, True, sProcedure, New Object() {avParameters})

		Exit Function

VBFixesErrorHandler: 
		Call RaiseErrorToEventLog(True)
	End Function

	''' <summary>
	''' Wraps a name in square brackets and doubles any "]" inside, so "Fee]X" becomes "[Fee]]X]"
	''' and cannot close the bracket early.
	''' </summary>
	Private Function QuoteColumnName(ByVal vName As Object) As String
		Return "[" & Replace(CStr(vName), "]", "]]") & "]"
	End Function
End Class
End Namespace
