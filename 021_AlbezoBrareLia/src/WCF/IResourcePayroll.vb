' Declares a three-operation WCF contract for resource payroll: read by id into a
' WSResourcePayroll, update from a CysaLia.ApiResourcePayroll, and build a WSResourcePayroll from
' XML.
Imports System.ServiceModel

Namespace WCF
    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/ResourcePayroll")>
    Public Interface IResourcePayroll

        <OperationContract()> Function GetById(ByVal sId As String) As BrareLia.ResourcePayroll.WSResourcePayroll

        <OperationContract()> Function Update(ByVal oResourcePayroll As CysaLia.ApiResourcePayroll) As WSInt32

        <OperationContract()> Function SetPropertiesByXML(ByVal sXML As String, ByVal bNotInitialize As Boolean) As BrareLia.ResourcePayroll.WSResourcePayroll

    End Interface

End Namespace
