' Takes a customer XML element and turns it into a saved customer record. SetPropertiesByXML reads
' the XML into this object: the fields, the three business addresses, the UDF section and the
' billing offices. It then calls SetInternalIds, which fills in ids for references that came in
' only by name or user-defined id. Add builds a CustomerEntity from that state, saves it, and then
' saves the UDF XML kept in sxmlUDF, so the object should be loaded before Add runs. Every method
' works on a clone of mCPEx, copies its errors back into mCPEx in Finally, and writes the logs
' there.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports ADODB
Imports Albezo.GlobalConstants
Imports System.Reflection
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessRules
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices.Customer
Imports System.Runtime.InteropServices
Imports CMD = Albezo.CommonServices.BO

Partial Public Class ApiCustomer
    Inherits APIEntityBase
    Implements ICustomerBase

    ''' <summary>
    ''' Loads a customer element (CreateByXML, UpdateByXML) into this object: its fields through the
    ''' property metadata, the three customeraddress elements (id 1 to 3) into BusinessAddress1 to 3,
    ''' the billing offices, the udf section and the bypassmetadatacheck setting; references given
    ''' only by name or user-defined id get their ids from getInternalIds. With bNotInitialize False
    ''' the object is reset first. Returns 0, -7 for an invalid customer id, -9 when the XML cannot
    ''' be read.
    ''' </summary>
    Public Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim lEx As ApiException = mCPEx.Clone()
        ' Starts at -9, so any exception caught before the end of the Try gives -9. It only
        ' becomes 0 when every step has run.
        Dim iRet As Integer = -9
        Dim dsIds As DataSet = Nothing
        Dim xmlDoc As New XmlDocument
        Dim oCustomerNode As XmlNode
        Dim sCustomerId As String = String.Empty

        Try
            lEx.SetSource(New StackFrame)

            ' Strips a root wrapper so that DocumentElement is the customer element itself. For
            ' example, "<root><customer>…</customer></root>" becomes "<customer>…</customer>".
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            xmlDoc.LoadXml(COMUtility.CleanXMLString(sXML))
            oCustomerNode = xmlDoc.DocumentElement

            ' bNotInitialize defaults to True, so values already on the object are kept and the
            ' XML is layered on top. Passing False resets the object first.
            If Not bNotInitialize Then
                initial()
            End If

            ' Billing offices given with their id are added to BillingOffices here; the others
            ' come back as rows to resolve.
            dsIds = getInternalIds(xmlDoc.OuterXml)

            ' The trimmed id is held back here and only assigned to CustomerId at the end, so
            ' nothing later in the method overwrites it. An empty customerid element is accepted
            ' and leaves the id untouched.
            If Not oCustomerNode.SelectSingleNode("customerid") Is Nothing Then
                sCustomerId = Trim(oCustomerNode.SelectSingleNode("customerid").InnerText)
                If sCustomerId.Length > 0 AndAlso Not COMUtility.IsValidId(sCustomerId, False) Then
                    ' iRet is set before SetError, so -7 is the return value only if control
                    ' leaves the Try before iRet is set to 0.
                    iRet = -7
                    lEx.SetError(iRet, "Invalid CustomerId.", True, "")
                End If
            End If

            Dim oNode As XmlNode = oCustomerNode.SelectSingleNode("bypassmetadatacheck")
            If Not oNode Is Nothing Then
                Me.BypassMetadataCheck = BypassMetadataCheckConvert(oNode.InnerText, IsNumeric(oNode.InnerText))
                ' The node is removed after it is read, so xmlNodeToEntity does not also try to
                ' map it as a customer field.
                oCustomerNode.RemoveChild(oNode)
            End If

            oNode = oCustomerNode.SelectSingleNode("udf")
            If Not oNode Is Nothing Then
                ' The udf XML is kept only when it has children. An empty udf element is removed
                ' but leaves any earlier sxmlUDF in place. SetInternalIds and Add later use
                ' sxmlUDF.
                If oNode.HasChildNodes Then sxmlUDF = oNode.OuterXml
                oCustomerNode.RemoveChild(oNode)
            End If

            ' Each address is routed by its id attribute. Anything other than "1", "2" or "3", or
            ' a missing attribute, leaves oTarget Nothing and the address is skipped, as is an
            ' address with no child nodes.
            For Each oAddress As XmlNode In oCustomerNode.SelectNodes("customeraddresses/customeraddress")
                Dim oTarget As ApiCustomerAddress = Nothing
                Select Case If(oAddress.Attributes("id") Is Nothing, "", oAddress.Attributes("id").Value)
                    Case "1"
                        oTarget = BusinessAddress1
                    Case "2"
                        oTarget = BusinessAddress2
                    Case "3"
                        oTarget = BusinessAddress3
                End Select
                If Not oTarget Is Nothing AndAlso oAddress.HasChildNodes Then
                    ' The address gets this object's connection before it parses. A failure is
                    ' copied as an error, but the loop goes on with the next address.
                    oTarget.CPConnection = mCPCon
                    If oTarget.SetPropertiesByXML(oAddress.OuterXml, True) <> 0 Then lEx.CopyError(oTarget.CPException, False)
                End If
            Next

            ' Runs after the bypassmetadatacheck and udf nodes have been removed, so only plain
            ' customer fields and the addresses are mapped here.
            xmlNodeToEntity(oCustomerNode, False)

            ' Runs after xmlNodeToEntity, so ids resolved from names overwrite whatever id the
            ' field mapping set for the same reference.
            SetInternalIds(dsIds, xmlDoc)

            If sCustomerId.Length > 0 Then CustomerId = sCustomerId

            iRet = 0
        Catch e As Exception
            lEx.CopyError(e, False)
        Finally
            ' Errors raised anywhere in this method reach mCPEx only here, whether the Try
            ' finished or not.
            mCPEx.CopyError(lEx, False)
            mCPEx.WriteLogs(False)
            lEx.Dispose()
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Applies the rows from getInternalIds to the reference properties, then turns UDF
    ''' descriptions in sxmlUDF into codes using the document's additionalinfo node.
    ''' </summary>
    Private Sub SetInternalIds(ByVal dsIds As DataSet, ByRef mNodeXmlDoc As XmlDocument)
        Dim lEx As ApiException = mCPEx.Clone()
        Dim sId As String = String.Empty
        Dim sKey As String = String.Empty
        Try
            Dim xmlSdkDescDoc As XmlDocument

            If (Not dsIds Is Nothing) AndAlso dsIds.Tables.Count > 0 Then
                If dsIds.Tables(0).Rows.Count > 0 Then
                    Dim i As Int16

                    For i = 0 To dsIds.Tables(0).Rows.Count - 1
                        ' The key is the lowercased tag name up to its first dot. For example,
                        ' "Country2.Name" becomes "country2" and sets BusinessAddress2.Country.Id.
                        sKey = dsIds.Tables(0).Rows(i).Item("tagname").ToString.ToLower
                        sKey = sKey.Split(CType(".", Char))(0)
                        sId = dsIds.Tables(0).Rows(i).Item("id").ToString
                        ' "multirow" and "norow" are markers rather than ids. They only add
                        ' warning -11 or -10, and the property keeps its earlier id.
                        If sId = "multirow" Then
                            lEx.SetWarnings(-11, "Can't get internal id for [" & sKey & "] because duplicate name/userdefinedid exists in Albezo")
                            Continue For
                        End If
                        If sId = "norow" Then
                            lEx.SetWarnings(-10, "Can't get internal id for [" & sKey & "] because name/userdefinedid doesn't exist in Albezo")
                            Continue For
                        End If
                        ' Keys not listed here are ignored. Address references carry their address
                        ' number (1 to 3) in the key.
                        Select Case sKey
                            Case "industrytype"
                                IndustryType.Id = sId
                            Case "annualrevenue"
                                AnnualRevenue.Id = sId
                            Case "employees"
                                Employees.Id = sId
                            Case "accountmanager"
                                AccountManager.Id = sId
                            Case "salesrep"
                                SalesRep.Id = sId
                            Case "accounttype"
                                AccountType.Id = sId
                            Case "customerstatus"
                                CustomerStatus.Id = sId
                            Case "salesstatus"
                                SalesStatus.Id = sId
                            Case "salesregion"
                                SalesRegion.Id = sId
                            Case "campaign"
                                Campaign.Id = sId
                            Case "telemarketer"
                                Telemarketer.Id = sId
                            Case "parentcustomer"
                                ParentCustomer.Id = sId
                            Case "country1"
                                BusinessAddress1.Country.Id = sId
                            Case "country2"
                                BusinessAddress2.Country.Id = sId
                            Case "country3"
                                BusinessAddress3.Country.Id = sId
                            Case "stateprovince1"
                                BusinessAddress1.StateProvince.Id = sId
                            Case "stateprovince2"
                                BusinessAddress2.StateProvince.Id = sId
                            Case "stateprovince3"
                                BusinessAddress3.StateProvince.Id = sId
                            Case "worklocationgroup1"
                                BusinessAddress1.WorkLocationGroup.Id = sId
                            Case "worklocationgroup2"
                                BusinessAddress2.WorkLocationGroup.Id = sId
                            Case "worklocationgroup3"
                                BusinessAddress3.WorkLocationGroup.Id = sId
                            Case "worklocation1"
                                BusinessAddress1.WorkLocation.Id = sId
                            Case "worklocation2"
                                BusinessAddress2.WorkLocation.Id = sId
                            Case "worklocation3"
                                BusinessAddress3.WorkLocation.Id = sId
                            Case "billingoffice"
                                ' Each billingoffice row adds one more Identity. An office given
                                ' twice in the input appears twice in the list.
                                BillingOffices.Add(New Identity(sId))
                        End Select
                    Next
                End If
            End If

            'copy back to udf node field id
            xmlSdkDescDoc = New XmlDocument
            ' Only runs when SetPropertiesByXML stored a non-empty udf section. The udf XML is
            ' rewritten in place and stored back into sxmlUDF for interSaveUDF.
            If Not String.IsNullOrEmpty(sxmlUDF) Then
                xmlSdkDescDoc.LoadXml(sxmlUDF)
                _oLookup.CPConnection = mCPCon
                _oLookup.GetUDFCodeByDescription(xmlSdkDescDoc.SelectSingleNode("//udf"), mNodeXmlDoc.SelectSingleNode("//additionalinfo"))
                sxmlUDF = xmlSdkDescDoc.OuterXml
                xmlSdkDescDoc = Nothing
            End If
        Catch e As Exception
            lEx.CopyError(e, True)
        Finally
            mCPEx.CopyError(lEx, False)
            mCPEx.WriteLogs(False)
            lEx.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' For each Identity in Items, builds an element named sNodeName holding id, name and
    ''' alternatename children, and appends it to itemsNodes. An empty list appends nothing.
    ''' itemsNodes must belong to xmlDoc, because XmlDocument refuses to append nodes created by
    ''' another document.
    ''' </summary>
    Private Sub GetListOfBillingOfficeNodes(ByVal xmlDoc As XmlDocument, ByVal itemsNodes As XmlNode, ByVal Items As List(Of Identity), ByVal sNodeName As String)
        Dim lEx As ApiException = mCPEx.Clone()
        lEx.SetSource(New StackFrame)

        Try
            lEx.SetLogs(CPLogLevelType.VERBOSE, "Load list of billing office collection.", "[GetListOfBillingOfficeNodes]")

            Dim i As Integer

            For i = 0 To Items.Count - 1
                Dim oNodea As XmlNode = xmlDoc.CreateElement(sNodeName)
                Dim oNodeb As XmlNode = xmlDoc.CreateElement("id")
                oNodeb.InnerText = Items(i).Id
                oNodea.AppendChild(oNodeb)
                oNodeb = Nothing

                oNodeb = xmlDoc.CreateElement("name")
                oNodeb.InnerText = Items(i).Name
                oNodea.AppendChild(oNodeb)
                oNodeb = Nothing

                oNodeb = xmlDoc.CreateElement("alternatename")
                oNodeb.InnerText = Items(i).AlternateName
                oNodea.AppendChild(oNodeb)
                oNodeb = Nothing

                itemsNodes.AppendChild(oNodea)
            Next
        Catch ex As Exception
            'For Lookup list creation methods, we don't need stop process on error.
            mCPEx.SetError(-1700, "", True, "")
            lEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(lEx, False)
            lEx.WriteLogs(False)
            lEx = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Inserts the customer as a new record. On return, sId holds the CustomerId used, either the
    ''' one given or a new GUID. It is empty if an exception ended the Try.
    ''' </summary>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer

        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New StackFrame)
        oEx.SetLogs(CPLogLevelType.DEBUG, sId, "[sId]:")

        ' Marks this object's action as an insert before anything else runs.
        mAction = CPObjectAction.Insert

        Dim lResult As Integer

        Dim lret As Integer = -9
        lResult = -9
        Try
            Me.InitializeGlobalContext()

            If Not validateConnection() Then
                lResult = CPERR_CONNECTION_NOT_VALID
                oEx.SetError(lResult, "", True, "")
            End If

            ' When the caller supplies an id, it must pass IsValidId and must not already exist.
            ' When the caller passes none, a fresh GUID string is generated.
            If Len(sId) > 0 Then
                If Not (COMUtility.IsValidId(sId, False)) Then
                    oEx.SetError(-7, "[sId]", True, "")
                End If

                Me.CustomerId = sId

                If (Me.Exists("")) Then
                    oEx.SetError(-7, "The CustomerId already exists.", True, "")
                End If
            Else
                Me.CustomerId = COMUtility.Guid2String(Guid.NewGuid)
            End If


            ' If no valid creator is set, the creator defaults to the connection's user.
            If _CreatedBy Is Nothing OrElse Not COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) Then
                _CreatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            ' Passes the UDF XML through COMUtility.AddActionForUDF before validation, since
            ' interSaveUDF saves it after the insert.
            If sxmlUDF <> "" Then
                sxmlUDF = COMUtility.AddActionForUDF(sxmlUDF, mCPEx)
            End If
            If Not validateMe() Then
                oEx.SetError(-9, "Validation failed.", True, "")
            End If

            'autonumber 
            UserDefinedCustomerId = getAutoNumber("A", UserDefinedCustomerId, "")

            Dim bStatus As Boolean
            ' Only sales status Q, N or C (in any case) marks the customer as qualified. U, P, D,
            ' an empty id or any other value gives False. For example, "q" becomes "Q", which
            ' gives True.
            Select Case UCase(SalesStatus.Id)
                Case "U", "P", "D"
                    bStatus = False
                Case "Q", "N", "C"
                    bStatus = True
                Case Else
                    bStatus = False
            End Select

            Dim sGuid As Guid = Guid.NewGuid
            Dim sGuidFormatted As String = COMUtility.FormatGuid(sGuid.ToString(), False)
            Dim sComments As String
            sComments = "Added through API: " & COMUtility.Empty2Nothing(mCPVars.GetProperty("HistoryUpdates"), DbType.String, COMUtility.CPRetType.ReturnDataTypeMini, "")

            ' New Guid throws if CustomerId is not in a GUID format. That exception lands in the
            ' outer Catch, which clears CustomerId.
            Dim customer As CustomerEntity = CustomerEntity.NewCustomer(New Guid(Me.CustomerId))
            With customer
                .SetMetaDataCheck(CMD.CPMetadataCheck.CheckAll)  ' for force it apply to table
                .HistoryComment = sComments
                .Name = Me.Name
                .AlternateName = COMUtility.Empty2Nothing(Me.AlternateName, DbType.String, COMUtility.CPRetType.ReturnNothing, "")
                .Description = COMUtility.Empty2Nothing(Me.Description, DbType.String, COMUtility.CPRetType.ReturnNothing, "")
                .Business1Address = Me.BusinessAddress1.AddressLine
                .Business1AddressLine2 = Me.BusinessAddress1.AddressLine2
                .Business1AddressLine3 = Me.BusinessAddress1.AddressLine3
                .Business1City = Me.BusinessAddress1.City
                .Business1Postal = Me.BusinessAddress1.PostalCode
                ' An empty id is turned into _NULLGUID before the Empty2IdentityField conversion.
                ' Countries use Empty2CodeField instead because they are codes rather than
                ' identities.
                .Business1Province = COMUtility.Empty2IdentityField(IIf(Me.BusinessAddress1.StateProvince.Id = "", _NULLGUID, Me.BusinessAddress1.StateProvince.Id))
                .Business1Country = COMUtility.Empty2CodeField(Me.BusinessAddress1.Country.Id)
                .Business1WorkLocationGroupId = COMUtility.Empty2IdentityField(IIf(Me.BusinessAddress1.WorkLocationGroup.Id = "", _NULLGUID, Me.BusinessAddress1.WorkLocationGroup.Id))
                .Business1WorkLocationId = COMUtility.Empty2IdentityField(IIf(Me.BusinessAddress1.WorkLocation.Id = "", _NULLGUID, Me.BusinessAddress1.WorkLocation.Id))
                .Business2Address = Me.BusinessAddress2.AddressLine
                .Business2AddressLine2 = Me.BusinessAddress2.AddressLine2
                .Business2AddressLine3 = Me.BusinessAddress2.AddressLine3
                .Business2City = Me.BusinessAddress2.City
                .Business2Postal = Me.BusinessAddress2.PostalCode
                .Business2Province = COMUtility.Empty2IdentityField(IIf(Me.BusinessAddress2.StateProvince.Id = "", _NULLGUID, Me.BusinessAddress2.StateProvince.Id))
                .Business2Country = COMUtility.Empty2CodeField(Me.BusinessAddress2.Country.Id)
                .Business2WorkLocationGroupId = COMUtility.Empty2IdentityField(IIf(Me.BusinessAddress2.WorkLocationGroup.Id = "", _NULLGUID, Me.BusinessAddress2.WorkLocationGroup.Id))
                .Business2WorkLocationId = COMUtility.Empty2IdentityField(IIf(Me.BusinessAddress2.WorkLocation.Id = "", _NULLGUID, Me.BusinessAddress2.WorkLocation.Id))

                .Business3Address = Me.BusinessAddress3.AddressLine
                .Business3AddressLine2 = Me.BusinessAddress3.AddressLine2
                .Business3AddressLine3 = Me.BusinessAddress3.AddressLine3
                .Business3City = Me.BusinessAddress3.City
                .Business3Postal = Me.BusinessAddress3.PostalCode
                .Business3Province = COMUtility.Empty2IdentityField(IIf(Me.BusinessAddress3.StateProvince.Id = "", _NULLGUID, Me.BusinessAddress3.StateProvince.Id))
                .Business3Country = COMUtility.Empty2CodeField(Me.BusinessAddress3.Country.Id)
                .Business3WorkLocationGroupId = COMUtility.Empty2IdentityField(IIf(Me.BusinessAddress3.WorkLocationGroup.Id = "", _NULLGUID, Me.BusinessAddress3.WorkLocationGroup.Id))
                .Business3WorkLocationId = COMUtility.Empty2IdentityField(IIf(Me.BusinessAddress3.WorkLocation.Id = "", _NULLGUID, Me.BusinessAddress3.WorkLocation.Id))
                .CustomerServicePhone = Me.CustomerServicePhone
                .ExecutiveOfficePhone = Me.ExecutiveOfficePhone
                .FaxPhone = Me.FaxPhone
                .HRPhone = Me.HRPhone
                .MainPhone = Me.MainPhone
                .MarketingPhone = Me.MarketingPhone
                .OtherPhone = Me.OtherPhone
                .SalesPhone = Me.SalesPhone
                .SecurityPhone = Me.SecurityPhone
                .TechnicalSupportPhone = Me.TechnicalSupportPhone
                .TollFreePhone = Me.TollfreePhone
                .Qualified = bStatus
                .WebSite = Me.WebSite

                ' These references go through the nullable conversion, so an empty id can be
                ' stored as no value rather than as a null GUID.
                .IndustryType = COMUtility.Empty2IdentityFieldNullable(Me.IndustryType.Id)
                .AnnualRevenue = COMUtility.Empty2IdentityFieldNullable(Me.AnnualRevenue.Id)
                .Employees = COMUtility.Empty2IdentityFieldNullable(Me.Employees.Id)
                .AccountManagerId = COMUtility.Empty2IdentityFieldNullable(Me.AccountManager.Id)
                .AccountType = COMUtility.Empty2IdentityFieldNullable(Me.AccountType.Id)
                .SalesRegion = COMUtility.Empty2IdentityFieldNullable(Me.SalesRegion.Id)
                .CampaignId = COMUtility.Empty2IdentityFieldNullable(Me.Campaign.Id)
                .AllowEngagement = Me.AllowEngagement
                .UserDefinedCustomerId = Me.UserDefinedCustomerId
                .SalesStatus = COMUtility.Empty2CodeField(Me.SalesStatus.Id)
                .AvailableToAll = True
                .CustomerStatus = COMUtility.Empty2IdentityFieldNullable(Me.CustomerStatus.Id)
                .Reference = Me.Reference
                .SANSurveyCustomer = Me.SANSurveyCustomer
                .AllowReportCard = Me.AllowReportCard
                .ParentCustomerId = COMUtility.Empty2IdentityFieldNullable(Me.ParentCustomer.Id)
                .SalesRepId = COMUtility.Empty2IdentityFieldNullable(Me.SalesRep.Id)
                .TelemarketerId = COMUtility.Empty2IdentityFieldNullable(Me.Telemarketer.Id)
                .TaxExemptID = Me.TaxExemptId
                .TaxExempt = Me.TaxExempt
                .VATRegNumber = Me.VATRegNumber
                ' Billing offices are rebuilt from BillingOffices. Each Id must parse as a Guid,
                ' or the insert fails before Save is called.
                .CustomerBillingOffices.Clear()
                Dim i As Integer = 0
                For i = 0 To Me.BillingOffices.Count - 1
                    customer.CustomerBillingOffices.NewCustomerBillingOfficeItem.BillingOfficeId = New CMD.DataTypes.IdentityField(Of Guid)(New Guid(Me.BillingOffices(i).Id))
                Next

            End With

            customer.ExternalClient = True

            ' Save is attempted only if the entity has no broken rules. Otherwise every broken
            ' rule becomes one line such as "RuleName: X Description: Y" in error -1.
            If customer.IsSavable Then
                Try
                    ' A failure inside Save is recorded, but lResult stays -9 and the UDF step is
                    ' skipped.
                    customer.Save()
                    lResult = 0
                Catch ex2 As Exception
                    lret = lResult
                    oEx.CopyError(ex2, True)
                End Try
            Else
                lResult = -1
                Dim result_bldr As New System.Text.StringBuilder
                Dim broken As Csla.Rules.BrokenRule
                For Each broken In customer.GetAllBrokenRules
                    result_bldr.AppendFormat("RuleName: {0} Description: {1}", broken.RuleName, broken.Description)
                    result_bldr.AppendLine()
                Next
                oEx.SetError(-1, result_bldr.ToString, False, "")
            End If
            If lResult = 0 Then

                ' UDF values are saved only after the customer row exists. If this step fails, Add
                ' returns its code even though the customer has already been inserted.
                lret = Me.interSaveUDF("", False)

                If lret = 0 Then
                    Dim ssid As Guid = customer.CustomerId
                    Dim ssid_str As String = ssid.ToString()
                    oEx.SetLogs(CPLogLevelType.INFO, Me.CustomerId, "Add Customer for Customer [" & Me.Name & "] successfully, new CustomerId:")
                Else
                    lResult = lret
                    oEx.SetError(lResult, "Save UDF failed.", False, "")
                    oEx.SetLogs(CPLogLevelType.WARN, "Customer for Customer [" & Me.Name & "] has been inserted, but save UDF failed.", "")
                End If
            End If

            Add = lResult

        Catch e As Exception
            Add = lResult
            ' Clearing the id makes the Finally block hand an empty sId back to the caller after
            ' an exception.
            Me.CustomerId = ""
            oEx.CopyError(e, True)

        Finally
            ' Runs on every path, so the caller always receives the id that is current at the end,
            ' including one generated above.
            sId = Me.CustomerId
            mCPEx.CopyError(oEx, False)
            oEx.WriteLogs(False)
            oEx = Nothing
        End Try
    End Function
End Class
