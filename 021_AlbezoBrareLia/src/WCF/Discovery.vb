Imports System.Web.Configuration
Imports System.ServiceModel
Namespace WCF
    ''' <summary>
    ''' Tells clients which authentication scheme this service expects. Application settings are
    ''' read again on every call, so a change to the configuration shows up in the next answer.
    ''' </summary>
    Public Class Discovery
        Implements IDiscovery

        Public Function GetInfo() As DiscoveryInfo Implements IDiscovery.GetInfo
            Dim rtnVal As New DiscoveryInfo()
            Dim autType = WebConfigurationManager.AppSettings("AuthenticationType")
            Dim stsName As String = WebConfigurationManager.AppSettings("SSO.STSName")
            ' AppAuth takes priority over any SSO setting. The comparison ignores case, and a
            ' missing setting (Nothing) never matches.
            If String.Equals(autType, "AppAuth", StringComparison.InvariantCultureIgnoreCase) Then
                rtnVal.AuthorizationType = AuthorizationTypeEnum.AppAuth
            Else
                ' A missing SSO.STSName becomes an empty string, so ToUpperInvariant cannot fail.
                ' Upper-casing makes the match case-insensitive: "rp-sts_adfs" selects SSO_ADFS,
                ' while an empty name selects UnKnown.
                Select Case If(stsName, String.Empty).ToUpperInvariant()
                    Case "RP-STS_ISAPI"
                        rtnVal.AuthorizationType = AuthorizationTypeEnum.SSO_ISAPI
                    Case "RP-STS_ADFS"
                        rtnVal.AuthorizationType = AuthorizationTypeEnum.SSO_ADFS
                        ' Only the ADFS case fills the two federation binding values; every other
                        ' case leaves both as Nothing.
                        rtnVal.WS2007FederationHttpBinding_IssuerAddress = WebConfigurationManager.AppSettings("SSO.WS2007FederationHttpBinding.IssuerAddress")
                        rtnVal.WS2007FederationHttpBinding_ServicePrincipalName = WebConfigurationManager.AppSettings("SSO.WS2007FederationHttpBinding.ServicePrincipalName")
                    Case Else
                        rtnVal.AuthorizationType = AuthorizationTypeEnum.UnKnown
                End Select
            End If


            Return rtnVal
        End Function
    End Class

    ''' <summary>
    ''' Plain data carrier that GetInfo fills and returns.
    ''' </summary>
    Public Class DiscoveryInfo
        Public Property AuthorizationType As AuthorizationTypeEnum
        Public Property WS2007FederationHttpBinding_IssuerAddress As String
        Public Property WS2007FederationHttpBinding_ServicePrincipalName As String
    End Class
End Namespace
