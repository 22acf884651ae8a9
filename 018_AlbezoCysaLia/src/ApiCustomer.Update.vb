' Implements the update side of the customer API: saving an existing customer and its user-defined
' fields (UDFs), reading UDF data and code options, finding a customer by its user-defined id,
' listing campaigns and contacts, and creating a customer from XML. Each method that logs clones
' the shared mCPEx into a local of the same name, records errors and logs on the clone, then
' copies them back into the instance's mCPEx in Finally, so callers see the result of the last
' call. Methods that open a database path call validateConnection first and then hand mCPCon to
' the ApiUDF or ApiLookup helper. GetUDF caches the UDF XML in _sxmlUDF, and GetUDFCodeOptions
' passes sxmlUDF to its helper when that is non-empty. Update saves UDFs only after the customer
' entity itself has saved.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices.Customer

Partial Public Class ApiCustomer
    Inherits APIEntityBase
    Implements ICustomerBase

    ''' <summary>
    ''' Returns 0 only when both the entity save and the later UDF save succeed. It returns -7 when
    ''' the customer does not exist, -9 when the entity is not savable or its Save throws, the UDF
    ''' result code when that step fails, and -1 for any other exception.
    ''' </summary>
    Public Overrides Function Update() As Integer
        Dim ret As Integer
        ' Tracks the entity save outcome apart from ret: it becomes 0 after a successful Save and
        ' -1 when the entity is not savable. It stays -9 when Save throws.
        Dim iRetValue As Integer = -9
        ' The local clone shadows the field, so everything this call records goes to the copy
        ' until Finally merges it back.
        Dim mCPEx As ApiException = Me.mCPEx.Clone()

        mCPEx.SetSource(New Diagnostics.StackFrame)

        mAction = CPObjectAction.Update
        ret = -9

        Try
            InitializeGlobalContext()

            ' Check connection is valid
            validateConnection()

            ' Exit Try still runs the Finally block, so the -7 error is merged into the instance
            ' exception and -7 is returned.
            If Not Exists("") Then
                ret = -7
                mCPEx.SetError(-7, "The CustomerId does not exist.", False, "")
                Exit Try
            End If
            ' Falls back to a signature for the connection's user when no updater is set or its
            ' person id is not valid.
            If _UpdatedBy Is Nothing OrElse Not IsValidId(_UpdatedBy.ActionPerson.Id, False) Then _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
            If Not Me.validateMe() Then
                mCPEx.SetError(-14, "Validation failed.", True, "")
            End If
            ' Resolves UserDefinedCustomerId through getAutoNumber from the current value and
            ' CustomerId before it is copied onto the entity.
            UserDefinedCustomerId = getAutoNumber("U", UserDefinedCustomerId, CustomerId)

            Dim sQualify As Boolean

            ' The status is upper-cased, so case does not matter: "q" becomes "Q" and gives True.
            ' "p" gives False, and any unlisted code such as "X" also gives False. The integers 0
            ' and 1 convert to False and True because Option Strict is Off.
            Select Case UCase(SalesStatus.Id)
                Case "U", "P", "D"
                    sQualify = 0
                Case "Q", "N", "C"
                    sQualify = 1
                Case Else
                    sQualify = 0
            End Select

            Dim thisGuid As Guid = Guid.NewGuid()
            FormatGuid(thisGuid.ToString, False)

            ' The history comment always starts with the "Updated through API: " prefix, followed
            ' by the converted HistoryUpdates property from mCPVars.
            Dim sHistoryUpdates As String = "Updated through API: " & Empty2Nothing(mCPVars.GetProperty("HistoryUpdates"), DbType.String, COMUtility.CPRetType.ReturnDataTypeMini, "")

            ' New Guid throws on a malformed CustomerId, which ends in the outer Catch with ret
            ' -1. The second argument is passed as True.
            Dim thisCust As CustomerEntity = CustomerEntity.GetCustomer(New Guid(CustomerId), True)

            With thisCust
                .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)
                .HistoryComment = sHistoryUpdates
                .Name = Name      'name of account
                .AlternateName = Empty2Nothing(AlternateName, DbType.String, COMUtility.CPRetType.ReturnNothing, "")
                .Description = Empty2Nothing(Description, DbType.String, COMUtility.CPRetType.ReturnNothing, "")
                .Business1Address = BusinessAddress1.AddressLine
                .Business1AddressLine2 = BusinessAddress1.AddressLine2
                .Business1AddressLine3 = BusinessAddress1.AddressLine3
                .Business1City = BusinessAddress1.City
                .Business1Postal = BusinessAddress1.PostalCode
                ' An empty state or province id is replaced by _NULLGUID before
                ' Empty2IdentityField converts it, and work location group and work location ids
                ' are handled the same way. Country goes through Empty2CodeField instead. All
                ' three business addresses follow this pattern.
                .Business1Province = Empty2IdentityField(IIf(BusinessAddress1.StateProvince.Id = "", _NULLGUID, BusinessAddress1.StateProvince.Id))
                .Business1Country = Empty2CodeField(BusinessAddress1.Country.Id)
                .Business1WorkLocationGroupId = Empty2IdentityField(IIf(BusinessAddress1.WorkLocationGroup.Id = "", _NULLGUID, BusinessAddress1.WorkLocationGroup.Id))
                .Business1WorkLocationId = Empty2IdentityField(IIf(BusinessAddress1.WorkLocation.Id = "", _NULLGUID, BusinessAddress1.WorkLocation.Id))

                .Business2Address = BusinessAddress2.AddressLine
                .Business2AddressLine2 = BusinessAddress2.AddressLine2
                .Business2AddressLine3 = BusinessAddress2.AddressLine3
                .Business2City = BusinessAddress2.City
                .Business2Postal = BusinessAddress2.PostalCode
                .Business2Province = Empty2IdentityField(IIf(BusinessAddress2.StateProvince.Id = "", _NULLGUID, BusinessAddress2.StateProvince.Id))
                .Business2Country = Empty2CodeField(BusinessAddress2.Country.Id)
                .Business2WorkLocationGroupId = Empty2IdentityField(IIf(BusinessAddress2.WorkLocationGroup.Id = "", _NULLGUID, BusinessAddress2.WorkLocationGroup.Id))
                .Business2WorkLocationId = Empty2IdentityField(IIf(BusinessAddress2.WorkLocation.Id = "", _NULLGUID, BusinessAddress2.WorkLocation.Id))

                .Business3Address = BusinessAddress3.AddressLine
                .Business3AddressLine2 = BusinessAddress3.AddressLine2
                .Business3AddressLine3 = BusinessAddress3.AddressLine3
                .Business3City = BusinessAddress3.City
                .Business3Postal = BusinessAddress3.PostalCode
                .Business3Province = Empty2IdentityField(IIf(BusinessAddress3.StateProvince.Id = "", _NULLGUID, BusinessAddress3.StateProvince.Id))
                .Business3Country = Empty2CodeField(BusinessAddress3.Country.Id)
                .Business3WorkLocationGroupId = Empty2IdentityField(IIf(BusinessAddress3.WorkLocationGroup.Id = "", _NULLGUID, BusinessAddress3.WorkLocationGroup.Id))
                .Business3WorkLocationId = Empty2IdentityField(IIf(BusinessAddress3.WorkLocation.Id = "", _NULLGUID, BusinessAddress3.WorkLocation.Id))

                .CustomerServicePhone = CustomerServicePhone
                .ExecutiveOfficePhone = ExecutiveOfficePhone
                .FaxPhone = FaxPhone
                .HRPhone = HRPhone
                .MainPhone = MainPhone
                .MarketingPhone = MarketingPhone
                .OtherPhone = OtherPhone
                .SalesPhone = SalesPhone
                .SecurityPhone = SecurityPhone
                .TechnicalSupportPhone = TechnicalSupportPhone
                .TollFreePhone = TollfreePhone
                .Qualified = sQualify
                .WebSite = WebSite

                ' Lookup references use Empty2IdentityFieldNullable directly, with no _NULLGUID
                ' substitution as the address ids have.
                .IndustryType = Empty2IdentityFieldNullable(IndustryType.Id)
                .AnnualRevenue = Empty2IdentityFieldNullable(AnnualRevenue.Id)
                .Employees = Empty2IdentityFieldNullable(Employees.Id)
                .AccountManagerId = Empty2IdentityFieldNullable(AccountManager.Id)
                .AccountType = Empty2IdentityFieldNullable(AccountType.Id)
                .SalesRegion = Empty2IdentityFieldNullable(SalesRegion.Id)
                .CampaignId = Empty2IdentityFieldNullable(Campaign.Id)
                .AllowEngagement = AllowEngagement
                .UserDefinedCustomerId = UserDefinedCustomerId

                .SalesStatus = Empty2CodeField(SalesStatus.Id)
                ' AvailableToAll is set to True on every API update, whatever the caller supplied.
                .AvailableToAll = True
                .CustomerStatus = Empty2IdentityFieldNullable(CustomerStatus.Id)

                .Reference = Reference
                .SANSurveyCustomer = SANSurveyCustomer
                .AllowReportCard = AllowReportCard

                .ParentCustomerId = Empty2IdentityFieldNullable(ParentCustomer.Id)
                .SalesRepId = Empty2IdentityFieldNullable(SalesRep.Id)
                .TelemarketerId = Empty2IdentityFieldNullable(Telemarketer.Id)

                .TaxExemptID = TaxExemptId
                .TaxExempt = TaxExempt
                .VATRegNumber = VATRegNumber
                ' Billing offices are replaced, not merged: the list is cleared and each supplied
                ' id is added again. A malformed id throws in New Guid before Save is reached, so
                ' nothing is saved.
                .CustomerBillingOffices.Clear()
                For i As Integer = 0 To BillingOffices.Count - 1

                    .CustomerBillingOffices.NewCustomerBillingOfficeItem().BillingOfficeId = New IdentityField(Of Guid)(New Guid(BillingOffices(i).Id))

                Next

                ' Every save through this path marks the entity as an external client.
                .ExternalClient = True

                ' In CSLA, IsSavable is False when the object has broken rules or has no changes.
                ' In that case each broken rule's name and description is joined into the error
                ' text instead of saving.
                If .IsSavable Then
                    Try
                        .Save()
                        iRetValue = 0
                    Catch ex As Exception
                        ' At this point iRetValue still holds its initial -9, so a throwing Save
                        ' returns -9 and also skips the UDF step below.
                        ret = iRetValue
                        mCPEx.CopyError(ex, True)
                    End Try
                Else
                    iRetValue = -1
                    Dim sb As New Text.StringBuilder
                    Dim rule As Csla.Rules.BrokenRule
                    For Each rule In thisCust.GetAllBrokenRules()
                        sb.AppendFormat("RuleName: {0} Description: {1}", rule.RuleName, rule.Description)
                        sb.AppendLine()
                    Next
                    mCPEx.SetError(-1, sb.ToString, False, "")
                End If
            End With

            ' UDFs are written only after the entity saved, with an empty UDF string and False as
            ' the second argument. SaveUDF passes True instead.
            If iRetValue = 0 Then

                ret = interSaveUDF("", False)
                If ret = 0 Then
                    mCPEx.SetLogs(CPLogLevelType.DEBUGGING, CustomerId, "Update Customer for Customer [" & Name & "] successfully, CustomerId:")
                Else
                    ' The entity changes are already saved at this point. Only the UDF result code
                    ' is reported, together with a warning log.
                    iRetValue = ret
                    mCPEx.SetError(iRetValue, "Save UDF failed.", False, "")
                    mCPEx.SetLogs(CPLogLevelType.WARNING, "Customer for Customer [" & Name & "] has been updated, but save UDF failed.", "")
                End If

            End If
        Catch ex As Exception
            ' Any exception not caught by the inner Save handler, such as a malformed GUID, ends
            ' here with -1.
            ret = -1
            mCPEx.CopyError(ex, True)
        Finally
            ' Me. selects the field rather than the local clone: the clone's errors are copied
            ' into the instance exception, then the clone writes its logs and is released.
            Me.mCPEx.CopyError(mCPEx, False)

            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Fetches UDF data for this customer in the requested format through ApiUDF. It returns an
    ''' empty string on any exception.
    ''' </summary>
    Public Function GetUDF(Optional ByVal retOption As CPUDFReturnType = CPUDFReturnType.XML, Optional ByVal actionResourceId As String = "") As String
        Dim mCPEx As ApiException = Me.mCPEx.Clone()

        Dim ret As String = ""
        mCPEx.SetSource(New Diagnostics.StackFrame)
        ' 20080313 SACOLT00019036: Enhanced Customer.get_UDF
        Try
            mCPEx.SetLogs(CPLogLevelType.INFO, CType(retOption, Byte), "[retOption]:")

            Dim oUDF As New ApiUDF
            ' Uses entity code 2, the same code GetUDFCodeOptions uses for its helper.
            oUDF.Entity = 2
            ' EntityId is left unset when CustomerId is empty.
            If Len(CustomerId) > 0 Then oUDF.EntityId = CustomerId
            mCPEx.SetLogs(CPLogLevelType.INFO, oUDF.EntityId, "[EntityId]:")
            mCPEx.SetLogs(CPLogLevelType.INFO, actionResourceId, "[actionResourceId]:")
            oUDF.ResourceId = actionResourceId

            ' validateConnection runs before the connection is handed to the helper.
            validateConnection()
            oUDF.CPConnection = mCPCon
            ret = oUDF.GetUDF(retOption)
            ' The result is cached here, so a later GetUDFCodeOptions call can reuse it through
            ' sxmlUDF.
            Me._sxmlUDF = ret
            oUDF = Nothing
        Catch ex As Exception
            ret = ""
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns whatever interSaveUDF returns for the supplied UDF string, or -1 if validation or
    ''' saving throws.
    ''' </summary>
    Public Function SaveUDF(Optional ByVal sUDF As String = "") As Integer
        Dim ret As Integer

        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New Diagnostics.StackFrame)

        Try
            mCPEx.SetLogs(CPLogLevelType.INFO, sUDF, "[sUDF]:")
            mCPEx.SetLogs(CPLogLevelType.INFO, CustomerId, "[EntityId]:")
            validateConnection()

            ' Passes True as the second argument, whereas Update passes False with an empty
            ' string.
            ret = interSaveUDF(sUDF, True)
        Catch ex As Exception
            mCPEx.CopyError(ex, False)
            ret = -1
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' API function: get code options of the UDF code.
    ''' </summary>
    ''' <param name="codeName">UDF code name.</param>
    ''' <param name="searchString">String to search code, default empty.</param>
    ''' <returns></returns>
    ''' <remarks>The field name feed to this function should only be the capitalized ones.</remarks>
    Public Function GetUDFCodeOptions(ByVal codeName As String, Optional ByVal searchString As String = "") As String Implements ICustomerBase.GetUDFCodeOptions
        ' Returns code options for a UDF code field. When the field depends on other (conditional)
        ' fields, it first fills a filter XML with this customer's current values so the options
        ' cascade from them.
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        mCPEx.SetSource(New Diagnostics.StackFrame)

        Dim ret As String = ""
        Try
            mCPEx.SetLogs(CPLogLevelType.INFO, codeName, "codeName:")
            mCPEx.SetLogs(CPLogLevelType.INFO, searchString, "searchString:")
            ' An empty codeName records error -7 and returns an empty string, because the Finally
            ' block assigns the empty ret.
            If Len(codeName) = 0 Then
                mCPEx.SetError(-7, "[codeName]", False, "")
                Exit Try
            End If
            ' Len returns 0 for Nothing as well as "", so a Nothing CustomerId is normalized to ""
            ' before it is compared below.
            If Len(CustomerId) = 0 Then CustomerId = "" 'Allow to pass-in empty string, set null value here.
            ' Initialize the API UDF
            Dim oUDF As New ApiUDF
            oUDF.Entity = 2
            oUDF.EntityId = CustomerId
            oUDF.CPConnection = mCPCon

            If Len(sxmlUDF) > 0 Then oUDF.sxmlUDF = sxmlUDF
            ret = oUDF.GetFilterFields(codeName)
            ' "<root/>" from GetFilterFields means there are no conditional fields. With no filter
            ' XML, or no customer id for a new customer, options are requested without any filter.
            If ret = "<root/>" Or CustomerId = "" Then
                'No conditional fields, or New Customer.
                mCPEx.SetLogs(CPLogLevelType.VERBOSE, "Non-conditional fields, or new customer", "")
                ' Get the code options
                ret = oUDF.GetCodeOptions(codeName, "", searchString, "")
            Else
                'Cascading caused by conditional fields.79186
                Dim xml As New XmlDocument
                xml.LoadXml(ret)
                Dim node As XmlNode

                ' The filter template's entity id and name are overwritten with this customer's
                ' values when those nodes exist.
                node = xml.SelectSingleNode("root/entity/id")
                If Not node Is Nothing Then node.InnerText = CustomerId
                node = xml.SelectSingleNode("root/entity/name")
                If Not node Is Nothing Then node.InnerText = Name

                Dim nodes As XmlNodeList = xml.SelectNodes("root/entity/field")
                If Not nodes Is Nothing AndAlso nodes.Count > 0 Then
                    Dim oLookup As New ApiLookup
                    oLookup.CPConnection = mCPCon
                    For i As Integer = 0 To nodes.Count - 1
                        Dim sFieldName As String
                        Dim sFieldValue As String = ""
                        Dim sFieldCValue As String = ""
                        ' A field node is handled only when it has exactly three children: the
                        ' field name, its value and a looked-up value filled from ApiLookup.
                        If nodes(i).HasChildNodes AndAlso nodes(i).ChildNodes.Count = 3 Then
                            sFieldName = nodes(i).FirstChild.InnerText
                            If Len(sFieldName) > 0 Then
                                ' Finds the property in mCPVars whose metadata column equals the
                                ' field name. A GUID-typed value that is not a valid id exits the
                                ' loop with the value still empty, so that field node is left
                                ' unchanged.
                                For Each de As DictionaryEntry In mCPVars
                                    Dim struct As CPStructure = CType(de.Value, CPStructure)
                                    If struct.cpMetadataColumn = sFieldName Then
                                        If struct.cpDataType = DbType.Guid Then
                                            If Not IsValidId(struct.cpValue, False) Then Exit For
                                            sFieldValue = String2Guid(CStr(struct.cpValue), False).ToString
                                        Else
                                            sFieldValue = struct.cpValue.ToString
                                        End If
                                        Exit For
                                    End If
                                Next
                                ' For example, a matching field holding a valid GUID gets that
                                ' GUID as its second child. It then gets the lookup result as its
                                ' third child when the lookup returns text.
                                If Len(sFieldValue) > 0 Then
                                    nodes(i).ChildNodes(1).InnerText = sFieldValue
                                    sFieldCValue = oLookup.LookupFilterFieldsValue(Albezo.CommonServices.Enumerations.CPEntity.CUSTOMER, sFieldName, sFieldValue)
                                    If Len(sFieldCValue) > 0 Then nodes(i).ChildNodes(2).InnerText = sFieldCValue
                                End If
                            End If
                        End If
                    Next
                    oLookup = Nothing
                End If
                ' The filled XML is passed as the filter when code options are requested.
                ret = xml.InnerXml
                If Len(ret) > 0 Then
                    ret = oUDF.GetCodeOptions(codeName, ret, searchString, "")
                End If
            End If
            oUDF = Nothing
        Catch ex As Exception
            ret = ""
            mCPEx.CopyError(ex, True)
        Finally
            ' Assigning the return value in Finally means every path returns ret, including Exit
            ' Try and exceptions.
            GetUDFCodeOptions = ret
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try

    End Function

    Public Function GetXMLStructure() As String
        ' Returns the text form of the customer XML template.
        Return _CustomerXMLTemplate.ToString
    End Function

    ''' <summary>
    ''' retRows doubles as a status: -7 for an empty id, -1 on an exception, and otherwise the
    ''' number of rows found. On success this instance is loaded through GetById from the first row,
    ''' and the query DataSet is returned.
    ''' </summary>
    Public Function GetByUserDefinedId(ByVal userDefinedCustumerId As String, Optional ByRef retRows As Integer = 0) As System.Data.DataSet
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        Dim ret As Integer
        mCPEx.SetSource(New Diagnostics.StackFrame)
        retRows = 0
        Dim ds As New System.Data.DataSet()
        Try

            mCPEx.SetLogs(CPLogLevelType.INFO, userDefinedCustumerId, "[userDefinedCustumerId]:")
            ' Check to make sure a valid UserDefinedCustomerId was passed
            If Len(userDefinedCustumerId) = 0 Then
                ' Exit Try skips the query, so the empty DataSet created above is returned.
                mCPEx.SetError(-7, "[userDefinedCustumerId]", False, "")
                retRows = -7
                Exit Try
            End If

            validateConnection()
            '43656: Added NoLock to table
            ret = -9
            Dim params As System.Collections.ArrayList = New System.Collections.ArrayList
            params.Add(New CPDBParameter("@UserDefinedCustomerId", DbType.String, userDefinedCustumerId))
            Dim dbLookup As New ApiLookup
            dbLookup.CPConnection = mCPCon
            ' Only rows not flagged as deleted are returned, and the value is supplied as a
            ' parameter rather than joined into the SQL text.
            Dim sSQL As String = "Select CustomerId, Name from Customer WITH (NOLOCK) where UserDefinedCustomerId = ?" & _
                  " and Deleted = 0"
            ds = dbLookup.executeDataSet(sSQL, params, CommandType.Text)
            ' Anything other than exactly one result table is treated as not found (-10), and
            ' retRows stays 0.
            If Not ds Is Nothing AndAlso Not ds.Tables Is Nothing AndAlso ds.Tables.Count = 1 Then
                retRows = ds.Tables(0).Rows.Count
                If retRows > 0 Then

                    ' If several rows share the user-defined id, only the first row's CustomerId
                    ' is loaded.
                    Dim sCustomerId As String = ds.Tables(0).Rows(0).Item("CustomerId").ToString
                    If IsValidId(sCustomerId, False) Then

                        ' GetById fills this instance. Its result only decides which log line is
                        ' written and is not returned.
                        ret = GetById(sCustomerId)
                        If ret = 0 Then
                            mCPEx.SetLogs(CPLogLevelType.VERBOSE, "Retrieve Customer succeed.", "")
                        Else
                            mCPEx.SetLogs(CPLogLevelType.VERBOSE, "Retrieve Customer failed: returns=" & CStr(ret), "")
                        End If
                    Else
                        mCPEx.SetError(-9, "Invalid CustomerId.", False, "")
                    End If
                Else
                    mCPEx.SetError(-10, "", False, "")
                End If
                mCPEx.SetLogs(CPLogLevelType.VERBOSE, CStr(retRows), "Total rows returned:")
            Else
                mCPEx.SetError(-10, "", False, "")
            End If
        Catch ex As Exception
            retRows = -1
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
            ' The DataSet is returned from Finally, so callers receive it even after an error and
            ' must check retRows.
            GetByUserDefinedId = ds
        End Try

    End Function


    ''' <summary>
    ''' Get a list of campaigns from the campaign table.
    ''' </summary>
    Public Function GetCampaigns() As DataSet Implements ICustomerBase.GetCampaigns
        ' Uses mCPCon as it stands, with no validateConnection or error handling here, and returns
        ' the helper's DataSet.
        Dim data As New ApiLookup
        data.CPConnection = mCPCon
        Return data.GetCampaigns()
    End Function

    Public Function GetContactsByCustomerId(ByVal sCustomerId As String) As DataSet Implements ICustomerBase.GetContactsByCustomerId
        ' Passes the id to ApiLookup as given, on the current connection.
        Dim oLookup As New ApiLookup
        oLookup.CPConnection = mCPCon
        Return oLookup.GetContactsByCustomerId(sCustomerId)
    End Function

    ''' <summary>
    ''' Get Contact by customer name.
    ''' </summary>
    ''' <param name="customerName">customer name</param>
    ''' <param name="contactFirstName">optional, contact first name</param>
    ''' <param name="contactLastName">optional, contact last name</param>
    ''' <returns>DataSet</returns>
    ''' <remarks></remarks>
    Public Function GetContactsbyCustomerName(ByVal customerName As String, Optional ByVal contactFirstName As String = "", Optional ByVal contactLastName As String = "") As DataSet Implements ICustomerBase.GetContactsbyCustomerName
        ' The optional first and last names default to empty strings and are passed through
        ' unchanged.
        Dim oLookup As New ApiLookup
        oLookup.CPConnection = mCPCon
        Return oLookup.GetContactsbyCustomerName(customerName, contactFirstName, contactLastName)
    End Function

