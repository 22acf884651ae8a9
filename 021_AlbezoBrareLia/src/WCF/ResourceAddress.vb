' Exposes resource-address read, update and XML-to-object calls by forwarding each one unchanged
' to a single BrareLia.ResourceAddress instance built in the constructor.
Namespace WCF
Public Class ResourceAddress
  Implements IResourceAddress
  Private ReadOnly _resourceAddress As BrareLia.ResourceAddress

  Public Sub New()
    _resourceAddress = New BrareLia.ResourceAddress()
  End Sub


    Public Function GetById(sId As String) As BrareLia.ResourceAddress.WSResourceAddress Implements IResourceAddress.GetById
        Return _resourceAddress.GetById(sId)
    End Function

    Public Function Update(oResourceAddress As CysaLia.ApiResourceAddress) As WSInt32 Implements IResourceAddress.Update
        Return _resourceAddress.Update(oResourceAddress)
    End Function

    ''' <summary>
    ''' Returns a WSResourceAddress filled by the inner call from the XML. The bNotInitialize flag
    ''' is forwarded as given.
    ''' </summary>
    Public Function SetPropertiesByXML(sXML As String, bNotInitialize As Boolean) As BrareLia.ResourceAddress.WSResourceAddress Implements IResourceAddress.SetPropertiesByXML
        Return _resourceAddress.SetPropertiesByXML(sXML, bNotInitialize)
    End Function
End Class
End Namespace
