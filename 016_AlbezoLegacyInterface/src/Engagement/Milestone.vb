' Inserts and reads Milestone rows. AddMilestone builds an INSERT from caller-supplied
' column/value pairs, appends a newly generated MilestoneId and the creator, and returns that new
' id. GetMilestones selects milestones by one of three keys, joined to GL code descriptions. Both
' methods quote caller column names through QuoteColumnName and pass positional "?" parameters to
' MainExecute, so the order of the placeholders must match the order of the parameter entries.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Runtime.InteropServices

Namespace Engagement
<Guid("ccb00dab-b7f6-4a22-969e-1247ef2d747c"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), ProgId("CPEngagement.Milestone")> _
Public Class Milestone
    Inherits DBConnectedObject

	'Component information
	Private Const msOBJECT_NAME As String = "Albezo.Engagement.Milestone"

	''' <summary>
	''' Each avParameters entry is an array whose element 0 is the column name, and the entries are
	''' converted by ASPParmTOADOParm. Returns Nothing when sCreatedBy is empty or no columns are
	''' supplied.
	''' </summary>
	Public Function AddMilestone(ByVal oDBConnection As Object, ByVal sCreatedBy As String, ByVal ParamArray avParameters() As Object) As String
		Const ksPROC_NAME As String  = msOBJECT_NAME & ".AddMilestone"

		Dim sProcedure As String
		Dim avADOParameters As Object
		Dim sNewMilestoneId As String
		Dim iParam As Short
		Dim sParams As String
		Dim sValues As String

		sParams = vbNullString
		On Error GoTo VBFixesErrorHandler

		'Check to see that we have all needed data
		If Len(sCreatedBy) = 0 Then Exit Function

		If UBound(avParameters) > -1 Then
			sParams = "("
			sValues = "("

			' Each entry gets one bracketed column and one "?". MilestoneId and CreatedBy follow
			' as the last two placeholders, while CreatedOn is filled by the server's GetDate()
			' and takes no parameter.
			For iParam = LBound(avParameters) To UBound(avParameters)
				sParams = sParams & QuoteColumnName(avParameters(iParam)(0)) & ", "
				sValues = sValues & "?, "
			Next iParam
			sParams = sParams & "MilestoneId, " & _
					"CreatedBy, " & _
					"CreatedOn)"
			sValues = sValues & "?, ?, GetDate())"

			sProcedure = "INSERT INTO Milestone " & _
					sParams & _
					" VALUES " & _
					sValues
		End If

		' With no caller columns the INSERT is never built, so nothing is written and no id is
		' generated.
		If Len(sProcedure) = 0 Then Exit Function

		sNewMilestoneId = GetUniqueId()

		avADOParameters = ASPParmTOADOParm(New Object() {avParameters})

		' The two extra entries go after the converted caller values so they line up with the
		' trailing "?, ?". If the converted array ends at index 2, MilestoneId lands at 3 and
		' CreatedBy at 4, matching the fourth and fifth placeholders.
		iParam = UBound(avADOParameters)

		ReDim Preserve avADOParameters(iParam + 2)

		avADOParameters(iParam + 1) = New Object() {"MilestoneId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sNewMilestoneId}
		avADOParameters(iParam + 2) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}

		Call MainExecute(oDBConnection, msConnectionString, True, sProcedure, New Object() {avADOParameters})

		' The id is generated in code rather than by the database, so the caller gets back the
		' same value that was inserted.
		AddMilestone = sNewMilestoneId

		Exit Function

VBFixesErrorHandler: 
		Call RaiseErrorToEventLog(True)
	End Function

	''' <summary>
	''' One filter is used, chosen in the order FixedFeeId, EngagementProductId, MilestoneId: the
	''' first non-empty value wins and the others are ignored. If all three are empty, the method
	''' returns Nothing.
	''' </summary>
	Public Function GetMilestones(ByVal oDBConnection As Object, ByVal sMilestoneId As String, ByVal sEngagementProductId As String, ByVal sFixedFeeId As String, ByVal ParamArray avColumnNames() As Object) As Recordset
		Const ksPROC_NAME As String  = msOBJECT_NAME & ".GetMilestones"
		Dim avParameters(0) As Object
		Dim iParam As Short
		Dim sProcedure As String
		Dim sColumns As String

		sColumns = vbNullString
		On Error GoTo VBFixesErrorHandler

		'Purpose:      Returns all Milestones for the requested FixedFee/EngagementProduct/Milestone.
		'Revisions:		10-20-05 QP-989, Added GL code description columns.

		If UBound(avColumnNames) > -1 Then
			For iParam = LBound(avColumnNames) To UBound(avColumnNames) - 1
				sColumns = sColumns & "M." & QuoteColumnName(avColumnNames(iParam)) & ", "
			Next iParam
			sColumns = sColumns & "M." & QuoteColumnName(avColumnNames(UBound(avColumnNames)))
		End If

		If Len(sColumns) = 0 Then sColumns = "M.*"

		sProcedure = "SELECT G1.Description as DrGLDescription, G2.Description as CrGLDescription, " & sColumns & " FROM Milestone M " & _
				" WITH (NOLOCK) " & _
				" left outer join GLACodes G1 on M.DrGL = G1.Id " & _
				" left outer join GLACodes G2 on M.CrGL = G2.Id " & _
				" WHERE "

		' Len(...) used as a condition is true for any non-zero length. The parameter block below
		' repeats the same precedence so its value binds to the single "?" chosen here.
		If Len(sFixedFeeId) Then
			sProcedure = sProcedure & " M.FixedFeeId = ?"
		ElseIf Len(sEngagementProductId) Then 
			sProcedure = sProcedure & " M.EngagementProductId = ?"
        ElseIf Len(sMilestoneId) Then
            sProcedure = sProcedure & " M.MilestoneId = ?"
		Else
			Exit Function
		End If

		If Len(sFixedFeeId) Then
			avParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sFixedFeeId}
		ElseIf Len(sEngagementProductId) Then 
			avParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sEngagementProductId}
		ElseIf Len(sMilestoneId) Then
            avParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sMilestoneId}
		End If

		GetMilestones = MainExecute(oDBConnection, msConnectionString, True, sProcedure, New Object() {avParameters})

		Exit Function

VBFixesErrorHandler: 
		Call RaiseErrorToEventLog(True)
	End Function

	''' <summary>
	''' Brackets a column name and doubles any "]" inside, e.g. "A]B" becomes "[A]]B]".
	''' </summary>
	Private Function QuoteColumnName(ByVal vName As Object) As String
		Return "[" & Replace(CStr(vName), "]", "]]") & "]"
	End Function
End Class
End Namespace
