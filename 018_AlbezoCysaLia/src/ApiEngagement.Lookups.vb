Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports System.Xml
Imports Csla.Data
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Albezo.CommonServices.Locking
Imports Albezo.BusinessServices.Engagement


Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IEngagementBase

    '######################################################################################################
    '######################################################################################################
    '##                                                                                                  ##
    '##                                                                                                  ##
    '##                                        METHODS                                                   ##
    '##                                                                                                  ##
    '##                                                                                                  ##
    '######################################################################################################
    '######################################################################################################
    ''' <summary>
    ''' Returns all engagements with the provided name. The Name field will be searched for a match with the provided sName 
    ''' parameter. Wildcards may also be used in the search string (for example, "Engagement100*").
    ''' </summary>
    ''' <param name="sName">A string indicating a portion or all of the Name of the engagements that should be returned (maximum 
    ''' length is 510 characters).</param>
    ''' <returns>A DataSet object containing the engagements found that match the supplied search criterion.</returns>
    ''' <remarks>
    '''  GetByName( 
    '''    sName As String 
    '''  ) As DataSet 
    ''' 
    ''' Returned Columns
    ''' EngagementId GUID, Name String, AlternateName String, UserDefinedEngagementId String, CustomerId GUID, CustomerName String, BillingOfficeId GUID, BillingOfficeName String
    '''  
    ''' </remarks>
    Public Function GetByName(
                        ByVal sName As String) As DataSet Implements Albezo.Base.BusinessBase.IEngagementBase.GetByName

        ' Each call logs and records errors on a clone. The Finally block copies the clone back to
        ' Me.mCPEx on success and failure alike, then writes its logs and drops it.
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())
        mCPEx.SetLogs(CPLogLevelType.All, sName, "sName:")

        Dim dsData As DataSet = New DataSet
        Dim oDataAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()

        Dim oData As Object
        Dim oRetVal As DataSet

        oData = Nothing
        oRetVal = Nothing

        Try
            ' Context set-up comes before the connection check, and both come before any data
            ' access. Every method here keeps that order.
            InitializeGlobalContext()
            validateConnection()

            Dim engagementList As Albezo.CommonServices.Shared.NameValueLists.EngagementNameValueList = Albezo.CommonServices.Shared.NameValueLists.EngagementNameValueList.GetEngagementByName(sName, "e")

            ' ObjectAdapter.Fill builds the table columns from these property names. The aliases
            ' (AlternateName, CustomerId, CustomerName, BillingOfficeName) are the documented
            ' column names, so renaming one changes the returned schema.
            oData = (From item In engagementList Select 
                            item.Value.EngagementId, _
                            item.Value.Name, _
                            AlternateName = item.Value.AltName, _
                            item.Value.UserDefinedEngagementId, _
                            CustomerId = item.Value.CustId, _
                            CustomerName = item.Value.CustName, _
                            item.Value.BillingOfficeId, _
                            BillingOfficeName = item.Value.BillingOfficeDescription).ToList()
            oDataAdapter.Fill(dsData, oData)
            oRetVal = dsData

        Catch ex As Exception
            ' Any failure returns Nothing; the cause is only available through the copied error
            ' state.
            oRetVal = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            ' This runs on every path, so the instance error object always reflects the latest
            ' call.
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

        Return oRetVal

    End Function

    ''' <summary>
    ''' The Id property of this entity will be populated with the engagement ID which matches the provided 
    ''' sUserDefinedEngagementId parameter. User defined engagement ID is unique, so only one result can be returned.
    ''' </summary>
    ''' <param name="sUserDefinedEngagementId"></param>
    ''' <returns>Integer. Returns 0 for success case, less than 0 failed </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetByUserDefinedId(
                            ByVal sUserDefinedEngagementId As String) As Integer Implements Albezo.Base.BusinessBase.IEngagementBase.GetByUserDefinedId

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())

        Try
            mCPEx.SetLogs(CPLogLevelType.All, sUserDefinedEngagementId, "sUserDefinedEngagementId:")

            '-- Validate the request.
            If Trim(sUserDefinedEngagementId).Length = 0 Then
                mCPEx.SetError(CPErrorType.RequiredArgument, "[sUserDefinedEngagementId]")
            End If


            Dim ds As DataSet = Me.getEngIdsByUserDefinedID(sUserDefinedEngagementId)

            If Not ds Is Nothing Then
                ' Zero rows gives -10 and more than one gives -11. ds.Tables(0) must exist
                ' whenever ds is not Nothing.
                Select Case ds.Tables(0).Rows.Count
                    Case Is <= 0
                        GetByUserDefinedId = -10
                        mCPEx.SetError(-10, "[sUserDefinedEngagementId]")
                    Case Is > 1
                        GetByUserDefinedId = -11
                        mCPEx.SetError(-11, "[sUserDefinedEngagementId]")
                    Case Else
                        ' Exactly one match loads the engagement into this instance, and the
                        ' load's own result is returned: 0 on success.
                        GetByUserDefinedId = Me.GetById(ds.Tables(0).Rows(0).Item("EngagementId").ToString())
                End Select
            Else
                mCPEx.SetLogs(CPLogLevelType.Errors, "getEngIdsByUserDefinedID call failed.")
                ' -9 separates a failed id query from a query that found no engagement.
                GetByUserDefinedId = -9
                mCPEx.SetError(-9)
            End If

        Catch ex As Exception
            GetByUserDefinedId = -1
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the engagement name and the id of the engagement customer.
    ''' </summary>
    ''' <param name="sId">A string indicating the customer Id Guid of the customer.</param>
    ''' <returns>A DataSet object containing engagement name, the customer id, and name. </returns>
    ''' <remarks>
    '''  GetCustomerById( 
    '''    sId As String 
    '''  ) As DataSet 
    ''' 
    ''' Returned Columns
    ''' CustomerId GUID, CustomerName String, EngagementName String
    '''  
    ''' </remarks>
    Public Function GetCustomerById(
                        ByVal sId As String) As DataSet Implements Albezo.Base.BusinessBase.IEngagementBase.GetCustomerById

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())

        Dim dsData As DataSet = New DataSet
        Dim oDataAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()

        Dim oData As Object
        Dim oRetVal As DataSet

        oData = Nothing
        oRetVal = Nothing

        Try

            mCPEx.SetLogs(CPLogLevelType.All, sId, "sId:")

            InitializeGlobalContext()
            validateConnection()

            ' A malformed sId fails in the Guid constructor and the method returns Nothing.
            Dim customer As Albezo.CommonServices.Shared.NameValueLists.EngagementCustomerNameValueList = Albezo.CommonServices.Shared.NameValueLists.EngagementCustomerNameValueList.GetCustomerById(New Guid(sId))

            ' The CustomerName alias gives the documented column name; renaming it changes the
            ' returned schema.
            oData = (From item In customer Select 
                            item.Value.CustomerId, _
                            CustomerName = item.Value.Name, _
                            item.Value.EngagementName).ToList()
            oDataAdapter.Fill(dsData, oData)
            oRetVal = dsData

        Catch ex As Exception
            oRetVal = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

        Return oRetVal

    End Function

    ''' <summary>
    ''' Returns a list of all customers. Used to populate a list or dropdown in an interface.
    ''' </summary>
    ''' <returns>A DataSet object containing the CustomerId, Name, AlternateName, UserDefinedCustomerId, Address, 
    ''' Address Line 2, Address Line 3, City, Province, Postal Code, Country</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetCustomers() As DataSet Implements Albezo.Base.BusinessBase.IEngagementBase.GetCustomers

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())

        Dim dsData As DataSet = New DataSet
        Dim oDataAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()

        Dim oData As Object
        Dim oRetVal As DataSet

        oData = Nothing
        oRetVal = Nothing

        Try

            InitializeGlobalContext()
            validateConnection()

            Dim customer As Albezo.CommonServices.Shared.NameValueLists.EngagementCustomerNameValueList = Albezo.CommonServices.Shared.NameValueLists.EngagementCustomerNameValueList.GetList()

            ' Name is not aliased here, so the column is called Name rather than CustomerName as
            ' in GetCustomerById.
            oData = (From item In customer Select 
                            item.Value.CustomerId, _
                            item.Value.Name, _
                            AlternateName = item.Value.AltName, _
                            item.Value.UserDefinedCustomerId, _
                            item.Value.Business1Address, _
                            item.Value.Business1AddressLine2, _
                            item.Value.Business1AddressLine3, _
                            item.Value.Business1City, _
                            item.Value.Business1Province, _
                            item.Value.Business1Postal, _
                            item.Value.Business1Country).ToList()
            oDataAdapter.Fill(dsData, oData)
            oRetVal = dsData

        Catch ex As Exception
            oRetVal = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

        Return oRetVal

    End Function

    ''' <summary>
    ''' The resources with access to this engagement that have been assigned to this engagement 
    ''' will be returned. More than one resource could be returned.
    ''' </summary>
    ''' <param name="sEngagementId">A string indicating the Id Guid of the engagement with which the resource is associated. (Do 
    ''' not populate the Id property of instance, instead, populate sEngagementId parameter of method)</param>
    ''' <param name="sResourceId">A string indicating the Id Guid of the resource 
    ''' (optional, default "" will be used as CurrentUser)</param>
    ''' <returns>A DataSet object containing information about the resource with access to the specify engagement</returns>
    ''' <remarks>
    '''  GetPreferredResources( 
    '''    sEngagementId As String, 
    '''    sResourceId As String = ""
    '''  ) As DataSet 
    ''' 
    ''' Returned Columns
    ''' ResourceId GUID, ResourceName String, AltResourceName String
    '''  
    ''' </remarks>
    Public Function GetPreferredResources(
                        ByVal sEngagementId As String, _
               Optional ByVal sResourceId As String = "") As DataSet Implements Albezo.Base.BusinessBase.IEngagementBase.GetPreferredResources

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())
        mCPEx.SetLogs(CPLogLevelType.All, sEngagementId, "sEngagementId:")
        mCPEx.SetLogs(CPLogLevelType.All, sResourceId, "sResourceId:")

        Dim dsData As DataSet = New DataSet
        Dim oDataAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()

        Dim oData As Object
        Dim oRetVal As DataSet

        oData = Nothing
        oRetVal = Nothing

        Try

            InitializeGlobalContext()
            validateConnection()

            ' Unlike Trim(x), x.Trim() raises on Nothing. A Nothing sResourceId therefore ends in
            ' the catch and yields Nothing instead of falling back to the current user.
            If (sResourceId.Trim().Length = 0) Then
                ' A blank resource id means the user of the current connection.
                sResourceId = mCPCon.AlbezoUserId
            End If

            ' New Guid raises FormatException on a malformed id. The catch turns that into a
            ' Nothing result, with the error copied to mCPEx.
            Dim resource As Albezo.CommonServices.Shared.NameValueLists.EngagementPreferredResourceNameValueList = Albezo.CommonServices.Shared.NameValueLists.EngagementPreferredResourceNameValueList.GetEngagementPreferredResourcesByResourceId(New Guid(sResourceId), New Guid(sEngagementId))

            ' The aliases ResourceName and AltResourceName are the documented column names.
            oData = (From item In resource Select 
                            item.Value.ResourceId, _
                            ResourceName = item.Value.Name, _
                            AltResourceName = item.Value.AltName).ToList()
            oDataAdapter.Fill(dsData, oData)
            oRetVal = dsData

        Catch ex As Exception
            oRetVal = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

        Return oRetVal

    End Function

    ''' <summary>
    ''' Get list of resources having engagement access. Used to populate a list or dropdown in an interface.
    ''' </summary>
    ''' <returns>A DataSet object containing resources ResourceId, ResourceName, AltResourceName for resources that have engagement access.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetResourcesWithEngAccess() As DataSet Implements Albezo.Base.BusinessBase.IEngagementBase.GetResourcesWithEngAccess

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())

        Dim dsData As DataSet = New DataSet
        Dim oDataAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()

        Dim oData As Object
        Dim oRetVal As DataSet

        oData = Nothing
        oRetVal = Nothing

        Try

            InitializeGlobalContext()
            validateConnection()

            Dim resource As Albezo.CommonServices.Shared.NameValueLists.EngagementPreferredResourceNameValueList = Albezo.CommonServices.Shared.NameValueLists.EngagementPreferredResourceNameValueList.GetResourcesForEng(Guid.Empty)

            oData = (From item In resource Select 
                            item.Value.ResourceId, _
                            ResourceName = item.Value.Name, _
                            AltResourceName = item.Value.AltName).ToList()
            oDataAdapter.Fill(dsData, oData)
            oRetVal = dsData

        Catch ex As Exception
            oRetVal = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

        Return oRetVal

    End Function

    ''' <summary>
    ''' Returns a list of engagement status for specific billing office. Used to populate a list or dropdown in an interface.
    ''' Each engagement associated with a billing office has a status e.g., Pending, Active, Closed.
    ''' </summary>
    ''' <param name="sBillingOfficeId">The Id of the billing office.</param>
    ''' <returns>A DataSet object containing the Code, Descriptions, Step, WorkflowId and Billable. 
    ''' Returned Columns Code String, Description String, Step Int16, EngagementWorkFlowId GUID, Billable bit
    ''' </returns>
    ''' <remarks>
    ''' 
    ''' </remarks>
    Public Function GetStatusByBillingOfficeId(
                        ByVal sBillingOfficeId As String) As DataSet

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())
        mCPEx.SetLogs(CPLogLevelType.All, sBillingOfficeId, "sBillingOfficeId:")

        Dim dsData As DataSet = New DataSet
        Dim oDataAdapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()

        Dim oData As Object
        Dim oRetVal As DataSet

        oData = Nothing
        oRetVal = Nothing

        Try

            InitializeGlobalContext()
            validateConnection()

            ' A malformed billing office id fails in the Guid constructor and the method returns
            ' Nothing.
            Dim status As Albezo.CommonServices.Shared.NameValueLists.EngagementsStatusNameValueList = Albezo.CommonServices.Shared.NameValueLists.EngagementsStatusNameValueList.GetStatusByBillingOfficeId(New Guid(sBillingOfficeId))

            oData = (From item In status Select 
                            item.Value.Code, _
                            item.Value.Description, _
                            item.Value.Step, _
                            item.Value.EngagementWorkFlowId, _
                            item.Value.Billable).ToList()
            oDataAdapter.Fill(dsData, oData)
            oRetVal = dsData

        Catch ex As Exception
            oRetVal = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

        Return oRetVal

    End Function

    ''' <summary>
    ''' Gets the current engagement udf values. This is the shell for the 
    ''' GetUDF(ByVal retOption As CPUDFReturnType) function under ApiUDF.
    ''' </summary>
    ''' <param name="retOption">CPUDFReturnType gives option to show "Read"+"Write", "Write" only, and "Hidden"+"Read" fields (defaulted to read/write)</param>
    ''' <returns>XML string containing Read/Write UDF</returns>
    ''' <remarks></remarks>
    Public Function GetUDF(
                Optional ByVal retOption As CPUDFReturnType = CPUDFReturnType.CPUDFRetWrite) As String

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())

        ' On failure the result is "", matching the documented failure value.
        GetUDF = ""

        Try

            mCPEx.SetLogs(CPLogLevelType.All, retOption, "retOption:")
            Dim oUDF As ApiUDF = New ApiUDF()
            ' The UDF set is addressed by entity type, engagement id and billing office id.
            oUDF.Entity = CPEntity.Engagement
            oUDF.EntityId = EngagementId
            oUDF.AdditionalId = BillingOffice.Id
            oUDF.CPConnection = mCPCon
            GetUDF = oUDF.GetUDF(retOption)
            ' Reached only when the ApiUDF call succeeds, so a failed read leaves the previously
            ' cached XML in place.
            _sxmlUDF = GetUDF

        Catch ex As Exception
            GetUDF = ""
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the customized option list for selected udf fields based on specified filter field values in their corresponding IDs and names in XML format.
    ''' </summary>
    ''' <param name="codeName">Any of the user-defined field names of type [Company],[Person],[Project] or [State], [Office] and [Account] in XML tag
    ''' format (e.g., "<code>[Person]</code>"). Filter fields specified for the specific user-defined field name will be applied to filter the option list for the field.</param>
    ''' <param name="searchString">The option string that you want to retrieve. Wildcards may also be used in the option string during the search (e.g., "Senior*"). This is optional.
    ''' </param>
    ''' <returns>Returns "" for failure cases. On success, the customized option list in the XML string format will be returned.
    '''</returns>
    ''' <remarks>
    ''' The option list for all types of user-defined fields can be filtered using values set for special filtering fields. For example,
    ''' the [Person] user-defined field type refers to a resource in a engagement. The option list for this user defined field type can be filtered
    ''' by the values set for the following five filtering fields: Start date, End Date, Area, Department, and Project Role and Title.
    ''' Note that individual fields of type [Person] can be filtered by different sets of these five filtering fields (a combination of 
    ''' any filtering usage is supported: e.g. filter by none, one, or all 5 fields) and thus have different filtered option lists. 
    ''' See GetFilterFields() in function ApiUDF for more details about filtering fields. All fields correspond to an engagement level
    ''' have already been populated accordingly in a engagement "New" scenario.
    ''' </remarks>
    Public Function GetUDFCodeOptions(
                        ByVal codeName As String, _
               Optional ByVal searchString As String = "") As String

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())

        ' "" is the documented failure result. It stays "" when anything below raises.
        GetUDFCodeOptions = ""

        Try
            mCPEx.SetLogs(CPLogLevelType.All, codeName, "codeName:")
            mCPEx.SetLogs(CPLogLevelType.All, searchString, "searchString:")

            '-- Validate the request.
            If Trim(codeName).Length = 0 Then
                mCPEx.SetError(CPErrorType.RequiredArgument, "[codeName]")
            End If
            ' A blank billing office id is reported as an invalid billing office, not as a missing
            ' argument.
            If Trim(BillingOffice.Id).Length = 0 Then
                mCPEx.SetError(CPErrorType.InvalidBillingOffice, "[BillingOffice.Id]")
            End If
            ' A blank or whitespace EngagementId is normalised to "" (Trim also returns "" for
            ' Nothing). The new-engagement test below compares against exactly that value.
            If Trim(EngagementId).Length = 0 Then
                EngagementId = ""
            End If

            '-- Initialize object.
            Dim oUser As ApiUDF

            '-- At present, run as GetCodeOptions.
            oUser = New ApiUDF()
            oUser.Entity = CPEntity.Engagement
            oUser.EntityId = EngagementId
            oUser.AdditionalId = BillingOffice.Id
            oUser.CPConnection = mCPCon

            ' Cached UDF XML is passed to ApiUDF only when it is non-empty.
            If Trim(Me.sxmlUDF).Length > 0 Then
                oUser.sxmlUDF = Me.sxmlUDF
            End If

            GetUDFCodeOptions = oUser.GetFilterFields(codeName)

            ' The exact text "<root/>" means the field has no filter fields. Either that or a new
            ' engagement requests the option list with an empty filter argument.
            If GetUDFCodeOptions = "<root/>" Or Me.EngagementId = "" Then
                mCPEx.SetLogs(CPLogLevelType.Errors, "Non-conditional fields, or new engagement")
                GetUDFCodeOptions = oUser.GetCodeOptions(codeName, "", searchString, "")
            Else
                Dim xmlDoc As XmlDocument = New XmlDocument()
                ' Malformed XML from GetFilterFields raises here, and the catch turns the result
                ' into "".
                xmlDoc.LoadXml(GetUDFCodeOptions)

                'Fill id and name
                Dim oXmlNode As XmlNode = xmlDoc.SelectSingleNode("root/entity/id")
                ' The filter XML gets this engagement's id and name before the field values are
                ' filled; id or name nodes that are absent are skipped.
                If Not oXmlNode Is Nothing Then
                    oXmlNode.InnerText = Me.EngagementId
                End If
                oXmlNode = xmlDoc.SelectSingleNode("root/entity/name")
                If Not oXmlNode Is Nothing Then
                    oXmlNode.InnerText = Me.Name  ' This is Engagement
                End If

                '-- Get all <field> nodes.
                Dim oXmlNodeList As XmlNodeList = xmlDoc.SelectNodes("root/entity/field")

                If Not oXmlNodeList Is Nothing Then

                    If oXmlNodeList.Count > 0 Then

                        Dim iRowCount As Integer
                        Dim sMetadataColumn As String
                        Dim sDataValue As String
                        Dim sNewValue As String
                        Dim itmRow As DictionaryEntry
                        Dim itmObject As CPStructure

                        '-- Now, all filter field values are populated with the value from the entity (costcenter, project, engagement)
                        Dim oLkup As ApiLookup = New ApiLookup()
                        oLkup.CPConnection = mCPCon

                        '-- Loop through all <field>...</field> nodes.
                        For iRowCount = 0 To oXmlNodeList.Count - 1

                            sDataValue = ""
                            sNewValue = ""

                            ' Only <field> nodes with exactly three children are filled, and the
                            ' children are read by position. The first holds the metadata column
                            ' name, the second receives the raw value and the third the looked-up
                            ' value. A node of any other shape is passed on unchanged.
                            If oXmlNodeList(iRowCount).HasChildNodes AndAlso oXmlNodeList(iRowCount).ChildNodes.Count = 3 Then

                                '-- Get the name of the user defined field.
                                sMetadataColumn = oXmlNodeList(iRowCount).FirstChild.InnerText

                                If Len(sMetadataColumn) > 0 Then
                                    '-- Get the value of the field from the UDF array.
                                    For Each itmRow In mCPVars
                                        itmObject = CType(itmRow.Value, CPStructure)
                                        If itmObject.cpMetadataColumn = sMetadataColumn Then
                                            '-- Valid GUID.
                                            If itmObject.cpDataType = DbType.Guid Then

                                                '-- If the value is a GUID, then make sure it is correct.
                                                If COMUtility.IsValidId(itmObject.cpValue) Then
                                                    ' The value is re-emitted through Guid.ToString(),
                                                    ' which always gives the lowercase hyphenated form.
                                                    ' Braces or upper case in the stored value therefore
                                                    ' never reach the lookup.
                                                    sDataValue = COMUtility.String2Guid(itmObject.cpValue).ToString()
                                                Else
                                                    ' A GUID-typed field whose value is not a valid id
                                                    ' leaves sDataValue empty. The node's value and
                                                    ' lookup children then keep whatever GetFilterFields
                                                    ' returned, and no lookup is made.
                                                    Exit For
                                                End If
                                            Else
                                                sDataValue = itmObject.cpValue.ToString()
                                            End If
                                            ' The first UDF entry whose cpMetadataColumn matches
                                            ' wins; later entries for the same column are never
                                            ' read.
                                            Exit For
                                        End If
                                    Next

                                    ' Only a field with a resolved value gets its value child set
                                    ' and a lookup made.
                                    If Len(sDataValue) > 0 Then

                                        oXmlNodeList(iRowCount).ChildNodes(1).InnerText = sDataValue

                                        '-- Get the value of the field from the lookup table.
                                        sNewValue = oLkup.LookupFilterFieldsValue(CPEntity.Engagement, sMetadataColumn, sDataValue)

                                        ' The lookup result replaces the third child only when it
                                        ' is non-empty, so an unmatched value keeps the existing
                                        ' text.
                                        If Len(sNewValue) > 0 Then
                                            oXmlNodeList(iRowCount).ChildNodes(2).InnerText = sNewValue
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        oLkup = Nothing
                    End If
                End If

                GetUDFCodeOptions = xmlDoc.InnerXml
                ' The filled XML becomes the filter argument of GetCodeOptions.
                If Trim(GetUDFCodeOptions).Length > 0 Then
                    '-- Get the option list using the filter fields (and their values).
                    GetUDFCodeOptions = oUser.GetCodeOptions(codeName, GetUDFCodeOptions, searchString, "")
                End If
            End If
            oUser = Nothing

        Catch ex As Exception
            GetUDFCodeOptions = ""
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Used in COL Lite, returns a list of Billings engagement Default Taxations at a resource level within engagement Default Tab.
    ''' </summary>
    ''' <param name="sId">EngagementId GUID required</param> 	
    ''' <returns>A DataSet object containing the data</returns> 
    ''' <remarks>
    ''' GetWorkDefaults (
    '''    sId As String 
    ''' ) As DataSet
    ''' </remarks>
    Public Function GetWorkDefaults(
                        ByVal sId As String) As DataSet Implements Albezo.Base.BusinessBase.IEngagementBase.GetWorkDefaults

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())

        Dim dsData As DataSet

        Try

            mCPEx.SetLogs(CPLogLevelType.All, sId, "sId:")

            ' An sId that is not a valid id is reported as a required-argument error.
            If Not COMUtility.IsValidId(sId) Then
                mCPEx.SetError(CPErrorType.RequiredArgument, "[sId]")
            End If

            InitializeGlobalContext()
            validateConnection()

            dsData = EngagementEntity.GetEngagementDefaultTaxations(sId)
            ' Finally still runs after this Return. On an exception nothing is assigned to the
            ' function result, so the function yields Nothing.
            Return dsData

        Catch ex As Exception
            dsData = Nothing
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Used in COL Lite, returns Boolean value if the engagement has P2A Invoice associated with it.
    ''' </summary>
    ''' <returns>Boolean.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function HasP2AInvoice(
                        ByVal sId As String) As Boolean Implements Albezo.Base.BusinessBase.IEngagementBase.HasP2AInvoice

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())

        Try
            ' Assigned first, so the result is False on every path that does not reach the Return
            ' below.
            HasP2AInvoice = False

            mCPEx.SetLogs(CPLogLevelType.All, sId, "sId:")

            ' Validity is checked before the id is parsed for the invoice query.
            If Not IsValidEngagement(sId) Then
                HasP2AInvoice = False
                mCPEx.SetError(CPErrorType.RequiredArgument, "This is not a valid Engagement.")
            End If

            InitializeGlobalContext()
            validateConnection()

            ' A string that fails Guid parsing ends in the catch, and the result stays False.
            Return CheckCommand.HasP2AInvoice(New System.Guid(sId)).Found

        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

    End Function

    Public Function LockEngagement(
                        ByVal sEngagementId As String, _
                        Optional ByVal bLock As Boolean = True) As String


        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New StackFrame())

        Try
            ' Assigned before anything that can raise, so every failure path returns "".
            LockEngagement = ""

            '-- Initialize the global context.
            InitializeGlobalContext()

            mCPEx.SetLogs(CPLogLevelType.All, sEngagementId, "sEngagementId:")
            mCPEx.SetLogs(CPLogLevelType.All, bLock, "bLock:")

            'validate Engagement Id
            If Not COMUtility.IsValidId(sEngagementId) Then
                mCPEx.SetError(CPErrorType.RequiredArgument, "[sEngagementId]")
            End If


            'make sure that connection to the db is valid
            validateConnection()

            If bLock Then
                ' _lockedBy is taken from the lock record for every outcome, not only when another
                ' user holds the lock.
                Dim oRecordLockBO As RecordLockEntity = RecordLockEntity.LockRecord("ENI", New System.Guid(sEngagementId), "Engagement Locked By API")
                Me._lockedBy = oRecordLockBO.CreatedBy.Name

                ' Result contract: "" when this call took the lock, the holder's name when another
                ' user holds it, and "LockedByMeAtOtherPlace" when the current user already holds
                ' it. Any other status leaves "".
                Select Case oRecordLockBO.LockStatus
                    Case LockStatus.SuccesfullyLockedByAnotherUser, LockStatus.LockedByAnotherUser
                        LockEngagement = Me._lockedBy
                    Case LockStatus.AlreadyLockedByMe
                        LockEngagement = "LockedByMeAtOtherPlace"
                    Case LockStatus.SuccesfullyLockedByMe
                        LockEngagement = ""
                End Select
                ' Set after every lock request that returns, whichever LockStatus came back. An
                ' unlock clears it.
                bRecordLocked = True
            Else
                ' An unlock does not inspect any status, and it clears the lock flag only if it
                ' returns.
                RecordLockEntity.UnLockRecord("ENI", New System.Guid(sEngagementId), "", False)
                bRecordLocked = False
            End If

        Catch ex As Exception
            LockEngagement = ""
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx)
            mCPEx.WriteLogs()
            mCPEx = Nothing
        End Try

    End Function


End Class
