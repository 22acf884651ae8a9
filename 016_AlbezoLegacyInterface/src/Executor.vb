Option Strict On
Option Explicit On

Imports ADODB

'---------------------------------------------------------------------------
' Class module:   Executor  - v4.2 Upgrade
' Description:    Executor class available in Framework
' Created        : 06/07/2006
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.Guid("73643F0C-B37D-493d-A83B-59F822443785")> _
Public Class Executor
	Inherits DBConnectedObject

	Private Const msOBJECT_NAME As String = "Albezo.LegacyInterface.Executor"

	Public Sub New()
		MyBase.New()
	End Sub


	'---------------------------------------------------------------------------
	' Name: Execute
	' Outputs: None
	' Returns: recordset
	' Description: Will execute the passed sql string
	' Created ; 05/04/2005
	Public Function Execute(ByVal oDBConnection As Object, ByVal sSQL As String, ByVal ParamArray avParameters() As Object) As Recordset
		On Error GoTo ERROR_HANDLER

		' Set first so that an empty statement, or a failure that reaches the handler, leaves
		' the caller with Nothing.
		Execute = Nothing
		' Len is 0 for both Nothing and "", so without a statement the database is never
		' called.
		If Len(sSQL) = 0 Then Exit Function
		Execute = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, avParameters)

		Exit Function
ERROR_HANDLER:
		COMUtils.RaiseErrorToEventLog(True)
	End Function


	'---------------------------------------------------------------------------
	' Name: ExecuteSP
	' Outputs: None
	' Returns: recordset
	' Description: Will execute the passed stored procedure
	' Created ; 05/04/2005
	Public Function ExecuteSP(ByVal oDBConnection As Object, ByVal sStoredProcedure As String, ByVal ParamArray avParameters() As Object) As Recordset
		On Error GoTo ERROR_HANDLER

		' Same rule as Execute: Nothing when the name is empty or the call fails.
		ExecuteSP = Nothing
		If Len(sStoredProcedure) = 0 Then Exit Function
		ExecuteSP = COMUtils.MainExecuteSP(oDBConnection, msConnectionString, True, sStoredProcedure, avParameters)

		Exit Function
ERROR_HANDLER:
		COMUtils.RaiseErrorToEventLog(True)
	End Function

	'---------------------------------------------------------------------------
	' Name: ExecuteSPParams
	' Returns: recordset
	' Description: Will execute the passed stored procedure and return its output value
	' Created : 10/16/06
	' Modifications : 10/16/06      - Added ExecuteSPParams to the Legacy Interface DLL
	Public Function ExecuteSPParams(ByVal oDBConnection As Object, ByVal sStoredProcedure As String, ByRef vReturnOutput As Object, ByVal ParamArray avParameters() As Object) As Recordset
		On Error GoTo ERROR_HANDLER

		ExecuteSPParams = Nothing
		' On this early exit vReturnOutput stays as the caller passed it; only the helper call
		' can set it.
		If Len(sStoredProcedure) = 0 Then Exit Function
		ExecuteSPParams = COMUtils.MainExecuteSPParams(oDBConnection, msConnectionString, True, sStoredProcedure, vReturnOutput, avParameters)

		Exit Function
ERROR_HANDLER:
		COMUtils.RaiseErrorToEventLog(True)
	End Function

	Protected Function GetProfile() As String
		' Upper-cased so callers can compare the profile without regard to case.
		GetProfile = UCase(ApplicationSettings.GetApplicationProperty("CompanyProfile"))
	End Function

End Class
