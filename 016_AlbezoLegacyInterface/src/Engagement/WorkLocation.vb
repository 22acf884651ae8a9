' Inserts a row of engagement work defaults built from caller-supplied column/value pairs plus the
' engagement id. AddWorkDefaults quotes each column through QuoteColumnName and places the
' engagement id as the last column and last "?". It appends that parameter after the converted
' caller values so the positions line up.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Runtime.InteropServices

Namespace Engagement
<Guid("b59c20e5-19bf-45a1-81fe-50066d05297d"), ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), ProgId("CPEngagement.WorkLocation")> _
Public Class WorkLocation
	Inherits Executor
	Private Const msOBJECT_NAME As String = "Albezo.Engagement.WorkLocation"

	''' <summary>
	''' Returns the sEngagementId that was passed in, not a new id, after the insert call. An empty
	''' engagement id or no caller columns returns Nothing and writes nothing.
	''' </summary>
	Public Function AddWorkDefaults(ByVal oDBConnection As Object, ByVal sEngagementId As String, ByVal ParamArray avParameters() As Object) As String
		Const ksPROC_NAME As String  = msOBJECT_NAME & ".AddWorkDefaults"

		Dim sProcedure As String
		Dim avADOParameters As Object
		Dim iInsert As Short
		Dim iValueCount As Short
		Dim sParams As String
		Dim sValues As String

		sProcedure = vbNullString
		sParams = vbNullString
		sValues = vbNullString
		On Error GoTo VBFixesErrorHandler

		'Purpose:      This method adds a Work Location to an engagement.  This is
		'                          the default work location that will load with the engagement
		'                          when activated.

		If Len(sEngagementId) = 0 Then Exit Function

		'Build the Work location insert statement
		If UBound(avParameters) > - 1 Then
			sParams = "("
			sValues = "("
			iValueCount = UBound(avParameters)

			For iInsert = LBound(avParameters) To iValueCount
				sParams = sParams & QuoteColumnName(avParameters(iInsert)(0)) & ", "
				sValues = sValues & "?, "
			Next iInsert
			' EngagementId is the last column, so its parameter must be the last entry added
			' below.
			sParams = sParams & "EngagementId)"
			sValues = sValues & "?)"

			sProcedure = "INSERT INTO EngagementWorkDefaults " & sParams & " VALUES " & sValues

		End If

		If Len(sProcedure) = 0 Then Exit Function

		avADOParameters = ASPParmTOADOParm(New Object() {avParameters})

		' With caller values converted to indexes 0 to 2, the array grows to index 3, and
		' EngagementId fills it to match the fourth "?".
		iInsert = UBound(avADOParameters)

		ReDim Preserve avADOParameters(iInsert + 1)

		avADOParameters(iInsert + 1) = New Object() {"EngagementId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sEngagementId}

		Call MainExecute(oDBConnection, msConnectionString, True, sProcedure, New Object() {avADOParameters})

		AddWorkDefaults = sEngagementId

		Exit Function

VBFixesErrorHandler:
		Call RaiseErrorToEventLog(True)
	End Function

	''' <summary>
	''' Brackets a column name and doubles any "]" inside, e.g. "Loc]1" becomes "[Loc]]1]".
	''' </summary>
	Private Function QuoteColumnName(ByVal vName As Object) As String
		Return "[" & Replace(CStr(vName), "]", "]]") & "]"
	End Function

End Class
End Namespace
