' Declares the WCF contract for resource rates: add with a ByRef id sent both ways, read, update,
' build from XML and fetch the XML structure.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/ResourceRate")>
    Public Interface IResourceRate

        <OperationContract()> Function Add(ByRef sId As String, ByVal oResourceRate As CysaLia.ApiResourceRate) As WSInt32

        ''' <summary>
        ''' Needs both the rate id and the resource id; sResourceId has no modifier and is therefore
        ''' ByVal.
        ''' </summary>
        <OperationContract()> Function GetById(ByVal sId As String, sResourceId As String) As BrareLia.ResourceRate.WSResourceRate

        <OperationContract()> Function Update(ByVal oResourceRate As CysaLia.ApiResourceRate) As WSInt32

        <OperationContract()> Function SetPropertiesByXML(ByVal sXML As String, ByVal bNotInitialize As Boolean) As BrareLia.ResourceRate.WSResourceRate

        <OperationContract()> Function GetXMLStructure() As WSString

    End Interface

End Namespace
