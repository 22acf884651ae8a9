' Declares the WCF contract for resource records. Beyond the typed add, read, update and delete
' set, it covers XML-based create, read and update, name and workgroup lookups, user-defined
' fields, rates, login, roles and passwords. UpdateRates and UpdateRolesAndFeatures take raw
' strings whose format the contract does not define. CanUnassign, UnassignResource and
' GetDefaultEffDate each involve an effective date.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/Resource")>
    Public Interface IResource

#Region " From ICPUI "

        ''' <summary>
        ''' sId is ByRef, so WCF sends it both ways and returns the value the service sets.
        ''' </summary>
        <OperationContract()> Function Add(ByRef sId As String, ByVal oResource As CysaLia.ApiResource) As WSInt32

        <OperationContract()> Function Delete(ByVal sId As String) As WSInt32

        <OperationContract()> Function Exists(ByVal sId As String) As WSBoolean

        <OperationContract()> Function GetById(ByVal sId As String) As BrareLia.Resource.WSResource

        <OperationContract()> Function GetList(ByVal iRetRows As Short) As WSDataSet

        <OperationContract()> Function Update(ByVal oResource As CysaLia.ApiResource) As WSInt32

#End Region

        ''' <summary>
        ''' Returns a WSInt32 rather than a WSBoolean, so callers get a number, not a yes/no value.
        ''' </summary>
        <OperationContract()> Function CanUnassign(ByVal sResourceId As String, ByVal dEffDate As Date) As WSInt32

        ''' <summary>
        ''' Takes both a workgroup id and a workgroup name as separate strings.
        ''' </summary>
        <OperationContract()> Function GetAllByWorkgroup(ByVal sWorkgroupId As String, ByVal sWorkgroupName As String) As WSDataSet

        <OperationContract()> Function GetAllNames() As WSDataSet

        <OperationContract()> Function GetByXML(ByVal sXML As String, ByVal sResourceId As String) As WSString

        ''' <summary>
        ''' Takes the three name parts separately and returns a single WSString.
        ''' </summary>
        <OperationContract()> Function GetFullName(ByVal sFirstName As String, ByVal sMiddleName As String, ByVal sLastName As String) As WSString

        <OperationContract()> Function GetRate(ByVal sResourceRateId As String, ByVal sResourceId As String) As WSString

        ''' <summary>
        ''' sNameFormat is a free string passed next to the name; the contract places no limit on
        ''' its values.
        ''' </summary>
        <OperationContract()> Function GetResourceIdsByName(ByVal sResourceName As String, ByVal sNameFormat As String) As WSDataSet

        <OperationContract()> Function GetResourcesByUserDefinedId(ByVal sUserDefinedId As String) As WSDataSet

        <OperationContract()> Function GetResTypes() As WSDataSet

        ''' <summary>
        ''' retOption is a Byte (0 to 255), unlike IRequest.GetUDF, which takes the CPUDFReturnType
        ''' enum. The ids come in the order workgroup, acting resource, resource.
        ''' </summary>
        <OperationContract()> Function GetUDF(ByVal sWorkgroupId As String, ByVal sActionResourceId As String, ByVal sResourceId As String, ByVal retOption As Byte) As WSString

        <OperationContract()> Function GetUDFCodeOptions(ByVal sResourceId As String, ByVal sCodeName As String, ByVal sSearchString As String) As WSString

        <OperationContract()> Function GetWorkgroupInfo(ByVal ResId As String) As WSDataSet

        <OperationContract()> Function GetXMLStructure() As WSString

        ''' <summary>
        ''' The Boolean bCheckIfUnassigned is passed together with the resource id and the effective
        ''' date.
        ''' </summary>
        <OperationContract()> Function UnassignResource(ByVal sResourceId As String, ByVal dEffectiveDate As Date, ByVal bCheckIfUnassigned As Boolean) As WSInt32

        <OperationContract()> Function UpdateByXML(ByVal sXML As String, ByVal sResourceId As String) As WSInt32

        <OperationContract()> Function UpdateLoginInfo(ByVal sId As String, ByVal sNtLogin As String) As WSInt32

        <OperationContract()> Function UpdateRates(ByVal sRateXML As String) As WSInt32

        ''' <summary>
        ''' Roles and features each arrive as a single string rather than a list.
        ''' </summary>
        <OperationContract()> Function UpdateRolesAndFeatures(ByVal sResourceId As String, ByVal sRoles As String, ByVal sFeatures As String) As WSInt32

        <OperationContract()> Function UpdateWebPassword(ByVal sResourceId As String, ByVal sPassword As String) As WSInt32

        <OperationContract()> Function SetPropertiesByXml(ByVal sXML As String, ByVal bNotInitialize As Boolean) As BrareLia.Resource.WSResource

        <OperationContract()> Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32

        ''' <summary>
        ''' Returns a WSDate, the only date-valued result in this contract.
        ''' </summary>
        <OperationContract()> Function GetDefaultEffDate(ByVal sResourceId As String) As WSDate

        ''' <summary>
        ''' Both parameters are ByVal by VB default.
        ''' </summary>
        <OperationContract()> Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString

        <OperationContract()> Function SaveUDF(ByVal sXML As String, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

    End Interface

End Namespace
