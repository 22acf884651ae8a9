' Exposes the inherited login web service over WCF; Shadows members hide the base versions so the
' IWSLogin contract binds to them, and most just call MyBase. Login is reimplemented: it logs the
' login id and records an error for calls without a WCF operation context. It then connects
' through WSConnection.LoginForWCF and folds any error into the returned WSUser.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.SSO

Namespace WCF
	' Methods which we exposed in WCF create new instance of Webservice and proxied requests for them.
	<ServiceBehavior(Namespace:="Albezo.BrareLia")>
	Public Class WSLogin
		Inherits Albezo.BrareLia.WSLogin
		Implements IWSLogin

		Public Shadows Function GetVersion() As [String] Implements IWSLogin.GetVersion
			Return MyBase.GetVersion
		End Function

		Public Shadows Function Login(userLoginId As [String]) As WSUser Implements IWSLogin.Login
			Dim oRetVal As New WSUser
			Dim oCurrentMethod As New System.Diagnostics.StackFrame
			Dim mWSConn As WSConnection
			mWSEx.SetSource(oCurrentMethod)
			oCurrentMethod = Nothing

			mWSConn = New WSConnection
			Try
				If SSOUtility.IsSSO Then
					' Under SSO only a fixed placeholder is logged, never the credential itself.
					mWSEx.SetLogs(CPLogLevelType.cpCustom, [String].Format("SSO Credential: {0}", "[hidden]"), "")
				Else
					userLoginId = Utility.GetEmail(userLoginId)
					mWSEx.SetLogs(CPLogLevelType.cpAll, userLoginId, "userLoginId:")
				End If

				If OperationContext.Current Is Nothing Then
					mWSEx.SetError(CPError.AUTHENTICATION_ERROR, "Can't login from Non-SOAP request", True, "")
				End If

				oRetVal.value = mWSConn.LoginForWCF(userLoginId)

				If oRetVal.value Is Nothing Then
					mWSEx.SetError(CPError.CONNECTION_ERROR, "Login failed.", True, "")
				End If
			Catch oExcp As Exception
				mWSEx.CopyError(oExcp, False)
			Finally
				' Runs on success and failure alike, so collected errors are copied into the
				' result's WSException rather than thrown, and logs are written once per call.
				oRetVal.WSException.CopyError(mWSEx, False)
				mWSConn = Nothing
				mWSEx.WriteLogs(False)
			End Try
			Return oRetVal
		End Function

		Public Shadows Function TestConnection() As WSString Implements IWSLogin.TestConnection
			Return MyBase.TestConnection()
		End Function

		Public Shadows Function GetDBVersionInfo() As WSDataSet Implements IWSLogin.GetDBVersionInfo
			Return MyBase.GetDBVersionInfo()
		End Function

		Public Shadows Function GetSSOCredential() As String Implements IWSLogin.GetSSOCredential
			' Returns a plain String, not a WS wrapper, so no error information travels with it.
			Return SSOUtility.SSOCredential()
		End Function
	End Class
End Namespace
