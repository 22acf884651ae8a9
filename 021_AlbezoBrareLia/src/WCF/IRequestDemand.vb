' Declares a two-operation WCF contract: a list whose row count is a Short (at most 32767) and a
' lookup by request id that returns a WSString.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/RequestDemand")>
    Public Interface IRequestDemand

        <OperationContract()> Function GetList(ByVal iRetRows As Short) As WSDataSet

        <OperationContract()> Function GetByRequestId(ByVal sRequestId As String) As WSString

    End Interface

End Namespace
