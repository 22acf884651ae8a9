Imports Albezo.CysaLia

Namespace WCF
    Public Class EngProjectedResource
        Implements IEngProjectedResource

        Private ReadOnly _engProjectedResource As New BrareLia.EngProjectedResource()


#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.Add(String, ApiEngProjectedResource)'
        Public Function Add(ByRef sId As String, oEngProjectedResource As ApiEngProjectedResource) As WSInt32 Implements IEngProjectedResource.Add
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.Add(String, ApiEngProjectedResource)'
            Return _engProjectedResource.Add(sId, oEngProjectedResource)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.Delete(String)'
        Public Function Delete(sId As String) As WSInt32 Implements IEngProjectedResource.Delete
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.Delete(String)'
            Return _engProjectedResource.Delete(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.Exists(String)'
        Public Function Exists(sId As String) As WSBoolean Implements IEngProjectedResource.Exists
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.Exists(String)'
            Return _engProjectedResource.Exists(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.GetByEngagementId(String)'
        Public Function GetByEngagementId(sEngagementId As String) As WSDataSet Implements IEngProjectedResource.GetByEngagementId
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.GetByEngagementId(String)'
            Return _engProjectedResource.GetByEngagementId(sEngagementId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.GetById(String)'
        Public Function GetById(sId As String) As BrareLia.EngProjectedResource.WSEngProjectedResource Implements IEngProjectedResource.GetById
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.GetById(String)'
            Return _engProjectedResource.GetById(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.GetList(Short)'
        Public Function GetList(iRetRows As Short) As WSDataSet Implements IEngProjectedResource.GetList
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.GetList(Short)'
            Return _engProjectedResource.GetList(iRetRows)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.Update(ApiEngProjectedResource)'
        Public Function Update(oEngProjectedResource As ApiEngProjectedResource) As WSInt32 Implements IEngProjectedResource.Update
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngProjectedResource.Update(ApiEngProjectedResource)'
            Return _engProjectedResource.Update(oEngProjectedResource)
        End Function

    End Class
End Namespace
