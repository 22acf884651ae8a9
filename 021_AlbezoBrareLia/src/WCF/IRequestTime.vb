' Declares the WCF contract for time entries linked to requests. It offers typed Add, Update and
' Delete, XML-based create, read and update, and queries by request, by resource or across a
' period. Submit and ApproveOrReject take a resource and a date range rather than a single entry
' id.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/RequestTime")>
    Public Interface IRequestTime

        ''' <summary>
        ''' sId is ByRef, so WCF sends it both ways and the client receives the value the service
        ''' sets.
        ''' </summary>
        <OperationContract()> Function Add(ByRef sId As String, ByVal oRequestTime As CysaLia.ApiRequestTime) As WSInt32

        <OperationContract()> Function Update(ByVal oRequestTime As CysaLia.ApiRequestTime) As WSInt32

        <OperationContract()> Function Delete(ByVal sId As String) As WSInt32

        <OperationContract()> Function Exists(ByVal sId As String) As WSBoolean

        <OperationContract()> Function GetById(ByVal sId As String) As BrareLia.RequestTime.WSRequestTime

        ''' <summary>
        ''' The contract does not check that the start date precedes the end date; each Date is a
        ''' System.DateTime sent as xs:dateTime.
        ''' </summary>
        <OperationContract()> Function GetByRequest(ByVal sRequestId As String, ByVal daStartDate As Date, ByVal daEndDate As Date) As WSDataSet

        <OperationContract()> Function GetByRes(ByVal sResourceId As String, ByVal daStartDate As Date, ByVal daEndDate As Date) As WSDataSet

        <OperationContract()> Function GetIdsWithinPeriod(ByVal daStartDate As Date, ByVal daEndDate As Date) As WSDataSet

        <OperationContract()> Function GetList(ByVal iRetRows As Short) As WSDataSet

        <OperationContract()> Function Submit(ByVal sResourceId As String, ByVal daStartDate As Date, ByVal daEndDate As Date) As WSInt32

        ''' <summary>
        ''' One operation covers both outcomes: the Boolean bAction selects which, and sReason
        ''' travels with either one.
        ''' </summary>
        <OperationContract()> Function ApproveOrReject(ByVal sResourceId As String, ByVal sRequestId As String, ByVal daStartDate As Date, ByVal daEndDate As Date, ByVal bAction As Boolean, ByVal sReason As String) As WSInt32

        <OperationContract()> Function GetByXML(ByVal sXML As String, ByVal sRequestTimeId As String) As WSString

        <OperationContract()> Function GetXMLStructure() As WSString

        <OperationContract()> Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32

        <OperationContract()> Function UpdateByXML(ByVal sXML As String, ByVal sRequestTimeId As String) As WSInt32

    End Interface

End Namespace
