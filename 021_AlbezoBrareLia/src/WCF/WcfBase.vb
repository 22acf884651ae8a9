' Shared base that holds an ApiConnection and an ApiException error collector for derived WCF
' services.
Imports System.ServiceModel
Imports Albezo.CysaLia

Namespace WCF
	<ServiceBehavior(Namespace:="Albezo.BrareLia")>
	Public MustInherit Class WcfBase
		Protected mConn As ApiConnection
		Protected mWSEx As New ApiException(Albezo.Base.UIBase.CPAppType.cpAlbezo)

		'This method is called by the children of WcfBase
		Protected Function getConnection() As ApiConnection
			Dim oRetVal As ApiConnection = Nothing

			Dim oWSConn As New WSConnection
			mConn = oWSConn.Connect
			mWSEx.CopyError(oWSConn.mEx, False)
			oWSConn = Nothing

			' mConn keeps the result even when unconnected, but callers get Nothing unless it
			' exists and reports Connected.
			If Not (mConn Is Nothing) AndAlso mConn.Connected Then
				oRetVal = mConn
			Else
				mWSEx.SetError(Albezo.Base.BusinessBase.CPError.CONNECTION_ERROR, "", True, "")
			End If

			Return oRetVal
		End Function
	End Class
End Namespace
