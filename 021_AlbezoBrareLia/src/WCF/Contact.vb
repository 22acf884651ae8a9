Namespace WCF
    ''' <summary>
    ''' WCF endpoint for contacts. Each operation passes its arguments unchanged to one
    ''' BrareLia.Contact and returns that object's result, so validation and data access happen
    ''' there.
    ''' </summary>
    Public Class Contact
        Implements IContact


        ''' <summary>
        ''' Created together with the service object and shared by all of its operations. How long
        ''' it lives follows the WCF instancing of this class.
        ''' </summary>
        Private ReadOnly _contact As New BrareLia.Contact()

        Public Function Exists(sId As String) As WSBoolean Implements IContact.Exists
            Return _contact.Exists(sId)
        End Function

        Public Function CheckCustomerReference(sCustomerId As String) As WSBoolean Implements IContact.CheckCustomerReference
            Return _contact.CheckCustomerReference(sCustomerId)
        End Function

        Public Function GetContacts(sCustomerId As String) As WSDataSet Implements IContact.GetContacts
            Return _contact.GetContacts(sCustomerId)
        End Function

        Public Function GetContact(sContactId As String) As BrareLia.Contact.WSContact Implements IContact.GetContact
            Return _contact.GetContact(sContactId)
        End Function

        ''' <summary>
        ''' sId is ByRef, so any id the business class assigns to it is passed back to the caller.
        ''' </summary>
        Public Function AddContact(oContact As CysaLia.ApiContact, ByRef sId As String) As WSInt32 Implements IContact.AddContact
            Return _contact.AddContact(oContact, sId)
        End Function

        Public Function UpdateContact(oContact As CysaLia.ApiContact) As WSInt32 Implements IContact.UpdateContact
            Return _contact.UpdateContact(oContact)
        End Function

        Public Function DeleteContact(sContactId As String) As WSInt32 Implements IContact.DeleteContact
            Return _contact.DeleteContact(sContactId)
        End Function

        ''' <summary>
        ''' Creates from an XML document. As with AddContact, the id comes back through sId.
        ''' </summary>
        Public Function CreateByXML(sXML As String, ByRef sId As String) As WSInt32 Implements IContact.CreateByXML
            Return _contact.CreateByXML(sXML, sId)
        End Function

        ''' <summary>
        ''' The target contact id is passed separately from the XML payload. Both are forwarded
        ''' exactly as received.
        ''' </summary>
        Public Function UpdateByXML(sXML As String, sContactId As String) As WSInt32 Implements IContact.UpdateByXML
            Return _contact.UpdateByXML(sXML, sContactId)
        End Function

        ''' <summary>
        ''' Looks up an id by a user-defined field name and value. Both strings go through
        ''' unchanged, so the matching rules belong to BrareLia.Contact.
        ''' </summary>
        Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString Implements IContact.GetIdByUDFText
            Return _contact.GetIdByUDFText(sUDFField, sUDFValue)
        End Function

        Public Function GetXMLStructure() As WSString Implements IContact.GetXMLStructure
            Return _contact.GetXMLStructure()
        End Function

        Public Function GetByXML(sXML As String, sContactId As String) As WSString Implements IContact.GetByXML
            Return _contact.GetByXML(sXML, sContactId)
        End Function

        ''' <summary>
        ''' Returns the WSContact that the business class builds from sXML.
        ''' </summary>
        Public Function SetPropertiesByXml(sXML As String) As BrareLia.Contact.WSContact Implements IContact.SetPropertiesByXml
            Return _contact.SetPropertiesByXml(sXML)
        End Function
    End Class
End Namespace
