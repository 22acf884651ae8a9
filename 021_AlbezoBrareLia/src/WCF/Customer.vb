Imports System.Data
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

Namespace WCF
    ''' <summary>
    ''' WCF endpoint for customers. It has no logic of its own: each operation returns whatever
    ''' BrareLia.Customer produces for the same arguments.
    ''' </summary>
    Public Class Customer
        Implements ICustomer

        ''' <summary>
        ''' Created with the service object and reused by every operation below.
        ''' </summary>
        Private ReadOnly _customer As New BrareLia.Customer()


        ''' <summary>
        ''' Unlike Contact.AddContact, the ByRef id comes first here. Any value the business class
        ''' sets in sId reaches the caller.
        ''' </summary>
        Public Function Add(ByRef sId As String, oCustomer As ApiCustomer) As WSInt32 Implements ICustomer.Add
            Return _customer.Add(sId, oCustomer)
        End Function

        Public Function Delete(sId As String) As WSInt32 Implements ICustomer.Delete
            Return _customer.Delete(sId)
        End Function

        Public Function Exists(sId As String) As WSBoolean Implements ICustomer.Exists
            Return _customer.Exists(sId)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Customer.GetCampaigns()'
        ''' <summary>
        ''' Takes no input; the campaign list comes entirely from the business class.
        ''' </summary>
        Public Function GetCampaigns() As WSDataSet Implements ICustomer.GetCampaigns
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Customer.GetCampaigns()'
            Return _customer.GetCampaigns()
        End Function

        Public Function GetById(sId As String) As BrareLia.Customer.WSCustomer Implements ICustomer.GetById
            Return _customer.GetById(sId)
        End Function

        ''' <summary>
        ''' iRetRows is a Short, so values above 32767 cannot be passed. The value is forwarded
        ''' untouched.
        ''' </summary>
        Public Function GetList(iRetRows As Short) As WSDataSet Implements ICustomer.GetList
            Return _customer.GetList(iRetRows)
        End Function

#Disable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Customer.GetResourcesByUserDefinedId(String)'
        Public Function GetResourcesByUserDefinedId(sUserDefinedId As String) As WSDataSet Implements ICustomer.GetResourcesByUserDefinedId
#Enable Warning CS1591 ' Missing XML comment for publicly visible type or member 'Customer.GetResourcesByUserDefinedId(String)'
            Return _customer.GetResourcesByUserDefinedId(sUserDefinedId)
        End Function

        ''' <summary>
        ''' Returns the customer, and any DataSet the business class assigns to retDataSet also
        ''' reaches the caller through the ByRef parameter.
        ''' </summary>
        Public Function GetByUserDefinedId(userDefinedCusomertId As String, ByRef retDataSet As DataSet) As BrareLia.Customer.WSCustomer Implements ICustomer.GetByUserDefinedId
            Return _customer.GetByUserDefinedId(userDefinedCusomertId, retDataSet)
        End Function

        Public Function Update(oCustomer As ApiCustomer) As WSInt32 Implements ICustomer.Update
            Return _customer.Update(oCustomer)
        End Function

        ''' <summary>
        ''' retOption selects the form of the returned user-defined field data. entityId and
        ''' actionResourceId are forwarded as given.
        ''' </summary>
        Public Function GetUDF(retOption As CPUDFReturnType, entityId As String, actionResourceId As String) As WSString Implements ICustomer.GetUDF
            Return _customer.GetUDF(retOption, entityId, actionResourceId)
        End Function

        ''' <summary>
        ''' All three strings reach the business class unchanged, so how searchString filters the
        ''' options is decided there.
        ''' </summary>
        Public Function GetUDFCodeOptions(sCustomerId As String, codeName As String, searchString As String) As WSString Implements ICustomer.GetUDFCodeOptions
            Return _customer.GetUDFCodeOptions(sCustomerId, codeName, searchString)
        End Function

        ''' <summary>
        ''' needValidate and bypassMetadata are forwarded as they arrive, so whether the UDF XML is
        ''' checked before saving is decided by the business class from these flags.
        ''' </summary>
        Public Function SaveUDF(sxmlUDF As String, needValidate As Boolean, bypassMetadata As CPMetadataCheck) As WSInt32 Implements ICustomer.SaveUDF
            Return _customer.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
        End Function

        ''' <summary>
        ''' Returns the WSCustomer that the business class builds from the XML.
        ''' </summary>
        Public Function SetPropertiesByXml(sXML As String) As BrareLia.Customer.WSCustomer Implements ICustomer.SetPropertiesByXml
            Return _customer.SetPropertiesByXml(sXML)
        End Function

        Public Function GetXMLStructure() As WSString Implements ICustomer.GetXMLStructure
            Return _customer.GetXMLStructure()
        End Function

        ''' <summary>
        ''' One of two contact queries. This one goes by customer id; the next goes by customer name
        ''' together with the contact's first and last name.
        ''' </summary>
        Public Function GetContactsByCustomerId(sId As String) As WSDataSet Implements ICustomer.GetContactsByCustomerId
            Return _customer.GetContactsByCustomerId(sId)
        End Function

        Public Function GetContactsbyCustomerName(customerName As String, contactFirstName As String, contactLastName As String) As WSDataSet Implements ICustomer.GetContactsbyCustomerName
            Return _customer.GetContactsbyCustomerName(customerName, contactFirstName, contactLastName)
        End Function

        ''' <summary>
        ''' Creates from XML, and the id comes back through the ByRef sId.
        ''' </summary>
        Public Function CreateByXML(sXML As String, ByRef sId As String) As WSInt32 Implements ICustomer.CreateByXML
            Return _customer.CreateByXML(sXML, sId)
        End Function

        ''' <summary>
        ''' The target customer id travels separately from the XML payload.
        ''' </summary>
        Public Function UpdateByXML(sXML As String, sCustomerId As String) As WSInt32 Implements ICustomer.UpdateByXML
            Return _customer.UpdateByXML(sXML, sCustomerId)
        End Function

        ''' <summary>
        ''' Finds an id from a user-defined field name and value, with both forwarded unchanged.
        ''' </summary>
        Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString Implements ICustomer.GetIdByUDFText
            Return _customer.GetIdByUDFText(sUDFField, sUDFValue)
        End Function

        ''' <summary>
        ''' Both the XML and the customer id go to the business class, which builds the returned
        ''' string.
        ''' </summary>
        Public Function GetByXML(sXML As String, sCustomerId As String) As WSString Implements ICustomer.GetByXML
            Return _customer.GetByXML(sXML, sCustomerId)
        End Function
    End Class
End Namespace
