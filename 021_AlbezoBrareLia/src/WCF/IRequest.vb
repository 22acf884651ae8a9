' Declares the WCF service contract for request records. Clients use it to create, read, change
' and delete requests, and to fetch the lookup lists that fill in a request's fields. Writes come
' in two forms: a typed CysaLia.ApiRequest object (Add, Update) or an XML string (CreateByXML,
' UpdateByXML, SaveUDF). Reads come back wrapped in WSDataSet, WSString, WSBoolean or WSRequest.
' Many lookups are keyed by a parent id: GetEngagements by company, GetProducts, GetTypes and
' GetSupportDesks by engagement, GetSubCategories by category.
Imports System.ServiceModel

Namespace WCF

    ''' <summary>
    ''' This Namespace becomes the XML namespace of the contract and is part of every operation's
    ''' action, so changing it breaks clients built against the current value.
    ''' </summary>
    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/Request")>
    Public Interface IRequest


#Region " From ICPUI "

        ''' <summary>
        ''' sId is ByRef, which WCF turns into an in/out message part: the client sends a value and
        ''' gets back whatever the service leaves in it, alongside the WSInt32 result.
        ''' </summary>
        <OperationContract()> Function Add(ByRef sId As String, ByVal oApiRequest As CysaLia.ApiRequest) As WSInt32

        ''' <summary>
        ''' The ByRef id comes after the XML here but before the object in Add, so callers cannot
        ''' rely on one position for it.
        ''' </summary>
        <OperationContract()> Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32

        <OperationContract()> Function Delete(ByVal sId As String) As WSInt32

        <OperationContract()> Function Exists(ByVal sRequestId As String) As WSBoolean

        ''' <summary>
        ''' Input and output use different types: writes take CysaLia.ApiRequest, while this read
        ''' returns BrareLia.Request.WSRequest.
        ''' </summary>
        <OperationContract()> Function GetById(ByVal sRequestId As String) As BrareLia.Request.WSRequest

        <OperationContract()> Function GetList(ByVal iRetRows As Short) As WSDataSet

        ''' <summary>
        ''' There is no separate id parameter, so whatever identifies the record must travel inside
        ''' the object.
        ''' </summary>
        <OperationContract()> Function Update(ByVal oRequest As CysaLia.ApiRequest) As WSInt32

#End Region

        <OperationContract()> Function DemandNecessary(ByVal sType As String) As WSBoolean

        <OperationContract()> Function DeleteAttachmentById(ByVal sAttachmentId As String) As WSInt32

        <OperationContract()> Function DeleteByNumber(ByVal sRequestNumber As String) As WSInt32

        <OperationContract()> Function GetByNumber(ByVal sNumber As String) As WSDataSet

        <OperationContract()> Function GetAssignees(ByVal sSearchString As String) As WSDataSet

        <OperationContract()> Function GetAssigneesBySupportDeskId(ByVal sId As String) As WSDataSet

        <OperationContract()> Function GetAttachments(ByVal sAttachmentId As String) As WSDataSet

        <OperationContract()> Function GetByXML(ByVal sXML As String, ByVal sRequestId As String) As WSString

        <OperationContract()> Function UpdateByXML(ByVal sXML As String, ByVal sRequestId As String) As WSInt32

        <OperationContract()> Function GetCategories(ByVal sRequestTypeId As String) As WSDataSet

        <OperationContract()> Function GetCompanies(ByVal sSearchString As String, ByVal sInitiatorid As String) As WSDataSet

        <OperationContract()> Function GetEngagements(ByVal sCompanyId As String) As WSDataSet

        <OperationContract()> Function GetInitiatorName(ByVal sInitiatorId As String) As WSString

        <OperationContract()> Function GetInitiators(ByVal sSearchString As String) As WSDataSet

        ''' <summary>
        ''' sProductId has no modifier; in VB that means ByVal, the same as the explicit one beside
        ''' it.
        ''' </summary>
        <OperationContract()> Function GetPriorities(ByVal sEngagementId As String, sProductId As String) As WSDataSet

        <OperationContract()> Function GetProducts(ByVal sEngagementId As String) As WSDataSet

        <OperationContract()> Function GetProductNameById(ByVal sProductId As String) As WSString

        <OperationContract()> Function GetProjects(ByVal sEngagementId As String, ByVal sSearchString As String) As WSDataSet

        <OperationContract()> Function GetRDSetInfo(ByVal sReqCode As String) As WSDataSet

        <OperationContract()> Function GetResponsibles(ByVal sSearchString As String) As WSDataSet

        ''' <summary>
        ''' Takes twelve strings: name/id pairs for customer, product, engagement and project, then
        ''' type, priority, category and subcategory. WCF names message parts after these
        ''' parameters, so renaming or reordering them changes the wire contract.
        ''' </summary>
        <OperationContract()> Function GetRequests(ByVal sCustomerName As String, ByVal sCustomerId As String,
                                                   ByVal sProductName As String, ByVal sProductId As String, ByVal sEngagementName As String,
                                                   ByVal sEngagementId As String, ByVal sProjectName As String, ByVal sProjectId As String,
                                                   ByVal sRequestType As String, ByVal sPriorityId As String,
                                                   ByVal sCategoryId As String, ByVal sSubCategoryId As String) As WSDataSet

        <OperationContract()> Function GetStatuses(ByVal sRequestId As String, ByVal sActionResource As String) As WSDataSet

        <OperationContract()> Function GetSubCategories(ByVal sRequestCategoryId As String) As WSDataSet

        ''' <summary>
        ''' Besides the data set, two ByRef values come back to the client, a string id and an
        ''' integer, each sent as an in/out part.
        ''' </summary>
        <OperationContract()> Function GetSupportDesks(ByVal sEngagementId As String, ByRef sDefaultId As String, ByRef iAllowOverride As Integer) As WSDataSet

        <OperationContract()> Function GetTypes(ByVal sEngagementId As String) As WSDataSet

        ''' <summary>
        ''' The return option is the CPUDFReturnType enum, and WCF serializes enum members by name.
        ''' A value missing from the client's copy of the enum therefore cannot be sent.
        ''' </summary>
        <OperationContract()> Function GetUDF(ByVal sRequestId As String, ByVal sReqType As String, ByVal UDFOption As Albezo.Base.UIBase.CPUDFReturnType) As WSString

        <OperationContract()> Function GetUDFCodeOptions(ByVal sReqType As String, ByVal sCodeName As String, ByVal sSearchString As String) As WSString

        <OperationContract()> Function GetUDFXMLStructure(ByVal sReqType As String) As WSString

        ''' <summary>
        ''' The XML is saved under a CPMetadataCheck enum setting, which goes into the message with
        ''' the same by-name rule as other enums.
        ''' </summary>
        <OperationContract()> Function SaveUDF(ByVal sXML As String, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

        ''' <summary>
        ''' Builds a WSRequest from XML plus a Boolean flag and returns it, unlike UpdateByXML,
        ''' which returns a WSInt32.
        ''' </summary>
        <OperationContract()> Function SetPropertiesByXml(ByVal sXML As String, ByVal bNotInitialize As Boolean) As BrareLia.Request.WSRequest

        <OperationContract()> Function GetXMLStructure() As WSString

        ''' <summary>
        ''' Both parameters lack a modifier and so are ByVal by VB default.
        ''' </summary>
        <OperationContract()> Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString

    End Interface

End Namespace
