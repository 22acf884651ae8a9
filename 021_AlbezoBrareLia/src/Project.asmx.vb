Imports System.Web.Services
Imports System.Diagnostics
Imports System.ComponentModel
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

''' <Summary> Facilitates access to the Albezo project entity. </Summary>
<WebService(Namespace:="http://albezo.com/albezo/BrareLia/Project")> _
Public Class Project
    Inherits WSBase

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()
    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' Base disposal runs whether or not disposing is True; only the owned components are
        ' limited to an explicit Dispose.
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' Declarations
    Private apiObj As ApiProject

    <WebMethod()> _
    Public Function GetById(ByVal sId As String) As WSProject

        ' New StackFrame() captures this method's frame, so errors and logs recorded through
        ' mWSEx name GetById as their source; every web method below starts the same way.
        mWSEx.SetSource(New StackFrame())
        Dim rtn As WSProject = New WSProject()
        Dim RtnVal As Integer

        Try
            mWSEx.SetLogs(CPLogLevelType.Verbose, sId, "sId:")
            If Not COMUtility.IsValidId(sId) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", , "")

            'Call APIs
            apiObj = New ApiProject()

            apiObj.CPConnection = getConnection()

            RtnVal = apiObj.GetById(sId)

            ' Copied whether or not the call succeeded, so anything the API recorded reaches
            ' the caller whatever RtnVal is.
            mWSEx.CopyError(apiObj.CPException)

            ' The value is set only on a zero return, so on failure the caller gets a
            ' WSProject with no project and the reasons in WSException.
            If RtnVal = 0 Then
                rtn.value = apiObj
            End If

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            ' apiObj is a field shared by all methods in this class; clearing it here keeps
            ' the API object from outliving the call.
            apiObj = Nothing
            ' Runs on every path, so validation errors, API errors and caught exceptions all
            ' end up on the returned object rather than escaping as a SOAP fault.
            rtn.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Create a project entity.
    ''' </summary>
    ''' <param name="sId">Project Number, leave blank sId parameter to auto-generate a sequential project number.</param>
    ''' <param name="oProject">Specifies an <see cref="Albezo.CysaLia.ApiProject"></see> object containing the values of the new project.</param>
    ''' <returns>Success if equal to zero, otherwise failure. To get the description of the failures, see <see cref="Albezo.CysaLia.ApiError.Err.ErrorList" />.</returns>
    <WebMethod()>
    Public Function Add(ByRef sId As String, ByVal oProject As ApiProject) As WSInt32

        mWSEx.SetSource(New StackFrame())
        Dim rtnVal As WSInt32 = New WSInt32()

        Try
            ' Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sId, "sId:")
            ' The whole incoming project is serialized to XML for the Verbose log before any
            ' check, so the request is recorded even when validation or the call fails.
            mWSEx.SetLogs(CPLogLevelType.Verbose, ApiException.SerializeToXML(oProject), "oProject:")

            'Input prameter check
            If sId.Length > 0 And Not COMUtility.IsValidId(sId) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", , "")

            'Call APIs
            apiObj = oProject
            ' The caller's deserialized object itself receives the connection and performs the
            ' add; no fresh ApiProject is created.
            apiObj.CPConnection = getConnection()

            ' sId is ByRef on this web method, so whatever value it holds when the method ends
            ' is sent back to the SOAP caller; this is how a generated number reaches the
            ' client.
            rtnVal.value = apiObj.Add(sId)

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return rtnVal

    End Function

    ''' <summary>
    ''' Delete a project entity. Deletion of a project will set all children information to flag deletion.
    ''' </summary>
    ''' <param name="sId">Project Number</param>
    ''' <returns>Success if equal to zero, otherwise failure. To get the description of the failures, see <see cref="Albezo.CysaLia.ApiError.Err.ErrorList" />.</returns>
    <WebMethod()>
    Public Function Delete(ByVal sId As String) As WSInt32

        mWSEx.SetSource(New StackFrame())
        Dim rtnVal As WSInt32 = New WSInt32()

        Try
            'Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sId, "sId:")

            'Input prameter check
            If Not COMUtility.IsValidId(sId) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", , "")

            'Call APIs
            apiObj = New ApiProject()
            apiObj.CPConnection = getConnection()

            rtnVal.value = apiObj.Delete(sId)

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rtnVal

    End Function

    ''' <summary>
    ''' Check if a project entity exists.
    ''' </summary>
    ''' <param name="sId">Project Number</param>
    ''' <returns>True if project entity exists, otherwise false. To get the description of the failures, see <see cref="Albezo.CysaLia.ApiError.Err.ErrorList" />.</returns>
    <WebMethod()>
    Public Function Exists(ByVal sId As String) As WSBoolean

        mWSEx.SetSource(New StackFrame())
        Dim rtnVal As New WSBoolean

        Try
            ''Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sId, "sId:")

            ''Input parameter check
            If Not COMUtility.IsValidId(sId) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", , "")

            ''Call APIs
            apiObj = New ApiProject()
            apiObj.CPConnection = getConnection()

            ' After a caught exception the value keeps its default of False, so False alone
            ' does not mean the project is absent; WSException must be checked too.
            rtnVal.value = apiObj.Exists(sId)

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rtnVal

    End Function

    ''' <summary>
    ''' Update an existing project entity.
    ''' </summary>
    ''' <param name="oProject"> Specifies an <see cref="Albezo.CysaLia.ApiProject"></see> object containing the new values of the project.</param>
    ''' <returns>Success if equal to zero, otherwise failure. To get the description of the failures, see <see cref="Albezo.CysaLia.ApiError.Err.ErrorList" />.</returns>
    <WebMethod()>
    Public Function Update(ByVal oProject As ApiProject) As WSInt32

        mWSEx.SetSource(New StackFrame())
        Dim rtnVal As WSInt32 = New WSInt32()

        Try
            ' Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, ApiException.SerializeToXML(oProject), "oProject:")

            'Call APIs
            apiObj = oProject
            ' As in Add, the object sent by the caller is the one updated, so every field it
            ' carries goes to the API as sent.
            apiObj.CPConnection = getConnection()

            rtnVal.value = apiObj.Update()

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            ' The value returned is mWSEx.Number, assigned after the error copy, so it
            ' replaces whatever Update() returned on every path, including after a caught
            ' exception.
            rtnVal.value = mWSEx.Number
        End Try

        Return rtnVal
    End Function

    ''' <summary>
    ''' Return a list of projects provided based on the criteria specified.
    ''' </summary>
    ''' <param name="sCustomerId">Customer Number. Specify empty string when don't want to use it for filtering. If specifying sCustomerId, sEngagementId can not be empty.</param>
    ''' <param name="sEngagementId">Engagement Number. Specify empty string when don't want to use it for filtering. </param>
    ''' <param name="iRetRows">Optional, default value is 30. The maximum number of records to return. If the number is equal to 0, the limit on result set will be whatever is set in the database. </param>
    ''' <returns>A list of project relevant information in <see cref="System.Data.DataSet"></see> object, otherwise empty <see cref="System.Data.DataSet"></see> object.</returns>
    ''' <remarks>
    ''' <seealso cref="System.Web.Services.WebMethod"></seealso>
    ''' <seealso cref="Albezo.CommonServices.CPWSException"></seealso>
    ''' </remarks>
    <WebMethod()>
    Public Function GetList(ByVal sCustomerId As String, ByVal sEngagementId As String, ByVal iRetRows As Int16) As WSDataSet

        mWSEx.SetSource(New StackFrame())
        Dim rDS As WSDataSet = New WSDataSet()

        Try
            'Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sCustomerId, "sCustomerId:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, CStr(iRetRows), "iRetRows:")

            'Call APIs
            apiObj = New ApiProject()
            apiObj.CPConnection = getConnection()

            ' Only when both filters are empty is the unfiltered overload used; if either is
            ' given, both strings go to the filtered overload. A Nothing filter raises on
            ' .Length and ends in the Catch. iRetRows is Int16, so no value above 32767 can be
            ' requested.
            If sCustomerId.Length = 0 And sEngagementId.Length = 0 Then
                rDS.value = apiObj.GetList(iRetRows)
            Else
                rDS.value = apiObj.GetList(sCustomerId, sEngagementId, iRetRows)
            End If

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rDS.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rDS
    End Function

    ''' <summary>
    ''' Return a project manager of a project.
    ''' </summary>
    ''' <param name="sProjectId">Project Number</param>
    ''' <returns>A list of project manager relevant information in <see cref="System.Data.DataSet"></see> object, otherwise empty <see cref="System.Data.DataSet"></see> object. </returns>
    <WebMethod()>
    Public Function GetManager(ByVal sProjectId As String) As WSDataSet

        mWSEx.SetSource(New StackFrame())
        Dim rDS As WSDataSet = New WSDataSet()

        Try
            ''Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sProjectId, "sProjectId:")

            'Call APIs
            apiObj = New ApiProject()
            apiObj.CPConnection = getConnection()

            rDS.value = apiObj.GetManager(sProjectId)

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rDS.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rDS
    End Function

    ''' <summary>
    ''' Create a project the XML must conform to the schema. Please see the FAQ section for more information. Also, call GetById() on the project to get a template of the XML.
    ''' </summary>
    ''' <param name="sManagerId">Project Manager Number.</param>
    ''' <param name="sXML">Project information in the form of an XML string.</param>
    ''' <returns>Success if equal to zero, otherwise failure. To get the description of the failures, see <see cref="Albezo.CysaLia.ApiError.Err.ErrorList" />.</returns>
    ''' <param name="bIgnoreWarning">Optional, default value is equal to "True", which specifies whether the warning validation will be bypassed during Add and Update. </param>
    ''' <param name="sId">Returns the generated project number during an Add.</param>
    ''' <remarks>  
    ''' <seealso cref="System.Web.Services.WebMethod"></seealso>
    ''' <seealso cref="Albezo.CommonServices.CPWSException"></seealso>
    ''' </remarks>
    <WebMethod()>
    Public Function CreateByXML(ByVal sManagerId As String, ByVal sXML As String, ByVal bIgnoreWarning As Boolean, ByRef sId As String) As WSInt32

        mWSEx.SetSource(New StackFrame())
        Dim rtnVal As WSInt32 = New WSInt32()

        Try
            ''Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sManagerId, "sManagerId:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, sXML, "sXML:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, CStr(bIgnoreWarning), "bIgnoreWarning:")
            ' Logged before the call, so the log holds the incoming sId, not the one returned.
            mWSEx.SetLogs(CPLogLevelType.Verbose, sId, "sId:")

            apiObj = New ApiProject()
            apiObj.CPConnection = getConnection()

            ' sId is ByRef here as well, so the value it holds after this call, such as a
            ' number generated during an add, is returned to the SOAP caller.
            rtnVal.value = apiObj.CreateByXML(sManagerId, sXML, bIgnoreWarning, sId)

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rtnVal

    End Function

    ''' <summary>
    ''' Get an XML template for an Add using CreateByXML().
    ''' </summary>
    ''' <returns>Project template.</returns>
    <WebMethod()> _
    Public Function CreateByXMLTemplate() As WSString

        Dim rtnVal As WSString = New WSString()
        mWSEx.SetSource(New StackFrame())
        Try
            apiObj = New ApiProject()
            apiObj.CPConnection = getConnection()

            rtnVal.value = apiObj.CreateByXMLTemplate()

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return rtnVal

    End Function

    ''' <summary>
    ''' Return the UDF defined against an entity.
    ''' </summary>
    ''' <param name="retOption">The format of retrieval:</param>
    ''' <param name="entityId">Project Number</param>
    ''' <returns>XML string containing the UDF information. Please see the FAQ section for more information.</returns>
    <WebMethod()> _
    Public Function GetUDF(ByVal retOption As CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString

        mWSEx.SetSource(New StackFrame())
        Dim rtnVal As WSString = New WSString()
        ' Constructed before the Try, so an exception from the ApiLookup constructor leaves
        ' the method without passing through the Catch and Finally below, and nothing is
        ' logged for it.
        Dim apiLookupObj As New ApiLookup

        Try
            ''Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, retOption, "retOption:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, entityId, "entityId:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, actionResourceId, "actionResourceId:")
            'Call APIs
            apiLookupObj.CPConnection = getConnection()

            ' The entity type is fixed to project, so this method reads only project UDFs
            ' whatever entityId holds.
            rtnVal.value = apiLookupObj.GetUDF(Albezo.CommonServices.Enumerations.CPEntity.Project, _
                    retOption, entityId, "", actionResourceId)

            mWSEx.CopyError(apiLookupObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiLookupObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rtnVal
    End Function

    ''' <summary>
    ''' Returns the option list defined for a code UDF that is attached to the given project.
    ''' </summary>
    ''' <param name="sProjectId">Project Number</param>
    ''' <param name="codeName">Name of the UDF in the database.</param>
    ''' <returns>XML containing a call of data codes (where each datacode tag contains the ID and the description). Please see the FAQ section for more information.</returns>
    <WebMethod()>
    Public Function GetUDFCodeOptions(ByVal sProjectId As String, ByVal codeName As String, ByVal searchString As String) As WSString

        mWSEx.SetSource(New StackFrame())
        Dim rtnVal As WSString = New WSString()

        Try
            ''Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sProjectId, "sProjectId:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, codeName, "codeName:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, searchString, "searchString:")

            'Call APIs
            apiObj = New ApiProject()
            apiObj.CPConnection = getConnection()
            'Check project entity
            If apiObj.GetById(sProjectId) = 0 Then
                rtnVal.value = apiObj.GetUDFCodeOptions(codeName, searchString)
            End If


            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rtnVal

    End Function

    ''' <summary>
    ''' Update UDF information on the given resource.
    ''' </summary>
    ''' <param name="sxmlUDF">UDF information in an XML format (see example below). The "subfield" tag is required for UDF of the type 'dates'.</param>
    ''' <param name="needValidate">ReadOnly ("ro") UDF values are checked by default. If "needValidate" is included in the UDF XML and set to false, that UDF will not be checked for read only. UDFs for which "needValidate" is set to false will NOT be updated.</param>
    '''  <param name="bypassMetadata">specifies whether the MetaData Validation will be bypassed during an update. </param>
    ''' <returns>Success if equal to zero, otherwise failure. To get the description of the failures, see <see cref="Albezo.CysaLia.ApiError.Err.ErrorList" />.</returns>
    '''  <remarks> <seealso cref="Albezo.Base.UIBase.CPMetadataCheck"></seealso></remarks>
    <WebMethod()>
    Public Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

        mWSEx.SetSource(New StackFrame())
        Dim rtnVal As WSInt32 = New WSInt32()
        Dim apiLookupObj As New ApiLookup

        Try
            ''Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sxmlUDF, "sxmlUDF:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, needValidate, "needValidate:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, bypassMetadata, "bypassMetadata:")
            'Call APIs
            apiLookupObj.CPConnection = getConnection()
            ' No project id is passed here; the call works only from the XML and the two
            ' flags.
            rtnVal.value = apiLookupObj.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
            mWSEx.CopyError(apiLookupObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiLookupObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rtnVal

    End Function

    ''' <summary>
    ''' Returns the baseline history of the specified project.
    ''' </summary>
    ''' <param name="sProjectId">Project Number</param>
    ''' <returns>Baseline history information in a <see cref="System.Data.DataSet"></see> object, otherwise empty <see cref="System.Data.DataSet"></see> object.</returns>
    ''' <remarks>  
    ''' <seealso cref="System.Web.Services.WebMethod"></seealso>
    ''' <seealso cref="Albezo.CommonServices.CPWSException"></seealso>
    ''' </remarks>
    <WebMethod()>
    Public Function GetBaselineHistory(ByVal sProjectId As String) As WSDataSet

        mWSEx.SetSource(New StackFrame())
        Dim rtnDS As WSDataSet = New WSDataSet()

        Try
            ''Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sProjectId, "sProjectId:")

            apiObj = New ApiProject()
            apiObj.CPConnection = getConnection()
            rtnDS.value = apiObj.GetBaselineHistory(sProjectId)

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rtnDS.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rtnDS
    End Function


    ''' <summary>
    ''' Saves baseline for the given project
    ''' </summary>
    ''' <param name="sProjectId">Project Number</param>
    ''' <returns>Success if equal to zero, otherwise failure. To get the description of the failures, see <see cref="Albezo.CysaLia.ApiError.Err.ErrorList" />.</returns>
    <WebMethod()>
    Public Function SaveBaseline(ByVal sProjectId As String) As WSInt32

        mWSEx.SetSource(New StackFrame())
        Dim rtnVal As WSInt32 = New WSInt32()

        Try
            ''Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sProjectId, "sProjectId:")
            'Call APIs
            apiObj = New ApiProject()
            apiObj.CPConnection = getConnection()
            rtnVal.value = apiObj.SaveBaseline(sProjectId)

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return rtnVal

    End Function

    ''' <summary>
    ''' Returns the entity's ID based on a the name of a UDF defined on the entity based on its internal (NOT display) text. Can be used in subsequent Albezo API calls to retrieve complete information about an entity.
    ''' </summary>
    ''' <param name="sUDFField">UDF Name defined on the entity</param>
    ''' <param name="sUDFValue">UDFValue that the entity has defined to</param>
    ''' <returns>Entity's ID in the form of a string.</returns>
    <WebMethod()> _
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString

        Dim st As New StackFrame()
        mWSEx.SetSource(st)
        Dim rtnValue As New WSString()
        ' The collector and the returned exception get the same frame, so errors from either
        ' name this method as their source.
        rtnValue.WSException.SetSource(st)

        ' Created outside the Try, so a constructor failure here is not caught or logged by
        ' this method.
        Dim iAPI As New ApiProject()

        Try
            ''Pre important input parameters before parameter check
            mWSEx.SetLogs(CPLogLevelType.Verbose, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, sUDFValue, "sUDFValue:")

            iAPI.CPConnection = getConnection()
            rtnValue.value = iAPI.GetIdByUDFText(sUDFField, sUDFValue)

            mWSEx.CopyError(iAPI.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' On an exception the caller receives an empty string rather than any partial id.
            rtnValue.value = String.Empty
        Finally
            ' Unlike the other methods, errors are copied to the result only when one was
            ' recorded, so a successful call leaves rtnValue.WSException with just the source
            ' set above.
            If mWSEx.HasError() Then
                rtnValue.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()
            iAPI = Nothing
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' Update a project based on an XML string. The XML must conform to the project schema. 
    ''' </summary>
    ''' <param name="xml">Project information in the form of an XML string.</param>
    ''' <param name="projectId">Project Id.</param>
    ''' <returns>Success if equal to zero, otherwise failure. To get the description of the failures, see <see cref="Albezo.CysaLia.ApiError.Err.ErrorList" />.</returns>
    ''' <remarks>  
    ''' <seealso cref="System.Web.Services.WebMethod"></seealso>
    ''' <seealso cref="Albezo.CommonServices.CPWSException"></seealso>
    ''' </remarks>
    <WebMethod()>
    Public Function UpdateByXML(ByVal xml As String, ByVal projectId As String) As WSInt32

        Dim rtnVal As WSInt32 = New WSInt32()

        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.Verbose, "XML String:" & xml, "XML:")
            mWSEx.SetLogs(CPLogLevelType.Verbose, "Value: " & projectId, "ProjectId:")

            ' An empty or Nothing xml always fails this check; a blank projectId passes it,
            ' and only a non-blank projectId must be a valid id.
            If (String.IsNullOrEmpty(xml) OrElse
              (Not String.IsNullOrWhiteSpace(projectId) AndAlso Not COMUtility.IsValidId(projectId))) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", , "")
            End If

            ' If getConnection throws inside this initializer, apiObj is never assigned and
            ' keeps the Nothing left by the previous Finally, which is why the Catch tests it
            ' before reading CPException.
            apiObj = New ApiProject() With {.CPConnection = getConnection()}

            rtnVal.value = apiObj.UpdateByXML(xml, projectId)

            mWSEx.CopyError(apiObj.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' Errors the API recorded before throwing are added after the exception itself, so
            ' the caller sees both; without the IsNot Nothing test a failure before the
            ' assignment above would raise again inside the Catch.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError Then mWSEx.CopyError(apiObj.CPException)
            ' Any exception forces the result to -1, whatever UpdateByXML may already have
            ' returned.
            rtnVal.value = -1 'default value incase error.
        Finally
            apiObj = Nothing
            rtnVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return rtnVal

    End Function

#Region " WSProject "
    'Declaration
    Public Class WSProject
        Inherits WSReturnBase

        ''' <summary>
        ''' Pairs the loaded ApiProject with the WSException inherited from WSReturnBase, so a
        ''' failed GetById still returns an object carrying the errors.
        ''' </summary>
        Private _value As Albezo.CysaLia.ApiProject

        ''' <summary>
        ''' Public with both Get and Set, so the XML serializer used by ASMX can write and read
        ''' the project in the SOAP message.
        ''' </summary>
        Public Property value() As Albezo.CysaLia.ApiProject
            Get
                Return (_value)
            End Get
            Set(ByVal Val As Albezo.CysaLia.ApiProject)
                _value = Val
            End Set
        End Property
    End Class

#End Region

End Class
