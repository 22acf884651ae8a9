Namespace WCF
    Public Class EngSplitBillingRule
        Implements IEngSplitBillingRule


        Private ReadOnly _engSplitBillingRule As New BrareLia.EngSplitBillingRule()


        Public Function GetById(sId As String) As BrareLia.EngSplitBillingRule.WSEngSplitBillingRule Implements IEngSplitBillingRule.GetById
            Return _engSplitBillingRule.GetById(sId)
        End Function

        Public Function GetByMainEngagementId(sEngagementId As String) As WSString Implements IEngSplitBillingRule.GetByMainEngagementId
            Return _engSplitBillingRule.GetByMainEngagementId(sEngagementId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngSplitBillingRule.GetXMLStructure()'
        Public Function GetXMLStructure() As WSString Implements IEngSplitBillingRule.GetXMLStructure
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngSplitBillingRule.GetXMLStructure()'
            Return _engSplitBillingRule.GetXMLStructure()
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngSplitBillingRule.Save(String, String)'
        Public Function Save(sMainEngagementId As String, sXmlEngSplitBillingRules As String) As WSInt32 Implements IEngSplitBillingRule.Save
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngSplitBillingRule.Save(String, String)'
            Return _engSplitBillingRule.Save(sMainEngagementId, sXmlEngSplitBillingRules)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngSplitBillingRule.GetSplitEngagementId(String, String)'
        Public Function GetSplitEngagementId(sEngagementId As String, sCustomerId As String) As WSString Implements IEngSplitBillingRule.GetSplitEngagementId
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngSplitBillingRule.GetSplitEngagementId(String, String)'
            Return _engSplitBillingRule.GetSplitEngagementId(sEngagementId, sCustomerId)
        End Function
    End Class
End Namespace
