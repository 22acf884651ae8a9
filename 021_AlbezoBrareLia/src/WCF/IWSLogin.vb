' Declares the WCF login contract: service version, login by user id into a WSUser, a connection
' test, database version info and a single sign-on credential. GetVersion and GetSSOCredential
' return a bare String rather than a WS wrapper type.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/WSLogin")>
    Public Interface IWSLogin

        <OperationContract()> Function GetVersion() As String

        <OperationContract()> Function Login(ByVal userLoginId As String) As WSUser

        <OperationContract()> Function TestConnection() As WSString

        <OperationContract()> Function GetDBVersionInfo() As WSDataSet

        <OperationContract()> Function GetSSOCredential() As String

    End Interface

End Namespace
