' Exposes resource operations as a service by delegating each method to one
' Albezo.BrareLia.Resource instance made in the constructor. These include create, read, update
' and delete, XML create and update, workgroups, rates, login, roles and password updates,
' unassignment and user-defined fields. Arguments go through in order and the inner result is
' returned unchanged. Create methods return the new id through a ByRef string.
Namespace WCF
Public Class Resource
  Implements IResource
  ''' <summary>
  ''' ReadOnly and set only in the constructor, so one inner object serves every call.
  ''' </summary>
  Private ReadOnly _resource As Albezo.BrareLia.Resource
  Public Sub New()
    _resource = New Albezo.BrareLia.Resource()
  End Sub

    ''' <summary>
    ''' sId is ByRef and comes first, so an id assigned by the inner Add can reach the caller.
    ''' </summary>
    Public Function Add(ByRef sId As String, oResource As CysaLia.ApiResource) As WSInt32 Implements IResource.Add
        Return _resource.Add(sId, oResource)
    End Function

    Public Function Delete(sId As String) As WSInt32 Implements IResource.Delete
        Return _resource.Delete(sId)
    End Function

    Public Function Exists(sId As String) As WSBoolean Implements IResource.Exists
        Return _resource.Exists(sId)
    End Function

    Public Function GetById(sId As String) As BrareLia.Resource.WSResource Implements IResource.GetById
        Return _resource.GetById(sId)
    End Function

    Public Function GetList(iRetRows As Short) As WSDataSet Implements IResource.GetList
        Return _resource.GetList(iRetRows)
    End Function

    Public Function Update(oResource As CysaLia.ApiResource) As WSInt32 Implements IResource.Update
        Return _resource.Update(oResource)
    End Function

    ''' <summary>
    ''' CanUnassign and UnassignResource both take a resource id and a date. The latter also
    ''' forwards bCheckIfUnassigned unchanged.
    ''' </summary>
    Public Function CanUnassign(sResourceId As String, dEffDate As Date) As WSInt32 Implements IResource.CanUnassign
        Return _resource.CanUnassign(sResourceId, dEffDate)
    End Function

    ''' <summary>
    ''' Both the workgroup id and the workgroup name are forwarded; this layer does not choose
    ''' between them.
    ''' </summary>
    Public Function GetAllByWorkgroup(sWorkgroupId As String, sWorkgroupName As String) As WSDataSet Implements IResource.GetAllByWorkgroup
        Return _resource.GetAllByWorkgroup(sWorkgroupId, sWorkgroupName)
    End Function

    Public Function GetAllNames() As WSDataSet Implements IResource.GetAllNames
        Return _resource.GetAllNames()
    End Function

    Public Function GetByXML(sXML As String, sResourceId As String) As WSString Implements IResource.GetByXML
        Return _resource.GetByXML(sXML, sResourceId)
    End Function

    ''' <summary>
    ''' Passes the three name parts in first, middle, last order.
    ''' </summary>
    Public Function GetFullName(sFirstName As String, sMiddleName As String, sLastName As String) As WSString Implements IResource.GetFullName
        Return _resource.GetFullName(sFirstName, sMiddleName, sLastName)
    End Function

    ''' <summary>
    ''' The rate id comes before the resource id here; ResourceRate.GetById takes them in the same
    ''' order.
    ''' </summary>
    Public Function GetRate(sResourceRateId As String, sResourceId As String) As WSString Implements IResource.GetRate
        Return _resource.GetRate(sResourceRateId, sResourceId)
    End Function

    Public Function GetResourceIdsByName(sResourceName As String, sNameFormat As String) As WSDataSet Implements IResource.GetResourceIdsByName
        Return _resource.GetResourceIdsByName(sResourceName, sNameFormat)
    End Function


    Public Function GetResourcesByUserDefinedId(sUserDefinedId As String) As WSDataSet Implements IResource.GetResourcesByUserDefinedId
      Return _resource.GetResourcesByUserDefinedId(sUserDefinedId)
    End Function

    Public Function GetResTypes() As WSDataSet Implements IResource.GetResTypes
        Return _resource.GetResTypes()
    End Function

    ''' <summary>
    ''' retOption is a Byte here, not the CPUDFReturnType enum that Product, Project and Request
    ''' use, so callers pass the raw value.
    ''' </summary>
    Public Function GetUDF(sWorkgroupId As String, sActionResourceId As String, sResourceId As String, retOption As Byte) As WSString Implements IResource.GetUDF
        Return _resource.GetUDF(sWorkgroupId, sActionResourceId, sResourceId, retOption)
    End Function

    Public Function GetUDFCodeOptions(sResourceId As String, sCodeName As String, sSearchString As String) As WSString Implements IResource.GetUDFCodeOptions
        Return _resource.GetUDFCodeOptions(sResourceId, sCodeName, sSearchString)
    End Function

    Public Function GetWorkgroupInfo(ResId As String) As WSDataSet Implements IResource.GetWorkgroupInfo
        Return _resource.GetWorkgroupInfo(ResId)
    End Function

    Public Function GetXMLStructure() As WSString Implements IResource.GetXMLStructure
        Return _resource.GetXMLStructure()
    End Function

    Public Function UnassignResource(sResourceId As String, dEffectiveDate As Date, bCheckIfUnassigned As Boolean) As WSInt32 Implements IResource.UnassignResource
        Return _resource.UnassignResource(sResourceId, dEffectiveDate, bCheckIfUnassigned)
    End Function

    Public Function UpdateByXML(sXML As String, sResourceId As String) As WSInt32 Implements IResource.UpdateByXML
        Return _resource.UpdateByXML(sXML, sResourceId)
    End Function

    Public Function UpdateLoginInfo(sId As String, sNtLogin As String) As WSInt32 Implements IResource.UpdateLoginInfo
        Return _resource.UpdateLoginInfo(sId, sNtLogin)
    End Function

    ''' <summary>
    ''' Rates are sent as one XML string. UpdateRolesAndFeatures below likewise takes roles and
    ''' features as plain strings.
    ''' </summary>
    Public Function UpdateRates(sRateXML As String) As WSInt32 Implements IResource.UpdateRates
        Return _resource.UpdateRates(sRateXML)
    End Function

    Public Function UpdateRolesAndFeatures(sResourceId As String, sRoles As String, sFeatures As String) As WSInt32 Implements IResource.UpdateRolesAndFeatures
        Return _resource.UpdateRolesAndFeatures(sResourceId, sRoles, sFeatures)
    End Function

    ''' <summary>
    ''' The password string is forwarded exactly as received; this layer does not transform it.
    ''' </summary>
    Public Function UpdateWebPassword(sResourceId As String, sPassword As String) As WSInt32 Implements IResource.UpdateWebPassword
        Return _resource.UpdateWebPassword(sResourceId, sPassword)
    End Function

    ''' <summary>
    ''' Returns a WSResource built by the inner call from the XML. bNotInitialize is passed through.
    ''' </summary>
    Public Function SetPropertiesByXml(sXML As String, bNotInitialize As Boolean) As BrareLia.Resource.WSResource Implements IResource.SetPropertiesByXml
        Return _resource.SetPropertiesByXml(sXML, bNotInitialize)
    End Function

    Public Function CreateByXML(sXML As String, ByRef sId As String) As WSInt32 Implements IResource.CreateByXML
        Return _resource.CreateByXML(sXML, sId)
    End Function

    ''' <summary>
    ''' The only method here that returns a WSDate, keyed by resource id.
    ''' </summary>
    Public Function GetDefaultEffDate(sResourceId As String) As WSDate Implements IResource.GetDefaultEffDate
        Return _resource.GetDefaultEffDate(sResourceId)
    End Function

    Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString Implements IResource.GetIdByUDFText
        Return _resource.GetIdByUDFText(sUDFField, sUDFValue)
    End Function

    ''' <summary>
    ''' Takes the XML and the metadata-check option but no validate flag, matching Request.SaveUDF.
    ''' </summary>
    Public Function SaveUDF(sXML As String, bypassMetadata As Base.UIBase.CPMetadataCheck) As WSInt32 Implements IResource.SaveUDF
        Return _resource.SaveUDF(sXML, bypassMetadata)
    End Function

End Class
End Namespace
