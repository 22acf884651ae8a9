' Exposes resource-rate create, read, update and XML calls by forwarding each one unchanged to one
' BrareLia.ResourceRate instance built in the constructor.
Namespace WCF
Public Class ResourceRate
  Implements IResourceRate
  Private ReadOnly _resourceRate As BrareLia.ResourceRate

  Public Sub New()
    _resourceRate = New BrareLia.ResourceRate()
  End Sub


    ''' <summary>
    ''' sId is ByRef so that an id assigned by the inner Add can return to the caller.
    ''' </summary>
    Public Function Add(ByRef sId As String, oResourceRate As CysaLia.ApiResourceRate) As WSInt32 Implements IResourceRate.Add
        Return _resourceRate.Add(sId, oResourceRate)
    End Function

    ''' <summary>
    ''' A rate is fetched by its own id together with the resource id, in that order.
    ''' </summary>
    Public Function GetById(sId As String, sResourceId As String) As BrareLia.ResourceRate.WSResourceRate Implements IResourceRate.GetById
        Return _resourceRate.GetById(sId, sResourceId)
    End Function

    Public Function Update(oResourceRate As CysaLia.ApiResourceRate) As WSInt32 Implements IResourceRate.Update
        Return _resourceRate.Update(oResourceRate)
    End Function

    Public Function SetPropertiesByXML(sXML As String, bNotInitialize As Boolean) As BrareLia.ResourceRate.WSResourceRate Implements IResourceRate.SetPropertiesByXML
        Return _resourceRate.SetPropertiesByXML(sXML, bNotInitialize)
    End Function

    ''' <summary>
    ''' Takes no input and returns the XML structure string from the inner object.
    ''' </summary>
    Public Function GetXMLStructure() As WSString Implements IResourceRate.GetXMLStructure
        Return _resourceRate.GetXMLStructure()
    End Function
End Class
End Namespace
