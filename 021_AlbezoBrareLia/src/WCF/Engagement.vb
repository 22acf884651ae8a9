Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

Namespace WCF
    Public Class Engagement
        Implements IEngagement

        Private ReadOnly _engagement As New BrareLia.Engagement()


        Public Function Add(ByRef sId As String, oEngagement As ApiEngagement) As WSInt32 Implements IEngagement.Add
            Return _engagement.Add(sId, oEngagement)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.Update(ApiEngagement)'
        Public Function Update(oEngagement As ApiEngagement) As WSInt32 Implements IEngagement.Update
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.Update(ApiEngagement)'
            Return _engagement.Update(oEngagement)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.Delete(String)'
        Public Function Delete(sId As String) As WSInt32 Implements IEngagement.Delete
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.Delete(String)'
            Return _engagement.Delete(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.Exists(String)'
        Public Function Exists(sId As String) As WSBoolean Implements IEngagement.Exists
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.Exists(String)'
            Return _engagement.Exists(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetById(String)'
        Public Function GetById(sId As String) As BrareLia.Engagement.WSEngagement Implements IEngagement.GetById
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetById(String)'
            Return _engagement.GetById(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetList(Short)'
        Public Function GetList(iRetRows As Short) As WSDataSet Implements IEngagement.GetList
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetList(Short)'
            Return _engagement.GetList(iRetRows)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetBillingOffice(String)'
        Public Function GetBillingOffice(sBillingOfficeId As String) As WSDataSet Implements IEngagement.GetBillingOffice
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetBillingOffice(String)'
            Return _engagement.GetBillingOffice(sBillingOfficeId)
        End Function

        Public Function GetByCustomerId(sCustomerId As String) As WSDataSet Implements IEngagement.GetByCustomerId
            Return _engagement.GetByCustomerId(sCustomerId)
        End Function

        Public Function GetByCustomerName(sCustomerName As String) As WSDataSet Implements IEngagement.GetByCustomerName
            Return _engagement.GetByCustomerName(sCustomerName)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetByName(String)'
        Public Function GetByName(sName As String) As WSDataSet Implements IEngagement.GetByName
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetByName(String)'
            Return _engagement.GetByName(sName)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetByUserDefinedId(String)'
        Public Function GetByUserDefinedId(sUserDefinedEngagementId As String) As BrareLia.Engagement.WSEngagement Implements IEngagement.GetByUserDefinedId
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetByUserDefinedId(String)'
            Return _engagement.GetByUserDefinedId(sUserDefinedEngagementId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetCustomerById(String)'
        Public Function GetCustomerById(sId As String) As WSDataSet Implements IEngagement.GetCustomerById
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetCustomerById(String)'
            Return _engagement.GetCustomerById(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetCustomers()'
        Public Function GetCustomers() As WSDataSet Implements IEngagement.GetCustomers
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetCustomers()'
            Return _engagement.GetCustomers()
        End Function

        Public Function GetPreferredResources(sEngagementId As String, sResourceId As String) As WSDataSet Implements IEngagement.GetPreferredResources
            Return _engagement.GetPreferredResources(sEngagementId, sResourceId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetResourcesWithEngAccess()'
        Public Function GetResourcesWithEngAccess() As WSDataSet Implements IEngagement.GetResourcesWithEngAccess
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetResourcesWithEngAccess()'
            Return _engagement.GetResourcesWithEngAccess()
        End Function


#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetStatusByBillingOfficeId(String)'
        Public Function GetStatusByBillingOfficeId(sBillingOfficeId As String) As WSDataSet Implements IEngagement.GetStatusByBillingOfficeId
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetStatusByBillingOfficeId(String)'
            Return _engagement.GetStatusByBillingOfficeId(sBillingOfficeId)
        End Function

        Public Function GetUDF(sEngagementId As String, sBillingOfficeId As String, retOption As CPUDFReturnType) As WSString Implements IEngagement.GetUDF
            Return _engagement.GetUDF(sEngagementId, sBillingOfficeId, retOption)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetUDFCodeOptions(String, String, String, String)'
        Public Function GetUDFCodeOptions(sEngagementId As String, sBillingOfficeId As String, codeName As String, searchString As String) As WSString Implements IEngagement.GetUDFCodeOptions
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetUDFCodeOptions(String, String, String, String)'
            Return _engagement.GetUDFCodeOptions(sEngagementId, sBillingOfficeId, codeName, searchString)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetWorkDefaults(String)'
        Public Function GetWorkDefaults(sId As String) As WSDataSet Implements IEngagement.GetWorkDefaults
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetWorkDefaults(String)'
            Return _engagement.GetWorkDefaults(sId)
        End Function

        Public Function HasP2AInvoice(sId As String) As WSBoolean Implements IEngagement.HasP2AInvoice
            Return _engagement.HasP2AInvoice(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.LockEngagement(String, Boolean)'
        Public Function LockEngagement(sEngagementId As String, bLock As Boolean) As WSString Implements IEngagement.LockEngagement
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.LockEngagement(String, Boolean)'
            Return _engagement.LockEngagement(sEngagementId, bLock)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.PrintBillingAddress(String, String, Integer)'
        Public Function PrintBillingAddress(sCustomerId As String, sContactID As String, iAddress As Integer) As WSString Implements IEngagement.PrintBillingAddress
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.PrintBillingAddress(String, String, Integer)'
            Return _engagement.PrintBillingAddress(sCustomerId, sContactID, iAddress)
        End Function

        Public Function SaveUDF(sxmlUDF As String, bypassMetadata As CPMetadataCheck) As WSInt32 Implements IEngagement.SaveUDF
            Return _engagement.SaveUDF(sxmlUDF, bypassMetadata)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetIdByUDFText(String, String)'
        Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString Implements IEngagement.GetIdByUDFText
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetIdByUDFText(String, String)'
            Return _engagement.GetIdByUDFText(sUDFField, sUDFValue)
        End Function

        Public Function CreateByXML(sXML As String, ByRef sId As String) As WSInt32 Implements IEngagement.CreateByXML
            Return _engagement.CreateByXML(sXML, sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.UpdateByXML(String, String)'
        Public Function UpdateByXML(sXML As String, sEngagementId As String) As WSInt32 Implements IEngagement.UpdateByXML
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.UpdateByXML(String, String)'
            Return _engagement.UpdateByXML(sXML, sEngagementId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetByXML(String, String)'
        Public Function GetByXML(sXML As String, sEngagementId As String) As WSString Implements IEngagement.GetByXML
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetByXML(String, String)'
            Return _engagement.GetByXML(sXML, sEngagementId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetXMLStructure()'
        Public Function GetXMLStructure() As WSString Implements IEngagement.GetXMLStructure
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetXMLStructure()'
            Return _engagement.GetXMLStructure()
        End Function


#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Engagement.GetBillingOffices(String)'
        Public Function GetBillingOffices(sBillingOfficeId As String) As WSDataSet Implements IEngagement.GetBillingOffices
            Return _engagement.GetBillingOffices(sBillingOfficeId)
        End Function

    End Class
End Namespace
