' Declares a three-operation WCF contract for a resource address: read by id into a
' WSResourceAddress, update from a CysaLia.ApiResourceAddress, and build a WSResourceAddress from
' XML.
Imports System.ServiceModel

Namespace WCF
    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/ResourceAddress")>
    Public Interface IResourceAddress

        <OperationContract()> Function GetById(ByVal sId As String) As BrareLia.ResourceAddress.WSResourceAddress

        <OperationContract()> Function Update(ByVal oResourceAddress As CysaLia.ApiResourceAddress) As WSInt32

        <OperationContract()> Function SetPropertiesByXML(ByVal sXML As String, ByVal bNotInitialize As Boolean) As BrareLia.ResourceAddress.WSResourceAddress

    End Interface

End Namespace