#Region "CreateByXML"
    ''' <summary>
    ''' API function:create a new customer object set from a xml.
    ''' </summary>
    ''' <param name="sXML">XML string to create the new customer object.</param>
    ''' <param name="sId">[out] New customer ID.</param>
    ''' <returns>0 - success; 
    ''' </returns>
    ''' <remarks>sXML should be in the format:
    ''' <customer>
    '''   <metadata>
    '''     <autocreate/>
    '''   </metadata>
    '''   <entity>
    '''      <id></id>
    '''      <userdefinedid></userdefinedid>
    '''      <name></name>
    '''      <alternatename></alternatename>
    '''      <description></description>
    ''' </remarks>
    Public Function CreateByXML(ByVal sXML As String, Optional ByRef sId As String = "") As Integer Implements ICustomerBase.CreateByXML
        ' Builds a separate ApiCustomer from the customer element of the cleaned XML and adds it,
        ' returning the new id through sId. It returns 0 on success, the failing step's code
        ' otherwise, and -9 when nothing is attempted or an exception occurs.
        Dim thisStack As New Diagnostics.StackFrame
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        Dim dom As New Xml.XmlDocument
        ' All properties and the Add go to this new object, not to Me. Only _Action and the error
        ' state are set on the current instance.
        Dim proj As New ApiCustomer
        Dim ret As Integer = -9


        Try
            mCPEx.SetSource(thisStack)
            thisStack = Nothing
            _Action = CPObjectAction.Create

            mCPEx.SetLogs(CPLogLevelType.INFO, "sXML", "")
            mCPEx.SetLogs(CPLogLevelType.VERBOSE, "Begin ApiCustomer.CreateByXML", "CreateByXML")

            ' From here we follow the standard process
            dom.LoadXml(COMUtility.CleanXMLString(sXML))
            proj.CPConnection = mCPCon
            ' When the customer element has no children, ret stays -9 and no error is recorded.
            ' When the element is missing, SelectSingleNode returns Nothing, HasChildNodes throws,
            ' and the Catch records the error while ret stays -9.
            If dom.SelectSingleNode("//customer").HasChildNodes Then
                ' Add runs only if every property was set without error. Otherwise the failing
                ' code is kept and reported.
                ret = proj.SetPropertiesByXML(dom.SelectSingleNode("//customer").OuterXml, True)
                If ret = 0 Then
                    ret = proj.Add(sId)
                Else
                    mCPEx.SetError(ret, "Error in CreateByXML.", True, "")
                End If

                ' A failure in either step records a second error naming the customer, in addition
                ' to any error recorded above.
                If ret <> 0 Then
                    mCPEx.SetError(ret, "Error in ApiCustomer.CreateByXML for customer: " & proj.Name, True, "")
                Else
                    mCPEx.SetLogs(CPLogLevelType.VERBOSE, "Successful creating customer: " & proj.Name, "Create Customer")
                End If
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        Finally
            CreateByXML = ret
            Me.mCPEx.CopyError(mCPEx, False)
            ' After the clone's errors are merged, logs are written from the instance exception
            ' and the clone is disposed instead of just being released.
            Me.mCPEx.WriteLogs(False)
            mCPEx.Dispose()
            dom = Nothing
            proj = Nothing
        End Try
    End Function

#End Region

End Class
