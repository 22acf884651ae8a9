Option Strict Off
Option Explicit On

Imports System.Collections
Imports System.Xml
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices.Resource.ResourceEntity
Imports Albezo.CommonServices
Imports ADODB
Imports System.Data.SqlClient
#Region " ApiResource "
Partial Public Class ApiResource
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IResourceBase

#Region " IResourceBase methods section "


    ' ###############################################################
    ' # methods
    ' ###############################################################

    ''' <summary>
    ''' Will update the current Resource record object's data to the Resource table.
    '''	Note: This function will only handle custom fields for the Resource object.
    ''' </summary>
    ''' <remarks>
    ''' for more information about this function, please check the Developer's Guide
    ''' </remarks>
    ''' <returns>
    ''' Returns 0 if successful, 
    ''' Returns negative number if failed.
    ''' </returns>
    Public Overloads Overrides Function Update() As Integer Implements IResourceBase.Update

        Dim lRetVal As Integer = -9

        Try
            mCPEx.SetSource(New StackFrame)

            ' 110307 - To ensure that UDFs are set even if Resource is not updated
            ' 071506 - To indicate that this is an UPDATE operation. Used by SetValues
            _Action = CPObjectAction.Modify

            'Checking global context and connection.
            Call InitializeGlobalContext()
            If validateConnection() <> True Then

                lRetVal = CPERR_CONNECTION_NOT_VALID
                mCPEx.SetError(lRetVal, "", True, "")

            End If

            'Make sure the resource ID is in the correct format.
            COMUtility.IsValidId(Me.ResourceId, False)

            'Check if Resource exists
            Dim bExists As Boolean = Me.Exists(Me.ResourceId)
            If bExists = False Then
                mCPEx.SetError(-10, "Resource does not exist, Update failed", True, "")
            End If

            If bExists And _bCurrDataLoaded = False Then
                lRetVal = Me.SetValues(Me.ResourceId)
                ' With Option Strict Off, any nonzero result counts as true, so positive codes
                ' from SetValues are treated as failures too.
                If lRetVal Then mCPEx.SetError(lRetVal, "Error in method SetValues", True, "")
            End If

            InitializeOnAdd()

            'Return -9, Error in Parameters when validation failed. 
            If Me.ValidateMe = False Then
                ' Errors already recorded are thrown so that their codes reach the outer catch
                ' instead of being replaced by the general -9.
                If mCPEx.HasError Then Throw mCPEx
                lRetVal = -9
                mCPEx.SetError(lRetVal, "General validation failed.", True, "")
            End If

            'Get data from device.
            _oResource = Albezo.BusinessServices.Resource.ResourceEntity.GetResource(New Guid(Me.ResourceId), False)

            ' Set data from properties to the resource entity
            Call PopulateResourceEntity()

            If _oResource.IsSavable Then

                Try

                    'Check the unassign flag and perform a CanUnassign. 
                    If _oResource.UnassignRes Then
                        lRetVal = CanUnassign(Me.ResourceId, Me.TerminationDate)
                        ' Any nonzero CanUnassign result is logged without stopping, and the
                        ' unassign flag is cleared so the other changes are still saved.
                        If lRetVal Then
                            mCPEx.SetError(lRetVal, "Unable to unassign resource: " & Me.ResourceId, False, "")
                            _oResource.UnassignRes = False
                        End If
                    End If

                    ' A CSLA Save returns a new object instance, so the reference must be replaced
                    ' with the result.
                    _oResource = _oResource.Save


                    'Return 0, function successful.
                    lRetVal = 0

                Catch ex As Csla.DataPortalException

                    'Return BO error code, save failed.
                    lRetVal = -1
                    mCPEx.SetError(lRetVal, GetReturnMessage(ex.BusinessException.Message), False, "")

                Catch ex As Exception

                    'Return -1, unexpected err.
                    lRetVal = -1
                    mCPEx.CopyError(ex, True)

                Finally

                    'Do nothing here

                End Try

            Else
                'Return -1, not savable.
                lRetVal = -1

                Dim sbError As New System.Text.StringBuilder
                ' When the entity is not savable, each broken CSLA rule becomes one line of the
                ' error text.
                For Each Rule As Csla.Rules.BrokenRule In _oResource.GetAllBrokenRules
                    sbError.AppendFormat("RuleName: {0} Description: {1}", Rule.RuleName, Rule.Description)
                    sbError.AppendLine()
                Next
                mCPEx.SetError(-1, sbError.ToString, False, "")

            End If

            'add / edit successfully
            If lRetVal = 0 Then

                ' 110307 - Update the UDF only if Resource is updated
                ' 111990 - Update the UDF if sxmlUDF is not empty
                ' 111990 - If sxmlUDF is empty, do not touch the UDF at all. Only update the UDF if there is a UDF to update.
                If Not sxmlUDF Is Nothing AndAlso sxmlUDF.Length > 0 Then

                    ' 62455: Normal save operations should not perform metadata checks.
                    lRetVal = SaveUDF(String.Empty, CPMetadataCheck.None)

                    ' 110307 - if SaveUDF failed
                    If lRetVal <> 0 Then
                        mCPEx.SetError(lRetVal, "Save UDF failed.", False, "")
                        mCPEx.SetLogs(CPLogLevelType.Warning, "Resource[" & Me.Name & "] has been updated, but save UDF failed.", "")
                    Else
                        mCPEx.SetLogs(CPLogLevelType.Info, Me.ResourceId, "Update Resource[" & Me.Name & "] successfully, ResourceId:")
                    End If

                End If

            End If

            Return lRetVal

        Catch ex As Exception

            ' Assigning to the function name makes the function end with lRetVal's value at the
            ' time of the exception.
            Update = lRetVal

            mCPEx.CopyError(ex, True)

        Finally
            mCPEx.WriteLogs(False)
            ' The entity is held only for the duration of this call.
            _oResource = Nothing

        End Try

    End Function

#End Region

#Region " Resource section "

    ''' <summary>
    ''' Will process the incoming XML data and set the data to a ResourceRate objeect which 
    ''' will be added to a backend hashtable. Backend hashtable will then be processed by the 
    ''' Save method when a new Resource is being added or when the existing resource is being
    ''' updated. The UseResourceRates property must be set to true to allow the rates to be 
    ''' set during a AddNew, Save, or Update.
    ''' </summary>
    ''' <param name="sRatesXML">
    ''' String containing data to be processed.
    ''' </param>
    ''' <returns>
    ''' Returns 0 on success, negative number on failure.
    ''' </returns>
    Public Function SetRates(ByVal sRatesXML As String) As Integer

        Dim elNodes As XmlNodeList
        Dim xlNode As XmlNode
        Dim docXML As New XmlDocument
        Dim oeException As ApiException = mCPEx.Clone
        Dim lRetVal As Integer = -9

        Try

            oeException.SetSource(New StackFrame)

            'Default flagging action to updateW
            _Action = CPObjectAction.Modify

            ' A Nothing string throws here and returns -1 from the catch. An empty string returns
            ' the default -9 with only a warning recorded.
            If sRatesXML.Length > 0 Then

                'Strip Xml tags to allow root tag name independence.
                If sRatesXML.LastIndexOf("/root") > 0 Then

                    sRatesXML = sRatesXML.Replace("<root>", String.Empty)
                    sRatesXML = sRatesXML.Replace("</root>", String.Empty)

                End If

                'Load the XML.
                docXML.LoadXml(sRatesXML)

                If docXML.HasChildNodes Then

                    'Create instance of ApiResourceRate
                    Dim objApiResourceRate As ApiResourceRate

                    ' If there is no resourcerates element, SelectSingleNode returns Nothing, and
                    ' reading ChildNodes throws into the catch (-1).
                    elNodes = docXML.SelectSingleNode("//resourcerates").ChildNodes

                    ' lRetVal keeps only the last node's result. An earlier failing rate is still
                    ' recorded in oeException, but a later success returns 0. An empty
                    ' resourcerates element leaves the default -9.
                    For Each xlNode In elNodes

                        objApiResourceRate = New ApiResourceRate()
                        'passing connection to Rate object.
                        objApiResourceRate.CPConnection = mCPCon

                        'Check if resource Id is passed into the rate object
                        'If not, or if the resource ID matches the current 
                        '  resource ID, then update the resource rate.
                        If _
                        Not (xlNode.SelectSingleNode(".//resourceid") Is Nothing) AndAlso
                        (xlNode.SelectSingleNode(".//resourceid").InnerText = String.Empty _
                        Or _
                        xlNode.SelectSingleNode(".//resourceid").InnerText = Me.ResourceId) Then

                            lRetVal = objApiResourceRate.SetPropertiesByXML(xlNode.OuterXml, True)

                            'assign resource object reference to resource rate object 
                            If lRetVal = 0 Then

                                Call objApiResourceRate.SetCOMResource(_oResource)
                                objApiResourceRate.Resource = New Identity(Me.ResourceId, Me.Name)

                                'Check if resource rate exists in the hash table
                                'If exists => skips
                                If objApiResourceRate.ResourceRateId.Length > 0 Then

                                    ' For a duplicate ResourceRateId, the first stored rate is
                                    ' kept and this one is dropped, still returning 0.
                                    If _ApiResourceRates.Contains(objApiResourceRate.ResourceRateId) Then
                                        lRetVal = 0

                                    Else
                                        'Non existing rate in IDC. Adds to hashtable
                                        _ApiResourceRates.Add(objApiResourceRate.ResourceRateId, objApiResourceRate)

                                        lRetVal = 0
                                    End If

                                Else

                                    'no resource rate in XML. Adds new rate to the hashtable
                                    objApiResourceRate.ResourceRateId = "new" & CStr(_ApiResourceRates.Count)
                                    _ApiResourceRates.Add("new" & CStr(_ApiResourceRates.Count), objApiResourceRate)

                                    lRetVal = 0
                                End If

                            Else
                                oeException.SetError(lRetVal, "Error in ApiResourceRate.SetPRopertiesByXML", True, "")
                            End If

                        Else
                            oeException.SetError(-9, "Missing ResourceId or specified resource is not the same as the resource referenced in ApiResource object", True, "")

                        End If

                        ' clean up object
                        objApiResourceRate = Nothing

                    Next

                Else

                    'Error: there is no rate in XML to process.
                    oeException.SetWarnings("No rates found in XML string")

                End If

            Else
                'No Xml to process. Return 0
                oeException.SetWarnings("No rate data in xml.")

            End If

            Return lRetVal

        Catch ex As Exception

            lRetVal = -1
            oeException.CopyError(ex, True)

        Finally

            ' Copying in Finally makes the clone's errors and warnings reach mCPEx on every exit
            ' path, including the early Return.
            mCPEx.CopyError(oeException, False)
            mCPEx.WriteLogs(False)
            oeException.Dispose()
            docXML = Nothing
            elNodes = Nothing

        End Try

        Return lRetVal

    End Function


    ''' <summary>
    ''' Will set the rate to current Resource object's backend hashtable
    ''' </summary>
    ''' <param name="oRate">
    ''' The ApiReosurceRate object to be set as a rate for the resource.
    ''' </param>
    ''' <returns>
    ''' Returns 0 if success, negative error code for all other errors.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function SetRates(ByVal oRate As ApiResourceRate) As Integer

        Dim lRetVal As Integer = -9
        Dim oeException As ApiException = mCPEx.Clone

        Try

            ' Check the rate input
            If oRate Is Nothing Then
                lRetVal = -7
                oeException.SetError(lRetVal, "Empty oRate object passed in parameter", False, "")
                Exit Try
            End If

            ' Runs before the Resource check, so even a rejected rate is linked to the current
            ' entity reference.
            oRate.SetCOMResource(_oResource)

            If Not (oRate.Resource Is Nothing) Then 'CP5-128
                ' The caller may not assign a resourceRate to a resource other than the current resource

                If oRate.Resource.Id <> String.Empty AndAlso oRate.Resource.Id <> Me.ResourceId Then
                    lRetVal = -9
                    oeException.SetError(lRetVal, "Unable to assign rate to Resource as Rate.ResourceId does not reference the same resource.", True, "")
                End If

                ' passing connection to Rate object.
                oRate.CPConnection = mCPCon
                oRate.Resource = New Identity(Me.ResourceId, Me.Name)

                'Check if resource rate exists in the hash table
                'If exists => skips
                If (Not oRate.ResourceRateId Is Nothing) AndAlso oRate.ResourceRateId <> String.Empty Then

                    If _ApiResourceRates.Contains(oRate.ResourceRateId) Then
                        lRetVal = 0

                    Else
                        'Non existing rate in IDC. Adds to hashtable
                        _ApiResourceRates.Add(oRate.ResourceRateId, oRate)

                        lRetVal = 0
                    End If

                Else

                    ' Use a dummy id
                    oRate.ResourceRateId = "new" + _ApiResourceRates.Count.ToString
                    _ApiResourceRates.Add("new" + _ApiResourceRates.Count.ToString, oRate)

                    lRetVal = 0
                End If
            Else
                ' A rate whose Resource is Nothing is rejected instead of being adopted by this
                ' resource.
                lRetVal = -1211
                oeException.SetError(lRetVal, "Rate not assigned to current resource.", False, "")
            End If

            Return lRetVal


        Catch ex As Exception
            lRetVal = -1
            oeException.CopyError(ex, True)

        Finally
            mCPEx.CopyError(oeException, False)
            mCPEx.WriteLogs(False)
            oeException.Dispose()
        End Try

        Return lRetVal

    End Function ' SetRates

    ''' <summary>
    ''' Retrieve a resource rate for a given resource ID or resource rate ID. If the rate does not exists, an empty value will be returned.
    ''' </summary>
    ''' <param name="sResourceRateId">
    ''' ID of the resource rate, must be specified when called through servicepoint.
    ''' </param>
    ''' <param name="sResourceId">
    ''' ID of the resource.
    ''' </param>
    ''' <returns>
    ''' a string containing the requested rate or error messages.
    ''' </returns>
    ''' <remarks>
    '''	Returns:
    '''	A blank ResourceRate fragment if there are no rates. 
    '''	String containing all resource rates assigned to the given resource when sResourceId is specified and no 
    '''	sRateId is specified. If Resource Id does not have a rate, empty ResourceRate is returned.
    ''' </remarks>
    Public Overloads Function GetRate(Optional ByVal sResourceRateId As String = "", Optional ByVal sResourceId As String = "") As String

        Dim oeException As ApiException = mCPEx.Clone
        Dim docXmlOut As New XmlDocument
        Dim xlNode As XmlNode
        Dim strOut As String = String.Empty
        Dim dbAcc As DBAccess = Nothing
        Dim params As New ArrayList
        Dim ds As New DataSet
        Dim strSQL As String = String.Empty
        Dim xarRateTemp() As ApiResourceRate = {} 'CP5-6754 Changed ArrayList to Array

        Try

            oeException.SetSource(New StackFrame)

            'Default flagging action to read
            _Action = CPObjectAction.Read

            oeException.SetLogs(CPLogLevelType.Parameter, sResourceRateId, "sResourceRateId:")
            oeException.SetLogs(CPLogLevelType.Parameter, sResourceId, "sResourceId:")

            ' This test runs before the fallback to Me.ResourceId below, so a call with neither id
            ' returns the empty template even when this object has a ResourceId.
            If sResourceId.Length <> 0 Or sResourceRateId.Length <> 0 Then

                If Me.ResourceId.Length <> 0 And sResourceId = String.Empty Then
                    sResourceId = Me.ResourceId
                End If

                If COMUtility.IsValidId(sResourceRateId, False) = False And COMUtility.IsValidId(sResourceId, False) = False Then
                    If Not dbAcc Is Nothing Then dbAcc.ReleaseObjects()
                    docXmlOut = Nothing
                    params = Nothing

                    oeException.SetError(-7, "Missing or invalid parameter", True, "")

                End If

                'Load the Xml frame.
                docXmlOut.LoadXml(_BASERATEXML)

                ' The cached hashtable is used only for the current resource and only when it
                ' holds rates. A requested rate id that is not cached falls through to the
                ' database.
                If sResourceId = Me.ResourceId Then
                    If _ApiResourceRates.Count > 0 Then
                        'The current instance has been loaded with a resource rate.
                        'Retrieve the rate from the current resources rate hashtable.

                        If sResourceRateId <> String.Empty Then
                            If _ApiResourceRates.ContainsKey(sResourceRateId) Then
                                Dim _ApiResourceRate As ApiResourceRate = _ApiResourceRates.Item(sResourceRateId)
                                strOut = _ApiResourceRate.ToXML()
                                Exit Try
                            End If
                        Else
                            xlNode = docXmlOut.SelectSingleNode("//resourcerates")
                            xlNode.RemoveAll()

                            xarRateTemp = Me.ApiResourceRates
                            For intCount As Integer = 0 To xarRateTemp.Length - 1
                                Dim p As XmlElement = docXmlOut.CreateElement("rate")
                                Dim r As ApiResourceRate = xarRateTemp(intCount)
                                ' Only the inner XML of each rate is copied, so every rate is
                                ' wrapped in a "rate" element regardless of the element name
                                ' ToXMLNode returns.
                                p.InnerXml = r.ToXMLNode.InnerXml

                                xlNode.AppendChild(p)
                            Next

                            strOut = docXmlOut.OuterXml

                            Exit Try

                        End If

                    End If

                End If

                'The rate was not found in the current object. We
                '  need to go back to the database to retrieve the resource rate.

                dbAcc = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                ' A different resource queries by ResourceId. The current resource (cache empty or
                ' rate not cached) falls to the Else branch, which queries by ResourceRateId
                ' alone.
                If sResourceId <> Me.ResourceId And sResourceId.Length > 0 Then
                    'Check if it is possible to query database
                    If COMUtility.IsValidId(sResourceId, False) Then

                        If sResourceRateId = String.Empty Then

                            ' only check for resourceId
                            strSQL = "SELECT * FROM ResourceRate WITH (NOLOCK) " & _
                                " WHERE ResourceId = ? Order by EffectiveDate Desc"

                            'Gets Resource ID
                            params.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P1", DbType.Guid, New Guid(sResourceId), ParameterDirection.Input))

                        ElseIf COMUtility.IsValidId(sResourceRateId, False) And sResourceId <> Me.ResourceId Then
                            'Checks both Ids
                            'SQL statement to extract rates by date. Add parameters.

                            strSQL = "SELECT * FROM ResourceRate WITH (NOLOCK) " & _
                                " WHERE ResourceRateId = ? and ResourceId = ? " & _
                                " Order by EffectiveDate Desc"

                            'Gets Resource Rate ID
                            params.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P1", DbType.Guid, New Guid(sResourceRateId), ParameterDirection.Input))

                            'Gets Resource ID
                            params.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P2", DbType.Guid, New Guid(sResourceId), ParameterDirection.Input))

                        End If

                        'Executes the query
                        ds = dbAcc.ExecuteDataSet(strSQL, params, CommandType.Text, MissingSchemaAction.Add, 0)

                        If ds.Tables.Count > 0 Then

                            If ds.Tables(0).Rows.Count > 0 Then
                                'If (0) rates were found for the resource then we simply 
                                '  return an empty XML string. No additional processing needed.

                                'CP5-6754 Changed ArrayList to Array
                                If LoadRatesFromDataSet(xarRateTemp, ds, sResourceId) = 0 Then

                                    xlNode = docXmlOut.SelectSingleNode("//resourcerates")
                                    xlNode.RemoveAll()

                                    For intCount As Integer = 0 To xarRateTemp.Length - 1
                                        Dim p As XmlElement = docXmlOut.CreateElement("rate")
                                        Dim r As ApiResourceRate = xarRateTemp(intCount)

                                        p.InnerXml = r.ToXMLNode.InnerXml
                                        xlNode.AppendChild(p)

                                    Next

                                End If

                                strOut = docXmlOut.OuterXml

                            Else
                                ' return an empty Rate document.
                                strOut = _BASERATEXML
                            End If

                        Else
                            ' return an empty Rate document.
                            strOut = _BASERATEXML
                        End If

                    Else
                        ' A rate id with an invalid resource id leaves strOut as an empty string
                        ' with no error recorded.
                        If sResourceRateId.Length = 0 Then
                            strOut = _BASERATEXML
                        End If

                    End If

                Else
                    If COMUtility.IsValidId(sResourceRateId, False) Then

                        'SQL statement to extract rates by date. Add parameters.

                        strSQL = "SELECT * FROM ResourceRate WITH (NOLOCK) " & _
                            " WHERE ResourceRateId = ? Order by EffectiveDate Desc"

                        params.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P1", DbType.Guid, New Guid(sResourceRateId), ParameterDirection.Input))

                        'Executes the query
                        ds = dbAcc.ExecuteDataSet(strSQL, params, CommandType.Text, MissingSchemaAction.Add, 0)

                        If ds.Tables.Count > 0 Then

                            If ds.Tables(0).Rows.Count > 0 Then

                                'CP5-6754 Changed ArrayList to Array
                                If LoadRatesFromDataSet(xarRateTemp, ds, sResourceId) = 0 Then

                                    xlNode = docXmlOut.SelectSingleNode("//resourcerates")
                                    xlNode.RemoveAll()

                                    For intCount As Integer = 0 To xarRateTemp.Length - 1
                                        Dim p As XmlElement = docXmlOut.CreateElement("rate")
                                        Dim r As ApiResourceRate = xarRateTemp(intCount)

                                        p.InnerXml = r.ToXMLNode.InnerXml
                                        xlNode.AppendChild(p)

                                    Next

                                End If
                                strOut = docXmlOut.OuterXml

                            Else
                                'Build up the XML 
                                ' return an empty Rate document.
                                strOut = _BASERATEXML
                            End If
                        Else
                            'Build up the XML 
                            ' return an empty Rate document.
                            strOut = _BASERATEXML

                        End If

                    Else

                        'If no sResourceId is passed, then return a blank static XML string. 
                        ' ServicePoint always passes in the the sResourceRateId
                        If sResourceRateId.Length = 0 Then
                            strOut = _BASERATEXML

                        Else
                            'No ResourceId or ResourceRateId passed into the function. Error!
                            oeException.SetError(-7, "Missing or invalid parameter", True, "")

                        End If

                    End If

                End If

            Else
                ' Neither id was given, so the empty template is returned without touching the
                ' database.
                strOut = _BASERATEXML

            End If

            Return strOut

        Catch ex As Exception

            oeException.CopyError(ex, True)

        Finally
            mCPEx.CopyError(oeException, False)
            mCPEx.WriteLogs(False)
            oeException.Dispose()
            xlNode = Nothing
            params = Nothing

            If Not dbAcc Is Nothing Then dbAcc.ReleaseObjects()
            ds.Dispose()

        End Try

        Return strOut

    End Function


    ''' <summary>
    ''' Returns information about all workgroups to which the user belongs.
    ''' </summary>
    ''' <param name="sId">
    ''' Specifies the ID to check for workgroup membership (read only).
    ''' </param>
    ''' <returns>
    ''' Returns a workgroup dataset containing the global workgroup Id, name, workgroupId and name.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function GetWorkgroupInfo(ByVal sId As String) As DataSet

        Dim dbAcc As DBAccess = Nothing
        Dim params As New Collections.ArrayList()
        Dim ds As New DataSet()
        Dim strSQL As String

        Dim oeException As ApiException = mCPEx.Clone
        Try
            oeException.SetSource(New StackFrame)

            'Default flagging action to read
            _Action = CPObjectAction.Read
            oeException.SetLogs(CPLogLevelType.Parameter, sId, "Parameters sResId:")

            'Checks for connection.
            If mCPCon.Connected Then

                'Checks for valid parameters
                If sId = String.Empty Or COMUtility.IsValidId(sId, True) = False Then

                    'Errors out.
                    oeException.SetError(-7, "Missing or invalid parameter.", True, "")

                End If

                ' Only the exact braced form in _NULLGUID skips the query. It then returns a
                ' DataSet with no tables.
                If sId <> _NULLGUID Then

                    'Define SQL statement; 
                    ' added filter for Deleted items
                    ' added filter for Deleted GlobalWorkgroup 5.0 PS#65068. Bug ID: 65784.

                    strSQL = "SELECT gw.GlobalWorkgroupId, gw.Name GlobalWorkgroup, w.WorkgroupId, w.Name Workgroup" & _
                        " FROM GlobalWorkgroup gw WITH (NOLOCK) " & _
                        " INNER JOIN Workgroup w WITH (NOLOCK) " & _
                        " ON gw.GlobalWorkgroupId = w.GlobalworkgroupId" & _
                        " INNER JOIN WorkgroupMember wm WITH (NOLOCK) " & _
                        " ON w.WorkgroupId = wm.WorkgroupId" & _
                        " WHERE gw.Deleted = 0" & _
                        " AND w.Deleted = 0" & _
                        " AND wm.Historical = 0" & _
                        " And wm.ResourceId = ?"

                    'Add parameter
                    params.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@P1", DbType.Guid, New Guid(sId), ParameterDirection.Input))

                    'Creates a new instance of DBAccess object
                    dbAcc = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                    'Executes the SQL statement
                    ds = dbAcc.ExecuteDataSet(strSQL, params, CommandType.Text, MissingSchemaAction.Add, 0)

                End If

            Else

                'No connection to the database.
                oeException.SetError(-25, "No Connection to the database", True, "")

            End If

            ' Without a connection, an empty DataSet is returned along with the -25 error.
            Return ds

        Catch ex As Exception

            'Any unexpected error.
            oeException.CopyError(ex, True)

        Finally
            mCPEx.CopyError(oeException, False)
            mCPEx.WriteLogs(False)
            oeException.Dispose()
            ' ReleaseObjects runs before the caller sees ds. The DataSet stays usable because it
            ' holds its rows without a connection.
            If Not dbAcc Is Nothing Then dbAcc.ReleaseObjects()
            params = Nothing
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Will unassign the Resource. The stored procedure will handle wether
    ''' to set it to become unassigned (as a future event) or actually
    ''' unassign the Resource.
    ''' Also calls CanUnassign to check if resource can be unassigned.
    ''' </summary>
    ''' <param name="sResourceId">
    ''' ResourceId to be unassigned.
    ''' </param>
    ''' <returns>
    ''' Returns 0 if successful, negative number if fails.  
    ''' Note: This function will throw an error if the Resource
    '''  you're about to unassign is already unassigned.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Overloads Function UnassignResource(ByVal sResourceId As String, Optional ByVal dEffectiveDate As Date = #1/1/1753#, Optional ByVal bCheckIfCanUnassign As Boolean = True) As Integer Implements IResourceBase.UnassignResource
        Dim lReturnVal As Integer = -9 'Initialize to INVALID_PARAMETER
        Dim oeException As ApiException = mCPEx.Clone


        Dim sSQL As String = String.Empty
        Dim sRetVal As String = String.Empty

        Try
            oeException.SetSource(New StackFrame)

            'Default flagging action to Update
            _Action = CPObjectAction.Modify
            oeException.SetLogs(CPLogLevelType.Parameter, sResourceId, "sResourceId:")
            oeException.SetLogs(CPLogLevelType.Parameter, dEffectiveDate.ToShortDateString, "dEffectiveDate:")

            'Checking global context and connection.
            Call InitializeGlobalContext()
            If validateConnection() <> True Then

                lReturnVal = CPERR_CONNECTION_NOT_VALID
                oeException.SetError(lReturnVal, "", True, "")

            End If

            ' An empty sResourceId falls back to this object's resource.
            If (sResourceId.Length = 0 AndAlso Me.ResourceId.Length <> 0) Then
                sResourceId = Me.ResourceId
            End If

            'Checks for required parameters
            If sResourceId.Length = 0 Then
                lReturnVal = -7
                oeException.SetError(lReturnVal, "No ResourceId specified.", True, "")
            End If

            ' With And, both operands are evaluated. An id in an invalid format skips this check,
            ' and New Guid below then throws into the outer catch.
            If COMUtility.IsValidId(sResourceId, True) And Me.Exists(sResourceId) = False Then
                lReturnVal = -1216
                oeException.SetError(lReturnVal, "Resource does not exist or invalid ResourceId format.", True, "")
            End If

            'Lookup Resourceentity by Guid
            _oResource = Albezo.BusinessServices.Resource.ResourceEntity.GetResource(New Guid(sResourceId), False)

            Try

                ' check if the user is already unassigned
                ' if not then proceed

                'Check IsResourceUnassigned stored proc. to see if the login is unassigned
                If Albezo.BusinessServices.Resource.ResourceCommand.CheckIfUserUnassigned(New Guid(sResourceId)).Found = False Then

                    ' Dates on or before the SQL Server datetime minimum of 1/1/1753, including
                    ' the default, mean today. Any other date keeps only its date part. IIf
                    ' evaluates both branches.
                    Dim dEffectiveDt As Date = IIf(IsDate(dEffectiveDate) And dEffectiveDate <= #1/1/1753#, Now.Date, dEffectiveDate.Date)

                    If bCheckIfCanUnassign Then
                        ' CanUnassign receives the raw date, not dEffectiveDt, so the default
                        ' 1/1/1753 reaches it as 1/1/1753 rather than today.
                        lReturnVal = CanUnassign(sResourceId, dEffectiveDate.Date)
                        If lReturnVal <> 0 Then
                            oeException.SetError(lReturnVal, "Unable to unassign resource: " & sResourceId & " | " & _oResource.Name, False, "")
                            ' Exit Try leaves only the inner block. The outer Finally still logs
                            ' and returns the CanUnassign code.
                            Exit Try
                        End If
                    Else
                        lReturnVal = 0
                    End If

                    'Call Resource object 
                    sRetVal = _oResource.UnassignResource(sResourceId, dEffectiveDt)

                    ' The string "-1" is the success result. "111" is also returned as 0, with a
                    ' warning. Any other value returns -1237.
                    If sRetVal = "-1" Then

                        ' success
                        lReturnVal = 0

                        ' If given future date then give a warning 
                        If dEffectiveDt > System.DateTime.Today Then
                            oeException.SetWarnings("The resource will be unassigned on " & CStr(dEffectiveDt) & ".")
                        End If

                        oeException.SetLogs(CPLogLevelType.Audit, "The Resource has been unassigned: " & _oResource.Name, "")
                    ElseIf sRetVal = "111" Then
                        lReturnVal = 0
                        oeException.SetWarnings("The Resource license files have been illegally modified: " & _oResource.Name)
                    Else
                        lReturnVal = -1237
                        oeException.SetError(lReturnVal, "The Resource could not be unassigned: " & sResourceId & " | " & _oResource.Name, False, "")
                    End If

                Else

                    ' A resource that is already unassigned returns -1237 instead of being
                    ' processed again.
                    lReturnVal = -1237
                    oeException.SetError(lReturnVal, "The Resource could not be unassigned: " & sResourceId & " | " & _oResource.Name, False, "")

                End If

            Catch ex As Exception
                ' This catch sets -1 and records the error detail for failures inside this block.
                lReturnVal = -1
                oeException.CopyError(ex, False)
            End Try

        Catch ex As Exception
            oeException.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oeException, False)
            mCPEx.WriteLogs(False)
            oeException.Dispose()
            _oResource = Nothing
        End Try

        Return lReturnVal
    End Function


    ''' <summary>
    ''' Sets the web password associated with a particular resource Id.
    ''' </summary>
    ''' <param name="sResourceId">
    ''' Resource ID to be updated with the new password.
    ''' </param>
    ''' <param name="sPassword">
    ''' New password to be assigned.
    ''' </param>
    ''' <returns>
    ''' Returns 0 when successful else returns negative error value.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function UpdateWebPassword(Optional ByVal sResourceId As String = "", Optional ByVal sPassword As String = "") As Integer

        Dim oeException As ApiException = mCPEx.Clone
        Dim lRetVal As Integer = -9 ' default return code as invalid parameter

        Try
            oeException.SetSource(New StackFrame)

            'Default flagging action to updateW
            _Action = CPObjectAction.Modify

            'Checking global context and connection.
            Call InitializeGlobalContext()
            If validateConnection() <> True Then

                lRetVal = CPERR_CONNECTION_NOT_VALID
                mCPEx.SetError(lRetVal, "", False, "")
                Exit Try
            End If

            ' CP5-6012: Use the current resource ID if a resource ID is not provided.
            If sResourceId.Length = 0 Then
                sResourceId = Me.ResourceId
            End If

            ' Ensure that sResourceID is valid.
            ' CP5-6012: Ensure that sResourceID is valid even if we are using Me.ResourceID
            If COMUtility.IsValidId(sResourceId, True) = False Then
                lRetVal = -7
                ' The invalid id is recorded as a warning, but -7 is still returned.
                oeException.SetWarnings(lRetVal, "Invalid or missing parameter: sResourceId")
                Exit Try
            End If

            _oResource = Albezo.BusinessServices.Resource.ResourceEntity.GetResource(New Guid(sResourceId), False)

            ' An omitted sPassword sets the web password to an empty string.
            _oResource.WebPassword = sPassword
            _oResource.ExternalClient = True
            If _oResource.IsSavable Then

                Try
                    _oResource = _oResource.Save()
                    lRetVal = 0

                Catch ex As Exception

                    lRetVal = -1
                    mCPEx.CopyError(ex, True)

                End Try

            Else
                lRetVal = -1
                Dim sbError As New System.Text.StringBuilder
                For Each Rule As Csla.Rules.BrokenRule In _oResource.GetAllBrokenRules
                    sbError.AppendFormat("RuleName: {0} Description: {1}", Rule.RuleName, Rule.Description)
                    sbError.AppendLine()
                Next
                oeException.SetError(-1, sbError.ToString, False, "")
            End If

        Catch ex As Exception
            oeException.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oeException, False)
            mCPEx.WriteLogs(False)
            oeException.Dispose()
            _oResource = Nothing
        End Try

        Return lRetVal
    End Function

#End Region
End Class
#End Region
