Imports Albezo.CysaLia

Namespace WCF
    Public Class EngRequestSLA
        Implements IEngRequestSLA

        Private ReadOnly _engRequestSla As New BrareLia.EngRequestSLA()

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.Add(String, ApiEngRequestSLA)'
        Public Function Add(ByRef sId As String, oEngRequestSLA As ApiEngRequestSLA) As WSInt32 Implements IEngRequestSLA.Add
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.Add(String, ApiEngRequestSLA)'
            Return _engRequestSla.Add(sId, oEngRequestSLA)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.Delete(String)'
        Public Function Delete(sId As String) As WSInt32 Implements IEngRequestSLA.Delete
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.Delete(String)'
            Return _engRequestSla.Delete(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.Exists(String)'
        Public Function Exists(sId As String) As WSBoolean Implements IEngRequestSLA.Exists
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.Exists(String)'
            Return _engRequestSla.Exists(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.GetByEngagementId(String)'
        Public Function GetByEngagementId(sEngagementId As String) As WSDataSet Implements IEngRequestSLA.GetByEngagementId
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.GetByEngagementId(String)'
            Return _engRequestSla.GetByEngagementId(sEngagementId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.GetById(String)'
        Public Function GetById(sId As String) As BrareLia.EngRequestSLA.WSEngRequestSLA Implements IEngRequestSLA.GetById
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.GetById(String)'
            Return _engRequestSla.GetById(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.GetList(Short)'
        Public Function GetList(iRetRows As Short) As WSDataSet Implements IEngRequestSLA.GetList
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.GetList(Short)'
            Return _engRequestSla.GetList(iRetRows)
        End Function
#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.GetProducts()'
        Public Function GetProducts() As WSDataSet Implements IEngRequestSLA.GetProducts
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.GetProducts()'
            Return _engRequestSla.GetProducts()
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.Update(ApiEngRequestSLA)'
        Public Function Update(oEngRequestSLA As ApiEngRequestSLA) As WSInt32 Implements IEngRequestSLA.Update
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'EngRequestSLA.Update(ApiEngRequestSLA)'
            Return _engRequestSla.Update(oEngRequestSLA)
        End Function
    End Class
End Namespace
