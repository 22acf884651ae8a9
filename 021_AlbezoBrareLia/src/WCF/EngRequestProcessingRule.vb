Imports Albezo.CysaLia

Namespace WCF
    Public Class EngRequestProcessingRule
        Implements IEngRequestProcessingRule

        Private ReadOnly _engRequestProcessingRule As New BrareLia.EngRequestProcessingRule()

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.Add(String, ApiEngRequestProcessingRule)'
        Public Function Add(ByRef sId As String, oEngRPRule As ApiEngRequestProcessingRule) As WSInt32 Implements IEngRequestProcessingRule.Add
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.Add(String, ApiEngRequestProcessingRule)'
            Return _engRequestProcessingRule.Add(sId, oEngRPRule)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.Delete(String)'
        Public Function Delete(sId As String) As WSInt32 Implements IEngRequestProcessingRule.Delete
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.Delete(String)'
            Return _engRequestProcessingRule.Delete(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.Exists(String)'
        Public Function Exists(sId As String) As WSBoolean Implements IEngRequestProcessingRule.Exists
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.Exists(String)'
            Return _engRequestProcessingRule.Exists(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetById(String)'
        Public Function GetById(sId As String) As BrareLia.EngRequestProcessingRule.WSEngRequestProcessingRule Implements IEngRequestProcessingRule.GetById
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetById(String)'
            Return _engRequestProcessingRule.GetById(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetList(Short)'
        Public Function GetList(iRetRows As Short) As WSDataSet Implements IEngRequestProcessingRule.GetList
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetList(Short)'
            Return _engRequestProcessingRule.GetList(iRetRows)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.Update(ApiEngRequestProcessingRule)'
        Public Function Update(oEngRPRule As ApiEngRequestProcessingRule) As WSInt32 Implements IEngRequestProcessingRule.Update
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.Update(ApiEngRequestProcessingRule)'
            Return _engRequestProcessingRule.Update(oEngRPRule)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetByEngagementId(String)'
        Public Function GetByEngagementId(sEngagementId As String) As WSDataSet Implements IEngRequestProcessingRule.GetByEngagementId
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetByEngagementId(String)'
            Return _engRequestProcessingRule.GetByEngagementId(sEngagementId)
        End Function

        Public Function GetRequestTypes(sRequestTypeCode As String) As WSDataSet Implements IEngRequestProcessingRule.GetRequestTypes
            Return _engRequestProcessingRule.GetRequestTypes(sRequestTypeCode)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetXmlByEngagementId(String)'
        Public Function GetXmlByEngagementId(sEngagementId As String) As WSString Implements IEngRequestProcessingRule.GetXmlByEngagementId
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetXmlByEngagementId(String)'
            Return _engRequestProcessingRule.GetXmlByEngagementId(sEngagementId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetXMLStructure()'
        Public Function GetXMLStructure() As WSString Implements IEngRequestProcessingRule.GetXMLStructure
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.GetXMLStructure()'
            Return _engRequestProcessingRule.GetXMLStructure
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.SaveByXml(String, String)'
        Public Function SaveByXml(sEngagementId As String, sXmlRPRules As String) As WSInt32 Implements IEngRequestProcessingRule.SaveByXml
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestProcessingRule.SaveByXml(String, String)'
            Return _engRequestProcessingRule.SaveByXml(sEngagementId, sXmlRPRules)
        End Function
    End Class
End Namespace
