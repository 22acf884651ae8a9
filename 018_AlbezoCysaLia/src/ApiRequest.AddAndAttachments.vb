Imports Csla
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports System.Text
Imports Albezo.BusinessServices.Request
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Shared.NameValueLists

''' <summary>
''' The request members the web service calls besides those of the other ApiRequest files: add,
''' the look-ups by request number, the attachments, the assignees and the categories.
''' </summary>
Partial Public Class ApiRequest

    ''' <summary>
    ''' Creates the request from this object's properties, as Update saves them to an existing one,
    ''' and returns its id in sId. Returns 0, or the error number (the validation, workflow and save
    ''' steps set theirs on mCPEx).
    ''' </summary>
    Public Function Add(Optional ByRef sId As String = "") As Integer
        ' Starts as a generic failure code and is returned unchanged unless a later step replaces
        ' it.
        Dim iRtn As Integer = ApiErrors.BadObjErr

        Try
            Call InitializeGlobalContext()
            Call mCPEx.SetSource(New StackFrame)
            _Action = CPObjectAction.Add

            ' A lost connection is recorded as NoConnection, and iRtn carries that code.
            If Not mCPCon.Connected Then
                iRtn = ApiErrors.NoConnection
                Call mCPEx.SetError(ApiErrors.NoConnection, "No connection to the database", True)
            End If
            _oLookup.CPConnection = mCPCon

            If Not ValidateMe() Then
                Call mCPEx.SetError(ApiErrors.PSDataErr, "Failed validation in Request data, check logs for details", True)
            End If

            ' Only a non-empty assignment id is checked. CheckIfResource decides whether it names
            ' a resource or a queue, and that choice picks ResourceId or QueueId below. Both sides
            ' of And are evaluated, so IsValidId runs even for an empty id.
            If (Assignment.Id.Length <> 0) And (COMUtility.IsValidId(Assignment.Id) = True) Then
                ResourceOrQueue = CheckIfResource(Assignment.Id)
            End If

            ' Workflow rules are checked before the save with the Add action, and again after a
            ' successful save with the argument 2.
            iRtn = ValidateWorkFlow(CPObjectAction.Add)
            If iRtn <> 0 Then
                Call mCPEx.SetError(iRtn, "Error in Workflow validation.", True)
            End If

            ' Demand data is required only when RequestDemandNecessary is True. True with an empty
            ' RequestDemand fails with BoEqErr; True with data, or False with anything, goes on to
            ' create the request.
            If (RequestDemandNecessary AndAlso RequestDemand <> "") Or RequestDemandNecessary = False Then
                ' The id is created here so it is known before the save and can be returned in
                ' sId.
                Dim newId As Guid = Guid.NewGuid
                Dim oReq As RequestEntity = RequestEntity.NewRequest(newId)
                With oReq
                    .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)
                    .CustomerId = COMUtility.Empty2IdentityField(Customer.Id)
                    .EngagementId = COMUtility.Empty2IdentityField(Engagement.Id)
                    ' An empty initiator falls back to the connected user's id.
                    .Initiator = COMUtility.Empty2IdentityField(IIf(Initiator.Id = "", mCPCon.AlbezoUserId, Initiator.Id))
                    .HelpDeskId = COMUtility.Empty2IdentityField(HelpDesk.Id)
                    .Product = COMUtility.Empty2IdentityField(Product.Id)
                    .RequestType = COMUtility.Empty2CodeField(RequestType.Id)
                    .RequestPriority = COMUtility.Empty2IdentityField(Priority.Id)
                    .RequestStatus = COMUtility.Empty2CodeField(Status)
                    .HistoryCommentOnClientPortal = PublicComment
                    .HistoryComment = HistoryUpdate
                    ' An empty project is stored as _NULLGUID rather than left empty.
                    .ProjectId = COMUtility.Empty2IdentityField(IIf(Project.Id = "", _NULLGUID, Project.Id))
                    ' The assignment goes to one of the two fields, and the other is built from an
                    ' empty string. With ResourceOrQueue True, ResourceId takes Assignment.Id and
                    ' QueueId is built from ''.
                    .QueueId = COMUtility.Empty2IdentityFieldNullable(IIf(ResourceOrQueue, "", Assignment.Id))
                    .ResourceId = COMUtility.Empty2IdentityFieldNullable(IIf(ResourceOrQueue, Assignment.Id, ""))
                    .RequestCategory = COMUtility.Empty2IdentityFieldNullable(Category.Id)
                    .Description = Description
                    .RequestSubCategory = COMUtility.Empty2IdentityFieldNullable(SubCategory.Id)
                    .DateRequired = CType(DateRequired, SmartDate)
                    .Cause = Cause
                    .Details = Details
                    .Solution = Solution
                    .KBId = Guid.Empty
                    ' A quantity of 0 is stored as no quantity; any other value is converted to
                    ' Short?.
                    If Quantity = 0 Then
                        .Quantity = Nothing
                    Else
                        .Quantity = CType(Quantity, Short?)
                    End If
                    ' The Boolean is stored as 1 or 0.
                    .Suspend = If(Suspend, 1, 0)
                    .ParentRequestId = COMUtility.Empty2IdentityFieldNullable(ParentRequest.Id)
                    .Responsible = COMUtility.Empty2IdentityField(Responsible.Id)
                    .ReferenceNumber = ReferenceNumber
                    .EstimatedHours = EstimatedHours
                    .ServicesCost = ServicesCost
                    .ExpenseCost = ExpenseCost
                    .ProductCost = ProductCost
                    .DemandsXML = RequestDemand
                    .ExternalClient = True
                End With

                ' When the entity is not savable, each broken rule becomes one 'RuleName: ...
                ' Description: ...' line of a single error message.
                If oReq.IsSavable Then
                    ' Save returns the saved object, so oReq is reassigned before RequestNum is
                    ' read from it.
                    oReq = oReq.Save()
                    ' sId and RequestId come from newId, the id the entity was created with.
                    sId = COMUtility.ValidatedId(newId.ToString, True, False)
                    RequestId = sId
                    RequestNumber = oReq.RequestNum
                    iRtn = 0
                Else
                    iRtn = ApiErrors.OBGenericErr
                    Dim strBuilder As New StringBuilder()
                    For Each brokenRule As Csla.Rules.BrokenRule In oReq.GetAllBrokenRules()
                        strBuilder.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                        strBuilder.AppendLine()
                    Next
                    Call mCPEx.SetError(ApiErrors.OBGenericErr, strBuilder.ToString(), True)
                End If

                ' Runs after the save attempt whatever its outcome, and the result of SaveUDF
                ' replaces iRtn.
                If Not sxmlUDF Is Nothing AndAlso sxmlUDF.Length > 0 Then
                    iRtn = SaveUDF()
                    If iRtn <> 0 Then
                        Call mCPEx.SetError(ApiErrors.UDFSaveErr, "Error saving UDF data for request " & RequestNumber, True)
                    End If
                End If

                ' The post-save workflow check runs only when every step so far left 0, and its
                ' result becomes the return value.
                If iRtn = 0 Then
                    iRtn = ValidateWorkFlow(2)
                End If
            Else
                iRtn = ApiErrors.BoEqErr
                Call mCPEx.SetError(ApiErrors.BoEqErr, "Cannot add request as Request demand data is required", True)
            End If
        Catch ex As Exception
            Call mCPEx.CopyError(ex)
            ' A code already set is kept. Only when iRtn is 0, as after a successful save, is it
            ' replaced by the number now on mCPEx.
            If iRtn = 0 Then iRtn = mCPEx.Number
        Finally
            Call mCPEx.WriteLogs()
        End Try

        Return iRtn
    End Function

    ''' <summary>
    ''' The request with this number, as GetById reads it (with customer and engagement names).
    ''' </summary>
    Public Function GetByNumber(ByVal sNumber As String) As DataSet
        ' Errors gather on a clone of mCPEx and reach mCPEx in Finally, on every path.
        Dim oEx As ApiException = mCPEx.Clone
        Dim dsResult As DataSet = Nothing

        Try
            oEx.SetSource(New StackFrame)
            oEx.SetLogs(CPLogLevelType.Input, sNumber, "sNumber:")
            _Action = CPObjectAction.View

            ' Trim and Len treat Nothing as empty, so Nothing is also reported as -7.
            If Len(Trim(sNumber)) = 0 Then
                oEx.SetError(-7, "[sNumber]", True, "")
            End If
            If Not mCPCon.Connected Then
                oEx.SetError(-25, "No connection to the database.", True, "")
            End If

            ' The id argument is empty and the number is given, so the number selects the request.
            dsResult = GetAllRequestData(String.Empty, sNumber)
        Catch ex As Exception
            oEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return dsResult
    End Function

    ''' <summary>
    ''' Deletes the request with this number (Delete with its id). Returns Delete's result, or -10
    ''' when no request has the number.
    ''' </summary>
    Public Function DeleteByNumber(ByVal sRequestNumber As String) As Integer
        Dim oEx As ApiException = mCPEx.Clone
        Dim iRtn As Integer = -9

        Try
            oEx.SetSource(New StackFrame)
            oEx.SetLogs(CPLogLevelType.Input, sRequestNumber, "sRequestNumber:")

            If Len(Trim(sRequestNumber)) = 0 Then
                iRtn = -7
                oEx.SetError(iRtn, "[sRequestNumber]", True, "")
            End If

            ' The number is resolved to an id first. Anything that is not a valid id counts as
            ' 'does not exist' and gives -10.
            Dim sRequestId As String = getRequestId(sRequestNumber, String.Empty, String.Empty)
            If Not COMUtility.IsValidId(sRequestId) Then
                iRtn = -10
                oEx.SetError(iRtn, "Request: " & sRequestNumber & " does not exist", True, "")
            End If

            ' Errors gathered so far are copied to mCPEx before Delete runs. The Catch copies them
            ' only when an exception occurs, so each path copies them once.
            mCPEx.CopyError(oEx, False)
            ' The result of Delete replaces any code set above.
            iRtn = Delete(sRequestId)
        Catch ex As Exception
            oEx.CopyError(ex, False)
            mCPEx.CopyError(oEx, False)
        Finally
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return iRtn
    End Function

    ''' <summary>
    ''' The content of an attachment, or Nothing when there is none with this id.
    ''' </summary>
    Public Function GetAttachmentById(ByVal sAttachmentId As String) As Byte()
        Dim oEx As ApiException = mCPEx.Clone
        Dim arrAttachment As Byte() = Nothing

        Try
            oEx.SetSource(New StackFrame)
            oEx.SetLogs(CPLogLevelType.Input, sAttachmentId, "sAttachmentId:")

            If Not COMUtility.IsValidId(sAttachmentId) Then
                oEx.SetError(-7, "[sAttachmentId]", True, "")
            End If
            If Not mCPCon.Connected Then
                oEx.SetError(-25, "No connection to the database.", True, "")
            End If

            Dim parameters As New ArrayList
            parameters.Add(New CPDBParameter("@AttachmentId", DbType.Guid, New Guid(sAttachmentId), ParameterDirection.Input))
            ' Reads only the content column of the one attachment. The id goes in as a Guid
            ' parameter for the ? placeholder.
            Dim ds As DataSet = New DBAccess(mCPCon.ConnectionString, "SqlClient").ExecuteDataSet("SELECT Attachment FROM RequestAttachment WITH (NOLOCK) WHERE AttachmentId = ?", parameters, CommandType.Text, MissingSchemaAction.Add, 0)

            ' No DataSet, no table, no row, or DBNull content each end in -10 on mCPEx and a
            ' Nothing result.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables(0).Rows(0)(0)) Then
                arrAttachment = CType(ds.Tables(0).Rows(0)(0), Byte())
            Else
                oEx.SetError(-10, "The attachment cannot be found.", False, "")
            End If
        Catch ex As Exception
            oEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return arrAttachment
    End Function

    ''' <summary>
    ''' The attachments (without their content) of this request, or only the one with the id given.
    ''' </summary>
    Public Function GetAttachments(Optional ByVal sAttachmentId As String = "") As DataSet
        Dim oEx As ApiException = mCPEx.Clone
        Dim dsResult As DataSet = Nothing

        Try
            oEx.SetSource(New StackFrame)
            oEx.SetLogs(CPLogLevelType.Input, sAttachmentId, "sAttachmentId:")

            If Not mCPCon.Connected Then
                oEx.SetError(-25, "No connection to the database.", True, "")
            End If

            Dim parameters As New ArrayList
            ' The content column Attachment is not selected here; GetAttachmentById returns it.
            Dim sSql As String = "SELECT AttachmentId, RequestId, Name, Description, FileName, Shared, CreatedOn, CreatedBy FROM RequestAttachment WITH (NOLOCK) WHERE "
            ' Len of Nothing is 0, so Nothing lists every attachment of the request. A given id
            ' selects that one attachment, whatever its RequestId.
            If Len(sAttachmentId) > 0 Then
                If Not COMUtility.IsValidId(sAttachmentId) Then oEx.SetError(-7, "[sAttachmentId]", True, "")
                sSql &= "AttachmentId = ?"
                parameters.Add(New CPDBParameter("@AttachmentId", DbType.Guid, New Guid(sAttachmentId), ParameterDirection.Input))
            Else
                ' Without an attachment id, this object's current RequestId must be a valid id.
                If Not COMUtility.IsValidId(RequestId) Then oEx.SetError(-7, "[RequestId]", True, "")
                sSql &= "RequestId = ?"
                parameters.Add(New CPDBParameter("@RequestId", DbType.Guid, New Guid(RequestId), ParameterDirection.Input))
            End If
            ' Oldest attachment first.
            sSql &= " ORDER BY CreatedOn"

            dsResult = New DBAccess(mCPCon.ConnectionString, "SqlClient").ExecuteDataSet(sSql, parameters, CommandType.Text, MissingSchemaAction.Add, 0)
        Catch ex As Exception
            oEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return dsResult
    End Function

    ''' <summary>
    ''' Deletes an attachment. Returns 0, or -10 when there is none with this id.
    ''' </summary>
    Public Function DeleteAttachmentById(ByVal sAttachmentId As String) As Integer
        Dim oEx As ApiException = mCPEx.Clone
        Dim iRtn As Integer = -9

        Try
            oEx.SetSource(New StackFrame)
            oEx.SetLogs(CPLogLevelType.Input, sAttachmentId, "sAttachmentId:")

            If Not COMUtility.IsValidId(sAttachmentId) Then
                iRtn = -7
                oEx.SetError(iRtn, "[sAttachmentId]", True, "")
            End If
            If Not mCPCon.Connected Then
                iRtn = -25
                ' A later check overwrites iRtn, so when the id is invalid and there is also no
                ' connection, -25 is the code kept.
                oEx.SetError(iRtn, "No connection to the database.", True, "")
            End If

            Dim parameters As New ArrayList
            parameters.Add(New CPDBParameter("@AttachmentId", DbType.Guid, New Guid(sAttachmentId), ParameterDirection.Input))
            ' ExecuteNonQuery returns the number of deleted rows. A result of 0 means no
            ' attachment had the id, which gives -10.
            If New DBAccess(mCPCon.ConnectionString, "SqlClient").ExecuteNonQuery("DELETE FROM RequestAttachment WHERE AttachmentId = ?", parameters, CommandType.Text, 0) > 0 Then
                iRtn = 0
            Else
                iRtn = -10
                oEx.SetError(iRtn, "The attachment cannot be found.", False, "")
            End If
        Catch ex As Exception
            oEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return iRtn
    End Function

    ''' <summary>
    ''' The resources and queues a request can be assigned to whose name starts with sSearchString.
    ''' </summary>
    Public Function GetAssignees(Optional ByVal sSearchString As String = "") As DataSet
        ' Guid.Empty is passed as the support desk, with the search string as given.
        Return getAssignmentList(Guid.Empty, sSearchString)
    End Function

    ''' <summary>
    ''' The resources and queues a request of this support desk can be assigned to.
    ''' </summary>
    Public Function GetAssigneesBySupportDeskId(ByVal sId As String) As DataSet
        ' An invalid id returns Nothing with -7 on mCPEx, whereas getAssignmentList returns an
        ' empty DataSet when it fails.
        If Not COMUtility.IsValidId(sId) Then
            mCPEx.SetError(-7, "[sId]", False, "")
            Return Nothing
        End If
        Return getAssignmentList(New Guid(sId), String.Empty)
    End Function

    Private Function getAssignmentList(ByVal helpDeskId As Guid, ByVal sSearchString As String) As DataSet
        Dim oEx As ApiException = mCPEx.Clone
        ' Created up front, so callers get an empty DataSet rather than Nothing when the lookup
        ' fails.
        Dim dsResult As New DataSet
        Dim oAdapter As New Csla.Data.ObjectAdapter()

        Try
            oEx.SetSource(New StackFrame)
            _Action = CPObjectAction.List

            InitializeGlobalContext()
            validateConnection()

            ' The row limit: a MaxSearchResult of 0 gives 5000, and any other value gives one
            ' less, so 100 gives 99.
            Dim iMaxRecord As Integer = CInt(IIf(mCPCon.MaxSearchResult = 0, 5000, mCPCon.MaxSearchResult - 1))
            ' '%' is appended to the search string as a prefix pattern: 'Jo' becomes 'Jo%' and ''
            ' becomes '%'. The list is read for the connected user, with this object's current
            ' RequestId and Project.Id and the UsersToPlan resource type.
            Dim oList As AssignmentNameValueList = AssignmentNameValueList.GetAssignments(New Guid(mCPCon.AlbezoUserId), COMUtility.String2Guid(RequestId, False), helpDeskId, COMUtility.String2Guid(Project.Id, False), CInt(CPEnumerations.ResourceType.UsersToPlan), sSearchString & "%", iMaxRecord)
            ' Only the Value of each list entry is kept. ObjectAdapter builds the table columns
            ' from that value's public properties.
            oAdapter.Fill(dsResult, (From item In oList Select item.Value).ToList)
        Catch ex As Exception
            oEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return dsResult
    End Function

    ''' <summary>
    ''' The references of a request element given by name or user-defined id instead of id
    ''' (customer, engagement, project, people, categories, support desk, parent request, priority,
    ''' product, type), resolved in one call to API_GetIdsForRequest as the other API objects resolve
    ''' theirs: rows with tagname and id ("multirow" or "norow" when several or none match). The
    ''' pkfields of additionalinfo name the key a tag is looked up by. Returns Nothing when every
    ''' reference has its id.
    ''' </summary>
    Private Function getInternalIds(ByVal sXML As String) As DataSet
        Dim oEx As ApiException = mCPEx.Clone
        Dim dsIds As DataSet = Nothing
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oReturnDoc As New System.Xml.XmlDocument

        Try
            oEx.SetSource(New StackFrame)
            oReturnDoc.LoadXml("<root></root>")
            ' With no XmlResolver, external DTDs or entities referenced by the input are not
            ' fetched while loading.
            oXmlDoc.XmlResolver = Nothing
            oXmlDoc.LoadXml(COMUtility.CleanXMLString(sXML))

            ' Only the first request element anywhere in the document is read, and of it only the
            ' direct children listed below.
            Dim oRequestNode As System.Xml.XmlNode = oXmlDoc.SelectSingleNode("//request")
            If Not oRequestNode Is Nothing Then
                For Each sTag As String In New String() {"customer", "engagement", "project", "initiator", "responsible", "assignment", "category", "helpdesk", "parentrequest", "priority", "product", "requesttype", "subcategory"}
                    Dim oNode As System.Xml.XmlNode = oRequestNode.SelectSingleNode(sTag)
                    ' A missing tag, or a child that is not an element, is skipped.
                    If oNode Is Nothing OrElse oNode.NodeType <> System.Xml.XmlNodeType.Element Then Continue For

                    Dim sId As String = If(oNode.SelectSingleNode("id") Is Nothing, "", Trim(oNode.SelectSingleNode("id").InnerText))
                    Dim sName As String = If(oNode.SelectSingleNode("name") Is Nothing, "", Trim(oNode.SelectSingleNode("name").InnerText))
                    Dim sFirstName As String = If(oNode.SelectSingleNode("firstname") Is Nothing, "", Trim(oNode.SelectSingleNode("firstname").InnerText))
                    Dim sLastName As String = If(oNode.SelectSingleNode("lastname") Is Nothing, "", Trim(oNode.SelectSingleNode("lastname").InnerText))
                    Dim sUserDefinedId As String = If(oNode.SelectSingleNode("userdefinedid") Is Nothing, "", Trim(oNode.SelectSingleNode("userdefinedid").InnerText))

                    ' A row is made only for a reference that has no id but has a name, a
                    ' user-defined id, or both a first and a last name. A first name alone is not
                    ' enough.
                    If sId.Length = 0 AndAlso (sName.Length > 0 Or sUserDefinedId.Length > 0 Or (sFirstName.Length > 0 And sLastName.Length > 0)) Then
                        Dim sTagName As String = sTag
                        Dim oPKField As System.Xml.XmlNode = oXmlDoc.SelectSingleNode("//additionalinfo/pkfields/" & sTag)
                        ' A pkfields entry for the tag is appended after a dot. For example,
                        ' pkfields/customer with the text 'userdefinedid' makes the tagname
                        ' 'customer.userdefinedid'.
                        If Not oPKField Is Nothing AndAlso Trim(oPKField.InnerText).Length > 0 Then sTagName = sTagName & "." & Trim(oPKField.InnerText)

                        Dim oElement As System.Xml.XmlElement = oReturnDoc.CreateElement("r")
                        oElement.SetAttribute("tagname", sTagName)
                        ' Always '' here, since rows are made only for references without an id.
                        oElement.SetAttribute("id", sId)
                        oElement.SetAttribute("name", sName)
                        oElement.SetAttribute("firstname", sFirstName)
                        oElement.SetAttribute("lastname", sLastName)
                        oElement.SetAttribute("userdefinedid", sUserDefinedId)
                        oReturnDoc.DocumentElement.AppendChild(oElement)
                    End If
                Next
            End If

            ' The stored procedure runs only when at least one reference needs resolving;
            ' otherwise Nothing is returned.
            If oReturnDoc.SelectNodes("//r").Count > 0 Then
                _oLookup.CPConnection = mCPCon
                Dim oParamArray As New ArrayList
                oParamArray.Add(New CPDBParameter("@XMLString", DbType.String, oReturnDoc.OuterXml))
                ' The login user's id is sent along with the XML as @ResourceId.
                oParamArray.Add(New CPDBParameter("@ResourceId", DbType.String, mCPCon.LoginUser.UserId))
                dsIds = _oLookup.executeDataSet("API_GetIdsForRequest", oParamArray, CommandType.StoredProcedure)
            End If
        Catch ex As Exception
            oEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return dsIds
    End Function

    ''' <summary>
    ''' The categories of a request type (code and description).
    ''' </summary>
    Public Function GetCategories(ByVal sRequestTypeId As String) As DataSet
        Dim oEx As ApiException = mCPEx.Clone
        Dim dsResult As New DataSet
        Dim oAdapter As New Csla.Data.ObjectAdapter()

        Try
            oEx.SetSource(New StackFrame)
            _Action = CPObjectAction.List

            ' Len of Nothing is 0, so Nothing is rejected too.
            If Len(sRequestTypeId) = 0 Then oEx.SetError(-7, "[sRequestTypeId]", True, "")
            InitializeGlobalContext()
            validateConnection()

            Dim oList As CategoryNameValueList = CategoryNameValueList.GetCategories(sRequestTypeId)
            ' Each entry's Key becomes the Code column, and its Value becomes the Description
            ' column.
            oAdapter.Fill(dsResult, (From item In oList Select Code = item.Key, Description = item.Value).ToList)
        Catch ex As Exception
            oEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return dsResult
    End Function

End Class
