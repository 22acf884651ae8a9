' Exposes support-request operations as a service through one Albezo.BrareLia.Request instance
' made in the constructor. These cover requests by id or number, XML create, read and update, the
' lookup lists a request form needs, attachment listing and deletion, and user-defined fields.
' Each method hands its arguments over in order and returns the inner result as is; nothing is
' checked or caught here. Attachment bytes go through RequestUploadDownload instead.
Namespace WCF
Public Class Request
  Implements IRequest
  ''' <summary>
  ''' ReadOnly and set once in the constructor; every method below delegates to it.
  ''' </summary>
  Private ReadOnly _request As Albezo.BrareLia.Request
  Public Sub New()
    _request = New Albezo.BrareLia.Request()
  End Sub


    ''' <summary>
    ''' sId is ByRef so that an id assigned during the inner Add can return to the caller.
    ''' </summary>
    Public Function Add(ByRef sId As String, oApiRequest As CysaLia.ApiRequest) As WSInt32 Implements IRequest.Add
        Return _request.Add(sId, oApiRequest)
    End Function

    ''' <summary>
    ''' The XML comes first and the ByRef id second, the reverse of Add's order.
    ''' </summary>
    Public Function CreateByXML(sXML As String, ByRef sId As String) As WSInt32 Implements IRequest.CreateByXML
        Return _request.CreateByXML(sXML, sId)
    End Function

    ''' <summary>
    ''' Delete works by id and DeleteByNumber by request number; they are two separate inner calls.
    ''' </summary>
    Public Function Delete(sId As String) As WSInt32 Implements IRequest.Delete
        Return _request.Delete(sId)
    End Function

    Public Function Exists(sRequestId As String) As WSBoolean Implements IRequest.Exists
        Return _request.Exists(sRequestId)
    End Function

    ''' <summary>
    ''' GetById returns the typed BrareLia.Request.WSRequest, while GetByNumber below returns a
    ''' WSDataSet.
    ''' </summary>
    Public Function GetById(sRequestId As String) As BrareLia.Request.WSRequest Implements IRequest.GetById
        Return _request.GetById(sRequestId)
    End Function

    Public Function GetList(iRetRows As Short) As WSDataSet Implements IRequest.GetList
        Return _request.GetList(iRetRows)
    End Function

    Public Function Update(oRequest As CysaLia.ApiRequest) As WSInt32 Implements IRequest.Update
        Return _request.Update(oRequest)
    End Function

    Public Function DemandNecessary(sType As String) As WSBoolean Implements IRequest.DemandNecessary
        Return _request.DemandNecessary(sType)
    End Function

    Public Function DeleteAttachmentById(sAttachmentId As String) As WSInt32 Implements IRequest.DeleteAttachmentById
        Return _request.DeleteAttachmentById(sAttachmentId)
    End Function

    Public Function DeleteByNumber(sRequestNumber As String) As WSInt32 Implements IRequest.DeleteByNumber
        Return _request.DeleteByNumber(sRequestNumber)
    End Function

    Public Function GetByNumber(sNumber As String) As WSDataSet Implements IRequest.GetByNumber
        Return _request.GetByNumber(sNumber)
    End Function

    Public Function GetAssignees(sSearchString As String) As WSDataSet Implements IRequest.GetAssignees
        Return _request.GetAssignees(sSearchString)
    End Function

    Public Function GetAssigneesBySupportDeskId(sId As String) As WSDataSet Implements IRequest.GetAssigneesBySupportDeskId
        Return _request.GetAssigneesBySupportDeskId(sId)
    End Function

    ''' <summary>
    ''' The parameter is named sAttachmentId and is forwarded as given, returning a WSDataSet.
    ''' </summary>
    Public Function GetAttachments(sAttachmentId As String) As WSDataSet Implements IRequest.GetAttachments
        Return _request.GetAttachments(sAttachmentId)
    End Function

    ''' <summary>
    ''' GetByXML and UpdateByXML both take the XML first and the request id second.
    ''' </summary>
    Public Function GetByXML(sXML As String, sRequestId As String) As WSString Implements IRequest.GetByXML
        Return _request.GetByXML(sXML, sRequestId)
    End Function

    Public Function UpdateByXML(sXML As String, sRequestId As String) As WSInt32 Implements IRequest.UpdateByXML
        Return _request.UpdateByXML(sXML, sRequestId)
    End Function

    ''' <summary>
    ''' GetCategories is keyed by request type id, and GetSubCategories by a category id. This gives
    ''' a chain from type to category to subcategory.
    ''' </summary>
    Public Function GetCategories(sRequestTypeId As String) As WSDataSet Implements IRequest.GetCategories
        Return _request.GetCategories(sRequestTypeId)
    End Function

    ''' <summary>
    ''' The search text is combined with an initiator id; both are forwarded unchanged.
    ''' </summary>
    Public Function GetCompanies(sSearchString As String, sInitiatorid As String) As WSDataSet Implements IRequest.GetCompanies
        Return _request.GetCompanies(sSearchString, sInitiatorid)
    End Function

    Public Function GetEngagements(sCompanyId As String) As WSDataSet Implements IRequest.GetEngagements
        Return _request.GetEngagements(sCompanyId)
    End Function

    Public Function GetInitiatorName(sInitiatorId As String) As WSString Implements IRequest.GetInitiatorName
        Return _request.GetInitiatorName(sInitiatorId)
    End Function

    Public Function GetInitiators(sSearchString As String) As WSDataSet Implements IRequest.GetInitiators
        Return _request.GetInitiators(sSearchString)
    End Function

    ''' <summary>
    ''' Priorities depend on both an engagement and a product id.
    ''' </summary>
    Public Function GetPriorities(sEngagementId As String, sProductId As String) As WSDataSet Implements IRequest.GetPriorities
        Return _request.GetPriorities(sEngagementId, sProductId)
    End Function

    Public Function GetProducts(sEngagementId As String) As WSDataSet Implements IRequest.GetProducts
        Return _request.GetProducts(sEngagementId)
    End Function

    Public Function GetProductNameById(sProductId As String) As WSString Implements IRequest.GetProductNameById
        Return _request.GetProductNameById(sProductId)
    End Function

    Public Function GetProjects(sEngagementId As String, sSearchString As String) As WSDataSet Implements IRequest.GetProjects
        Return _request.GetProjects(sEngagementId, sSearchString)
    End Function

    Public Function GetRDSetInfo(sReqCode As String) As WSDataSet Implements IRequest.GetRDSetInfo
        Return _request.GetRDSetInfo(sReqCode)
    End Function

    Public Function GetResponsibles(sSearchString As String) As WSDataSet Implements IRequest.GetResponsibles
        Return _request.GetResponsibles(sSearchString)
    End Function

    ''' <summary>
    ''' Twelve string filters are forwarded by position. Customer, product, engagement and project
    ''' each come as a name-and-id pair. Any added or removed filter must change the interface, this
    ''' method and the inner call in the same order.
    ''' </summary>
    Public Function GetRequests(sCustomerName As String, sCustomerId As String, sProductName As String, sProductId As String, sEngagementName As String, sEngagementId As String, sProjectName As String, sProjectId As String, sRequestType As String, sPriorityId As String, sCategoryId As String, sSubCategoryId As String) As WSDataSet Implements IRequest.GetRequests
        Return _request.GetRequests(sCustomerName, sCustomerId, sProductName, sProductId, sEngagementName, sEngagementId, sProjectName, sProjectId, sRequestType, sPriorityId, sCategoryId, sSubCategoryId)
    End Function

    ''' <summary>
    ''' Takes the request id plus an action resource id, both passed through.
    ''' </summary>
    Public Function GetStatuses(sRequestId As String, sActionResource As String) As WSDataSet Implements IRequest.GetStatuses
        Return _request.GetStatuses(sRequestId, sActionResource)
    End Function

    Public Function GetSubCategories(sRequestCategoryId As String) As WSDataSet Implements IRequest.GetSubCategories
        Return _request.GetSubCategories(sRequestCategoryId)
    End Function

    ''' <summary>
    ''' sDefaultId and iAllowOverride are ByRef, so the inner call can return two values besides the
    ''' dataset.
    ''' </summary>
    Public Function GetSupportDesks(sEngagementId As String, ByRef sDefaultId As String, ByRef iAllowOverride As Integer) As WSDataSet Implements IRequest.GetSupportDesks
        Return _request.GetSupportDesks(sEngagementId, sDefaultId, iAllowOverride)
    End Function

    Public Function GetTypes(sEngagementId As String) As WSDataSet Implements IRequest.GetTypes
        Return _request.GetTypes(sEngagementId)
    End Function

    ''' <summary>
    ''' The order here is request id, request type, then option. This differs from Project.GetUDF,
    ''' which starts with the option.
    ''' </summary>
    Public Function GetUDF(sRequestId As String, sReqType As String, UDFOption As Base.UIBase.CPUDFReturnType) As WSString Implements IRequest.GetUDF
        Return _request.GetUDF(sRequestId, sReqType, UDFOption)
    End Function

    Public Function GetUDFCodeOptions(sReqType As String, sCodeName As String, sSearchString As String) As WSString Implements IRequest.GetUDFCodeOptions
        Return _request.GetUDFCodeOptions(sReqType, sCodeName, sSearchString)
    End Function

    ''' <summary>
    ''' GetUDFXMLStructure depends on the request type, while GetXMLStructure below takes no
    ''' arguments.
    ''' </summary>
    Public Function GetUDFXMLStructure(sReqType As String) As WSString Implements IRequest.GetUDFXMLStructure
        Return _request.GetUDFXMLStructure(sReqType)
    End Function

    ''' <summary>
    ''' Unlike Product and Project, this SaveUDF takes no needValidate flag.
    ''' </summary>
    Public Function SaveUDF(sXML As String, bypassMetadata As Base.UIBase.CPMetadataCheck) As WSInt32 Implements IRequest.SaveUDF
        Return _request.SaveUDF(sXML, bypassMetadata)
    End Function

    ''' <summary>
    ''' Returns a WSRequest built by the inner call from the XML. bNotInitialize is forwarded as is.
    ''' </summary>
    Public Function SetPropertiesByXml(sXML As String, bNotInitialize As Boolean) As BrareLia.Request.WSRequest Implements IRequest.SetPropertiesByXml
        Return _request.SetPropertiesByXml(sXML, bNotInitialize)
    End Function

    Public Function GetXMLStructure() As WSString Implements IRequest.GetXMLStructure
        Return _request.GetXMLStructure()
    End Function

    Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString Implements IRequest.GetIdByUDFText
        Return _request.GetIdByUDFText(sUDFField, sUDFValue)
    End Function

End Class
End Namespace
