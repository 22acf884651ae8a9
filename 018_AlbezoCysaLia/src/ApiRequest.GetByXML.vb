' Builds an XML description of one stored request by filling a template, either the caller's XML
' or the class's _RequestXMLTemplate when none is passed. The request id comes from the parameter,
' then the template's requestid element, then this object's own RequestId. A separate ApiRequest
' is loaded by that id through mCPCon, and its values are written into the matching child elements
' of the template's request element. Problems for the call are gathered in a clone of mCPEx and
' merged back into mCPEx in Finally. On a warning, an error or an exception, the caller gets back
' the input sXML unchanged, which is an empty string when the template was used.
Imports System.Xml
Imports Albezo.Base.BusinessBase
Imports Albezo.CysaLia.COMUtility

Partial Public Class ApiRequest
    Inherits APIBase
    Implements IRequestBase

#Region "IRequestBase Implementation"

#Region "GetByXML retrieves and returns xml data for a request"

    ''' <summary>
    ''' Both parameters are optional. An empty sXML selects the built-in template, and an empty
    ''' sRequestId makes the method look for the id elsewhere.
    ''' </summary>
    Public Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sRequestId As String = "") As String Implements IRequestBase.GetByXML
        Dim sf As New StackFrame
        Dim xmlData As XmlDocument = New XmlDocument
        Dim xmlNodes As XmlNodeList = Nothing
        ' Warnings and errors from this call go into this clone first, so they reach the shared
        ' mCPEx only once, through CopyError in Finally.
        Dim cpE As ApiException = mCPEx.Clone
        Dim req As ApiRequest = New ApiRequest
        Dim RequestId As String = String.Empty
        Dim ApiErr As Integer = 0
        ' Starting the result as the input means every path that leaves the Try early returns
        ' exactly what the caller passed. The value is replaced only at the end of a successful
        ' fill.
        Dim ResultXML As String = sXML

        Try
            ' The error context is taken from the stack frame created at the top of the method,
            ' and the frame is not used after this.
            Call cpE.SetSource(sf) 'setup error context
            sf = Nothing

            'parse XML -- if using template, substitute passed value of ID
            If sXML = String.Empty Then
                Call xmlData.LoadXml(_RequestXMLTemplate)
            Else
                ' Only caller-supplied XML goes through CleanXMLString, not the template.
                ' Malformed XML makes LoadXml throw, and the exception is handled by the Catch
                ' block.
                Call xmlData.LoadXml(COMUtility.CleanXMLString(sXML))
            End If

            ' _Action is cleared on every call before the id is resolved, even when the call later
            ' stops with the missing-id warning.
            _Action = Nothing

            'get RequestId from XML or use passed parameter
            If sRequestId = String.Empty Then
                ' When no id parameter is given, the id is read from the first requestid element
                ' anywhere in the document. It is used as is and not passed through IsValidId.
                If xmlData.SelectSingleNode("//requestid") IsNot Nothing Then
                    RequestId = xmlData.SelectSingleNode("//requestid").InnerXml
                    'do not check for validity of id from XML!!!!
                End If
            Else
                RequestId = sRequestId
                ' A passed id that fails IsValidId is blanked rather than rejected, so the
                ' fallback to this object's RequestId below can still apply.
                If Not COMUtility.IsValidId(RequestId, False) Then RequestId = String.Empty
            End If
            ' if the argument was passed in error and an RequestId is set on the Request object, use it instead
            If RequestId.Length = 0 AndAlso Not Me.RequestId Is Nothing AndAlso Me.RequestId.Length <> 0 Then
                ' Example: sRequestId = "x" fails IsValidId and becomes empty, so if Me.RequestId
                ' is set, that id is loaded instead. This fallback also covers a template whose
                ' requestid element is missing or empty.
                RequestId = Me.RequestId
            End If

            If RequestId.Length = 0 Then
                ' Exit Try jumps straight to Finally, so the warning is still merged and logged,
                ' and the original sXML is returned.
                ApiErr = -7
                Call cpE.SetWarnings(ApiErr, "Invalid or missing parameter: sRequestId")
                Exit Try
            End If

            'retrieve requested Request object
            req.CPConnection = mCPCon
            ' The data is loaded into the separate req object, so this object's own fields are not
            ' filled by this call. A return value of 0 means success, and any other value is
            ' reported as an error further down.
            ApiErr = req.GetById(RequestId)

            ' Only direct children of the first request element are filled. Elements the template
            ' leaves out are not produced, and unknown element names are left untouched. If
            ' request has no children, nothing is filled and ResultXML stays equal to sXML.
            If ApiErr = 0 Then
                ' convert request to xml and put values into output template
                If xmlData.SelectSingleNode("//request").HasChildNodes Then
                    For Each node As XmlNode In xmlData.SelectSingleNode("//request").ChildNodes
                        ' xmlNodes holds the children of compound elements such as assignment or
                        ' customer. It is Nothing for leaf elements, which makes every compound
                        ' branch below skip its inner loop.
                        If node.HasChildNodes Then xmlNodes = node.ChildNodes Else xmlNodes = Nothing

                        'process each node in the XML
                        Select Case node.Name
                            ' Outer element names are matched case-sensitively, while the inner
                            ' id, name and alternatename names are matched after ToLower. The
                            ' creation fields are written unconditionally, and the date is
                            ' formatted by CStr using the current culture.
                            Case "createdbyid" : node.InnerText = req.CreatedBy.ActionPerson.Id
                            Case "createdon" : node.InnerText = CStr(req.CreatedBy.ActionDate)
                            Case "deleted" : node.InnerText = req.Deleted.ToString
                            ' The update fields are written only when they hold real data: a valid
                            ' id, and a date later than DateTime.MinValue. A request that was
                            ' never updated keeps whatever text the template already had.
                            Case "updatedbyid" : If IsValidId(req.UpdatedBy.ActionPerson.Id, False) Then node.InnerText = req.UpdatedBy.ActionPerson.Id
                            Case "updatedon" : If IsDate(req.UpdatedBy.ActionDate) AndAlso req.UpdatedBy.ActionDate > DateTime.MinValue Then node.InnerText = CStr(req.UpdatedBy.ActionDate)

                            'Request properties
                            Case "assignment"
                                ' All compound branches follow the same rule: the id is written
                                ' only if IsValidId(..., True) accepts it, and a name only if it
                                ' is non-empty. Otherwise the template's own text for that
                                ' subelement stays in place.
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.Assignment.Id, True) Then subnode.InnerText = req.Assignment.Id
                                            Case "name" : If req.Assignment.Name <> String.Empty Then subnode.InnerText = req.Assignment.Name
                                            Case "alternatename" : If req.Assignment.AlternateName <> String.Empty Then subnode.InnerText = req.Assignment.AlternateName
                                        End Select
                                    Next
                                End If
                            Case "category"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.Category.Id, True) Then subnode.InnerText = req.Category.Id
                                            Case "name" : If req.Category.Name <> String.Empty Then subnode.InnerText = req.Category.Name
                                        End Select
                                    Next
                                End If
                            ' Text fields such as cause, description and details are written only
                            ' when non-empty, so an empty value keeps the template's default
                            ' instead of clearing it.
                            Case "cause" : If req.Cause <> String.Empty Then node.InnerText = req.Cause
                            Case "customer"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.Customer.Id, True) Then subnode.InnerText = req.Customer.Id
                                            Case "name" : If req.Customer.Name <> String.Empty Then subnode.InnerText = req.Customer.Name
                                            Case "alternatename" : If req.Customer.AlternateName <> String.Empty Then subnode.InnerText = req.Customer.AlternateName
                                        End Select
                                    Next
                                End If
                            ' Only dates later than the literal #1/1/1754# are written. For
                            ' example, a DateRequired of 1/1/1754 or earlier leaves the template
                            ' text as it is.
                            Case "daterequired" : If IsDate(req.DateRequired) AndAlso req.DateRequired > #1/1/1754# Then node.InnerText = CStr(req.DateRequired)
                            Case "description" : If req.Description <> String.Empty Then node.InnerText = req.Description
                            Case "details" : If req.Details <> String.Empty Then node.InnerText = req.Details
                            Case "engagement"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.Engagement.Id, True) Then subnode.InnerText = req.Engagement.Id
                                            Case "name" : If req.Engagement.Name <> String.Empty Then subnode.InnerText = req.Engagement.Name
                                            Case "alternatename" : If req.Engagement.AlternateName <> String.Empty Then subnode.InnerText = req.Engagement.AlternateName
                                        End Select
                                    Next
                                End If
                            ' Numeric fields are always written with ToString, so a zero value
                            ' appears as "0" and overwrites any template default. Number
                            ' formatting follows the current culture.
                            Case "estimatedhours" : node.InnerText = req.EstimatedHours.ToString
                            Case "expensecost" : node.InnerText = req.ExpenseCost.ToString
                            Case "helpdesk"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.HelpDesk.Id, True) Then subnode.InnerText = req.HelpDesk.Id
                                            Case "name" : If req.HelpDesk.Name <> String.Empty Then subnode.InnerText = req.HelpDesk.Name
                                        End Select
                                    Next
                                End If
                            Case "history" : If req.History <> String.Empty Then node.InnerText = req.History
                            Case "historyupdate" : If req.HistoryUpdate <> String.Empty Then node.InnerText = req.HistoryUpdate
                            Case "initiator"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.Initiator.Id, True) Then subnode.InnerText = req.Initiator.Id
                                            Case "name" : If req.Initiator.Name <> String.Empty Then subnode.InnerText = req.Initiator.Name
                                            Case "alternatename" : If req.Initiator.AlternateName <> String.Empty Then subnode.InnerText = req.Initiator.AlternateName
                                        End Select
                                    Next
                                End If
                            Case "parentrequest"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.ParentRequest.Id, True) Then subnode.InnerText = req.ParentRequest.Id
                                            Case "name" : If req.ParentRequest.Name <> String.Empty Then subnode.InnerText = req.ParentRequest.Name
                                        End Select
                                    Next
                                End If
                            Case "priority"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.Priority.Id, True) Then subnode.InnerText = req.Priority.Id
                                            Case "name" : If req.Priority.Name <> String.Empty Then subnode.InnerText = req.Priority.Name
                                        End Select
                                    Next
                                End If
                            Case "product"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.Product.Id, True) Then subnode.InnerText = req.Product.Id
                                            Case "name" : If req.Product.Name <> String.Empty Then subnode.InnerText = req.Product.Name
                                        End Select
                                    Next
                                End If
                            Case "productcost" : node.InnerText = req.ProductCost.ToString
                            Case "project"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.Project.Id, True) Then subnode.InnerText = req.Project.Id
                                            Case "name" : If req.Project.Name <> String.Empty Then subnode.InnerText = req.Project.Name
                                            Case "alternatename" : If req.Project.AlternateName <> String.Empty Then subnode.InnerText = req.Project.AlternateName
                                        End Select
                                    Next
                                End If
                            Case "publiccomment" : node.InnerText = req.PublicComment.ToString
                            Case "quantity" : node.InnerText = req.Quantity.ToString
                            Case "referencenumber" : If req.ReferenceNumber <> String.Empty Then node.InnerText = req.ReferenceNumber
                            ' The request id and number are written unconditionally, even when the
                            ' template already carries a value.
                            Case "requestid" : node.InnerText = req.RequestId
                            Case "requestnumber" : node.InnerText = req.RequestNumber
                            Case "requesttype"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            ' Unlike the other compound branches, the request type
                                            ' id is written without an IsValidId check.
                                            Case "id" : subnode.InnerText = req.RequestType.Id
                                            Case "name" : If req.RequestType.Name <> String.Empty Then subnode.InnerText = req.RequestType.Name
                                        End Select
                                    Next
                                End If
                            Case "resourceorqueue" : node.InnerText = req.ResourceOrQueue.ToString
                            Case "responsible"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.Responsible.Id, True) Then subnode.InnerText = req.Responsible.Id
                                            Case "name" : If req.Responsible.Name <> String.Empty Then subnode.InnerText = req.Responsible.Name
                                            Case "alternatename" : If req.Responsible.AlternateName <> String.Empty Then subnode.InnerText = req.Responsible.AlternateName
                                        End Select
                                    Next
                                End If
                            Case "servicescost" : node.InnerText = req.ServicesCost.ToString
                            Case "solution" : If req.Solution <> String.Empty Then node.InnerText = req.Solution
                            Case "status" : If req.Status <> String.Empty Then node.InnerText = req.Status
                            Case "subcategory"
                                If xmlNodes IsNot Nothing AndAlso xmlNodes.Count > 0 Then
                                    For Each subnode As XmlNode In xmlNodes
                                        Select Case subnode.Name.ToLower
                                            Case "id" : If IsValidId(req.SubCategory.Id, True) Then subnode.InnerText = req.SubCategory.Id
                                            Case "name" : If req.SubCategory.Name <> String.Empty Then subnode.InnerText = req.SubCategory.Name
                                        End Select
                                    Next
                                End If
                            ' CStr of a Boolean produces "True" or "False".
                            Case "suspend" : node.InnerText = CStr(req.Suspend)
                            Case "createdtimezone" : node.InnerText = req.CreatedTimeZone
                            Case "bypassworkflow" : node.InnerText = CStr(req.ByPassWorkflow)

                            'UDF
                            Case "udf"
                                ' The exact string "<root></root>" counts as no UDF selection, so
                                ' in that case the template's udf element is left as it is.
                                If (req.sxmlUDF.Length > 0) Then
                                    ' if udf fields selected
                                    If (Not (req.sxmlUDF = "<root></root>")) Then
                                        Dim udfdoc As XmlDocument = New XmlDocument()

                                        Call udfdoc.LoadXml(req.sxmlUDF)
                                        ' The template node's content is replaced by the content
                                        ' of the first udf element found anywhere in the UDF
                                        ' document. If the UDF XML does not parse, the error goes
                                        ' to Catch and the fill is abandoned.
                                        node.InnerXml = udfdoc.SelectSingleNode("//udf").InnerXml

                                        udfdoc = Nothing
                                    End If
                                End If
                            'Demand
                            Case "requestdemand"
                                ' An empty string and an empty "<demands></demands>" document are
                                ' both skipped.
                                If req.RequestDemand <> String.Empty AndAlso req.RequestDemand <> "<demands></demands>" Then
                                    Dim _xmlDemand As New XmlDocument

                                    _xmlDemand.LoadXml(req.RequestDemand)
                                    ' The document's InnerXml includes its root element, so the
                                    ' whole demands tree is nested inside requestdemand, replacing
                                    ' any template content.
                                    node.InnerXml = _xmlDemand.InnerXml

                                    _xmlDemand = Nothing

                                End If
                        End Select

                    Next

                    ' The result is taken only after every child has been processed. An exception
                    ' partway through the loop therefore still returns the original sXML, not a
                    ' half-filled document.
                    ResultXML = xmlData.InnerXml

                End If
            Else
                ' A non-zero GetById result is recorded as an error on the clone, and ResultXML
                ' remains the input sXML.
                Call cpE.SetError(ApiErr, "GetByXML: Error retrieving request data.", True, "")
            End If

        Catch ex As Exception
            ' Any exception, from XML parsing or from reading req's members, is copied into the
            ' clone rather than rethrown, so the method still returns normally.
            Call cpE.CopyError(ex, True)

        Finally
            ' This runs on every path, including the missing-id warning. The clone's errors are
            ' merged into mCPEx and logs are written before the clone is disposed, and that order
            ' keeps the copy from reading an already disposed object.
            Call mCPEx.CopyError(cpE, False)
            Call mCPEx.WriteLogs(False)
            Call cpE.Dispose()
            xmlData = Nothing
            req = Nothing

        End Try
        ' The value is either the filled template XML or the unchanged input, depending on whether
        ' the fill finished.
        Return ResultXML
    End Function

#End Region

#End Region

End Class
