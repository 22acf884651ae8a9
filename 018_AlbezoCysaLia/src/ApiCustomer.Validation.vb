' Checks a customer entity before it is saved and resolves the ids it refers to. validateMe runs
' the field checks, then validateMetadata (unless metadata checking is bypassed) and validateUDF,
' and records each failure as a coded error on a clone of mCPEx. getInternalIds walks the request
' XML and adds billing offices that already carry an id straight to BillingOffices. It uses
' setElement to build entries for references given only by name, user-defined id or first and last
' name, plus any country or work location group, and sends those entries to the
' API_GetIdsForCustomer stored procedure. getCustomerId and getAutoNumber resolve a customer id or
' a user-defined number from partial input. Each method starts from mCPEx.Clone(), and several
' copy the clone's errors back into mCPEx when they finish.
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports Albezo.CommonServices
Imports Albezo.Data
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.LegacyInterface
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.DataAccess
Imports System.Xml
Imports Albezo.CommonServices.Shared.BaseCommandObjects
Imports Albezo.CommonServices.Shared.CommandObjects
Partial Public Class ApiCustomer
    Inherits APIEntityBase

#Region " Class & Method Level Variables "

    ''' <summary>
    ''' Placeholder that validateMe writes into any empty state/province, work location or work
    ''' location group id of the three business addresses.
    ''' </summary>
    Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"

#End Region
#Region " Private Methods "
    ''' <summary>
    ''' Returns True whenever the Try body finishes, even if checks recorded errors on ex, so check
    ''' failures are reported through ex and its logs rather than through the return value. Only an
    ''' exception reaching the Catch yields False.
    ''' </summary>
    Private Function validateMe() As Boolean
        Dim ex As ApiException = mCPEx.Clone()
        ex.SetSource(New StackFrame)
        Try
            ' check customer id

            If Not COMUtility.IsValidId(Me.CustomerId, False) AndAlso mAction <> CPObjectAction.Create Then
                ex.SetError(-160, "", True, "")
            End If
            If Len(Me.Name) = 0 Then
                ex.SetError(-160, "", True, "")
            End If
            ' AccountType must exist with a valid id (-161). SalesStatus and CustomerStatus only
            ' need a non-empty Id (-162, -163), not a well-formed one.
            If Me.AccountType Is Nothing OrElse Not COMUtility.IsValidId(Me.AccountType.Id, False) Then
                ex.SetError(-161, "", True, "")
            End If
            If Me.SalesStatus Is Nothing OrElse Len(Me.SalesStatus.Id) = 0 Then
                ex.SetError(-162, "", True, "")
            End If
            If Me.CustomerStatus Is Nothing OrElse Len(Me.CustomerStatus.Id) = 0 Then
                ex.SetError(-163, "", True, "")
            End If
            ' Besides checking, validation changes the object: each empty id below is overwritten
            ' with _NULLGUID. Only empty strings are replaced. If an address or one of its lookups
            ' is Nothing, the member access throws and validateMe returns False through the Catch.
            If Me.BusinessAddress1.StateProvince.Id = "" Then Me.BusinessAddress1.StateProvince.Id = _NULLGUID
            If Me.BusinessAddress2.StateProvince.Id = "" Then Me.BusinessAddress2.StateProvince.Id = _NULLGUID
            If Me.BusinessAddress3.StateProvince.Id = "" Then Me.BusinessAddress3.StateProvince.Id = _NULLGUID
            If Me.BusinessAddress1.WorkLocation.Id = "" Then Me.BusinessAddress1.WorkLocation.Id = _NULLGUID
            If Me.BusinessAddress2.WorkLocation.Id = "" Then Me.BusinessAddress2.WorkLocation.Id = _NULLGUID
            If Me.BusinessAddress3.WorkLocation.Id = "" Then Me.BusinessAddress3.WorkLocation.Id = _NULLGUID
            If Me.BusinessAddress1.WorkLocationGroup.Id = "" Then Me.BusinessAddress1.WorkLocationGroup.Id = _NULLGUID
            If Me.BusinessAddress2.WorkLocationGroup.Id = "" Then Me.BusinessAddress2.WorkLocationGroup.Id = _NULLGUID
            If Me.BusinessAddress3.WorkLocationGroup.Id = "" Then Me.BusinessAddress3.WorkLocationGroup.Id = _NULLGUID
            ' Each billing office id must be valid and must not equal any earlier one. Example:
            ' ids A, B, A give -159 at i = 2 when j = 0 matches, with A in the message. An invalid
            ' id records -159 and is not compared for duplicates. An id that appears three times
            ' records the error three times in all.
            If Not _BillingOffices Is Nothing AndAlso _BillingOffices.Count > 0 Then
                Dim k As String
                For i As Integer = 0 To _BillingOffices.Count - 1
                    k = _BillingOffices.Item(i).Id
                    If Not COMUtility.IsValidId(k, False) Then
                        ex.SetError(-159, "CustomerBillingOfficeId=['" & k & "']", True, "")
                    Else
                        For j As Integer = 0 To i - 1
                            If _BillingOffices.Item(i).Id = _BillingOffices.Item(j).Id Then
                                ex.SetError(-159, "CustomerBillingOfficeId=['" & k & "']", True, "")
                            End If
                        Next
                    End If
                Next
            End If

            Dim m As CPLogs

            ' Metadata is validated unless BypassMetadataCheck is cpSkipMetadataCheck. Each
            ' returned log is copied into ex, and then a single -89 error sums them up; for
            ' example, three logs give "3 items failed.".
            If Me.BypassMetadataCheck <> CPMetadataCheck.cpSkipMetadataCheck Then

                m = Me.validateMetadata()
                If m.Count > 0 Then
                    For i As Int16 = 0 To m.Count - 1
                        ex.AddLog(m.Item(i))

                    Next
                    ex.SetError(-89, m.Count & " items failed.", True, "")
                End If
            End If

            Dim i1 As Int32

            ' validateUDF returns 0 on success; any other value, including -1 after an exception,
            ' becomes the error code here.
            i1 = Me.validateUDF()
            If i1 <> 0 Then ex.SetError(i1, "Validate UDF failed.", True, "")

            Return True
        Catch vexp As Exception
            validateMe = False
            ex.CopyError(vexp, True)
        Finally
            ' Logs are written only when some check recorded an error; ex is then released.
            If ex.HasError Then ex.WriteLogs(False)
            ex = Nothing
        End Try
    End Function
    ''' <summary>
    ''' On Create the current field values are validated alone. On Update the stored customer is
    ''' loaded into a second ApiCustomer, so its mCPVars can be passed beside this object's for
    ''' comparison. For any other action nothing is validated: i stays 0, and the empty list built
    ''' below is returned and logged as a success.
    ''' </summary>
    Private Function validateMetadata() As CPLogs

        Dim clg As CPLogs, i As Int32

        Dim ex As ApiException = mCPEx.Clone()
        ex.SetSource(New StackFrame)

        ' Starts as an empty list, so the caller gets a non-null result when Validate is not
        ' reached, for example when loading the stored customer fails.
        clg = New CPLogs

        Dim ccus As ApiCustomer
        Dim ometa As New ApiMetadata
        ometa.CPConnection = mCPCon
        Try

            If mAction = CPObjectAction.Create Then
                clg = ometa.Validate(CPEntity.Customer, mCPVars, Me.BypassMetadataCheck, mAction, "", Nothing, "")
            ElseIf mAction = CPObjectAction.Update Then

                ccus = New ApiCustomer
                ccus.CPConnection = mCPCon
                i = ccus.GetById(CustomerId)
                ' GetById returns 0 on success. Otherwise the load error is logged and copied, and
                ' clg stays empty, so validateMe adds no -89 for this case; the failure reaches
                ' the caller only through mCPEx in the Finally.
                If i = 0 Then
                    clg = ometa.Validate(CPEntity.Customer, mCPVars, Me.BypassMetadataCheck, mAction, CustomerId, ccus.mCPVars, "")
                Else
                    ex.SetLogs(CPLogLevelType.Errors, "Retrieve existing object failed.", "")
                    ex.CopyError(ccus.CPException, False)
                End If
            End If
            ' The i = 0 test keeps a failed load from being logged as a successful validation.
            If i = 0 AndAlso clg IsNot Nothing Then
                Dim cnt As Int32
                cnt = clg.Count
                If cnt = 0 Then
                    ex.SetLogs(CPLogLevelType.Info, "Validate Metadata successfully.", "")
                Else
                    ex.SetLogs(CPLogLevelType.Info, cnt, "Total not valid fields:")
                    ' The invalid-field logs are kept in ex.Logs and also returned, so validateMe
                    ' copies them a second time into its own exception.
                    ex.Logs.Append(clg)
                End If
            End If

        Catch svex As Exception
            ex.CopyError(svex, False)
        Finally

            ccus = Nothing

            ometa = Nothing
            ' Errors are pushed to mCPEx only when present, but logs are written on every run,
            ' unlike in validateMe.
            If ex.HasError Then mCPEx.CopyError(ex, True)
            ex.WriteLogs(False)
            ex = Nothing
        End Try
        Return clg
    End Function
    ''' <summary>
    ''' Hands the customer's raw UDF XML, id and metadata-check mode to an ApiUDF and returns its
    ''' Validate result. If anything throws, -1 is returned and the error is kept on the local
    ''' clone.
    ''' </summary>
    Private Function validateUDF() As Int32

        Dim ex As ApiException = mCPEx.Clone()
        ex.SetSource(New StackFrame)
        Dim i As Int32 = -9
        Dim oapiudf As ApiUDF
        Try
            oapiudf = New ApiUDF
            With oapiudf
                .Entity = CPEntity.Customer
                .EntityId = CustomerId
                .CPConnection = Me.mCPCon
                .sxmlUDF = Me._sxmlUDF
                .MetadataCheck = Me.BypassMetadataCheck
            End With
            i = oapiudf.Validate()


        Catch svex As Exception
            i = -1
            ex.CopyError(svex, True)
        End Try

        ex = Nothing
        Return i

    End Function
    ''' <summary>
    ''' Picks the customer's user-defined number. For sType "A" the next "CUS" number is taken,
    ''' falling back to sUserDefinedCustomerId when none comes back. For any other sType, the
    ''' caller's value is used when "CUS" auto numbering is off; when it is on, the number already
    ''' stored for sCustomerId is read back. Any exception yields an empty string.
    ''' </summary>
    Private Function getAutoNumber(ByVal sType As String, ByVal sUserDefinedCustomerId As String, Optional ByVal sCustomerId As String = "") As String

        Dim sId As String
        Dim ex As ApiException = mCPEx.Clone()
        ex.SetSource(New StackFrame)
        Dim ool As ApiLookup = New ApiLookup
        sId = String.Empty

        Try

            'do no check existing userdefinedid for custimer, since it's autonumber.
            If sType = "A" Then
                sId = GetDescriptionCommand.GetNextUserID("CUS").Description
                If sId = "" Then
                    sId = sUserDefinedCustomerId
                End If
            ElseIf CheckCommand.GetAutoNumberingOption("CUS").ReturnValue = CPYesNo.cpNo Then
                sId = sUserDefinedCustomerId
            Else

                With ool
                    .CPConnection = mCPCon
                    ' Single quotes in sCustomerId are doubled so the value stays inside the SQL
                    ' literal; for example, a'b becomes 'a''b'. If no customer row matches,
                    ' Rows(0) throws and the Catch returns "".
                    sId = CType(.GetLookupFields("Customer", "UserDefinedCustomerId", "", "", "CustomerId='" & Replace(sCustomerId, "'", "''") & "'").Tables(0).Rows(0)("UserDefinedCustomerId"), String)
                End With

            End If
        Catch svex As Exception
            sId = ""
            ex.CopyError(svex, True)
        End Try
        Return sId
    End Function
#Region "Deprecating-LoadUDF, interSaveCustomer"

#Region "Deprecating"
    ''' <summary>
    ''' Saves UDF fields through ApiUDF, using sUDF or, when it is empty, _sxmlUDF. Unlike
    ''' validateUDF, it fills sxmlUDFFields rather than sxmlUDF. Returns the Save result, or -1
    ''' after an exception, and copies any error into mCPEx.
    ''' </summary>
    Private Function interSaveUDF(Optional ByVal sUDF As String = "", Optional ByVal bValidate As Boolean = False) As Int32
        Dim i As Int32
        Dim ex As ApiException = mCPEx.Clone()
        ex.SetSource(New StackFrame)
        Try
            ' The trace logs record the arguments as passed, before the empty-string fallback
            ' below.
            ex.SetLogs(CPLogLevelType.Trace, sUDF, "sUDF:")
            ex.SetLogs(CPLogLevelType.Trace, bValidate, "bValidate:")

            If sUDF = "" Then sUDF = Me._sxmlUDF

            ex.SetLogs(CPLogLevelType.Debug, sUDF, "UDF string for Save:")
            Dim oapiudf As ApiUDF = New ApiUDF
            With oapiudf
                .Entity = CPEntity.Customer
                .EntityId = CustomerId
                .CPConnection = mCPCon
                .sxmlUDFFields = sUDF
                .MetadataCheck = BypassMetadataCheck
            End With
            i = oapiudf.Save(bValidate)
        Catch vsexp As Exception
            ex.CopyError(vsexp, False)
            i = -1
        Finally
            If ex.HasError() Then mCPEx.CopyError(ex, False)
            ex = Nothing
        End Try

        Return i

    End Function
#End Region

#End Region
    ''' <summary>
    ''' Collects references in the customer XML whose internal ids must be looked up. Each candidate
    ''' node goes through setElement, and an r element is appended to xmlDoc1 only if setElement
    ''' gave it attributes. When at least one r exists, the whole root is sent with the current user
    ''' to API_GetIdsForCustomer and the resulting DataSet is returned. Otherwise, or on error, the
    ''' result is Nothing. As side effects, _CreatedBy and BillingOffices may change.
    ''' </summary>
    Private Function getInternalIds(ByVal sXML As String) As DataSet
        Dim oSF As StackFrame = New StackFrame
        Dim ex As ApiException = mCPEx.Clone()
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim oCom As XmlDocument = New XmlDocument
        Dim oRoot As XmlNode

        Dim xmlDoc1 As XmlDocument = New XmlDocument
        Dim oNode As XmlElement
        Dim oNodeItem As XmlNode

        Dim data As ArrayList

        Dim ds As DataSet = Nothing
        Dim oanode As XmlNode
        Dim oedges As XmlNodeList
        Dim oedge As XmlNode, andoe As XmlNode
        Dim sTagName As String = String.Empty
        Dim sUDFId As String = String.Empty
        Dim sInternalId As String = String.Empty

        Try
            ex.SetSource(oSF)
            oSF = Nothing


            xmlDoc1.LoadXml("<root></root>")
            oCom.LoadXml(sXML)

            ' Every path starting with // searches the whole document, even when called on oRoot
            ' or on an address node, so each lookup below takes the first matching element
            ' anywhere in sXML.
            oRoot = oCom.SelectSingleNode("//customer")
            If Not oRoot Is Nothing Then

                oNodeItem = oCom.SelectSingleNode("//createdbyid")
                If Not oNodeItem Is Nothing Then
                    ' _CreatedBy is taken from the first createdbyid element, wherever it sits.
                    _CreatedBy = New Signature(oNodeItem.InnerText)
                End If

                oNodeItem = oRoot.SelectSingleNode("//industrytype")
                If Not oNodeItem Is Nothing AndAlso oNodeItem.NodeType = XmlNodeType.Element Then
                    oNode = xmlDoc1.CreateElement("r")
                    setElement(oNode, oNodeItem)
                    If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                End If

                oNodeItem = oRoot.SelectSingleNode("//annualrevenue")
                If Not oNodeItem Is Nothing AndAlso oNodeItem.NodeType = XmlNodeType.Element Then
                    oNode = xmlDoc1.CreateElement("r")
                    setElement(oNode, oNodeItem)
                    If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                End If


                oNodeItem = oRoot.SelectSingleNode("//employees")
                If Not oNodeItem Is Nothing AndAlso oNodeItem.NodeType = XmlNodeType.Element Then
                    oNode = xmlDoc1.CreateElement("r")
                    setElement(oNode, oNodeItem)
                    If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                End If

                ' For resource references the tag name gets the trimmed text of
                ' additionalinfo/pkfields/resource as a suffix; for example, " 12 " turns
                ' accountmanager into accountmanager.12. With no such node, the plain element name
                ' is used. The same pattern follows for salesrep and telemarketer.
                oNodeItem = oRoot.SelectSingleNode("//accountmanager")
                If Not oNodeItem Is Nothing Then
                    sTagName = oNodeItem.Name
                    sUDFId = String.Empty
                    If Not oRoot.SelectSingleNode("//additionalinfo/pkfields/resource") Is Nothing Then
                        sUDFId = Trim(oRoot.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If sUDFId <> "" Then
                        sTagName = sTagName & "." & sUDFId
                    End If

                    If oNodeItem.NodeType = XmlNodeType.Element Then

                        oNode = xmlDoc1.CreateElement("r")
                        setElement(oNode, oNodeItem, sTagName)
                        If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                    End If

                End If
                oNodeItem = oRoot.SelectSingleNode("//salesrep")
                If Not oNodeItem Is Nothing Then
                    sTagName = oNodeItem.Name
                    sUDFId = String.Empty
                    If Not oRoot.SelectSingleNode("//additionalinfo/pkfields/resource") Is Nothing Then
                        sUDFId = Trim(oRoot.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If sUDFId <> "" Then
                        sTagName = sTagName & "." & sUDFId
                    End If

                    If oNodeItem.NodeType = XmlNodeType.Element Then

                        oNode = xmlDoc1.CreateElement("r")
                        setElement(oNode, oNodeItem, sTagName)
                        If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                    End If

                End If
                oNodeItem = oRoot.SelectSingleNode("//accounttype")
                If Not oNodeItem Is Nothing AndAlso oNodeItem.NodeType = XmlNodeType.Element Then
                    oNode = xmlDoc1.CreateElement("r")
                    setElement(oNode, oNodeItem)
                    If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                End If
                oNodeItem = oRoot.SelectSingleNode("//customerstatus")
                If Not oNodeItem Is Nothing AndAlso oNodeItem.NodeType = XmlNodeType.Element Then
                    oNode = xmlDoc1.CreateElement("r")
                    setElement(oNode, oNodeItem)
                    If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                End If
                oNodeItem = oRoot.SelectSingleNode("//salesstatus")
                If Not oNodeItem Is Nothing AndAlso oNodeItem.NodeType = XmlNodeType.Element Then
                    oNode = xmlDoc1.CreateElement("r")
                    setElement(oNode, oNodeItem)
                    If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                End If
                oNodeItem = oRoot.SelectSingleNode("//salesregion")
                If Not oNodeItem Is Nothing AndAlso oNodeItem.NodeType = XmlNodeType.Element Then
                    oNode = xmlDoc1.CreateElement("r")
                    setElement(oNode, oNodeItem)
                    If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                End If
                oNodeItem = oRoot.SelectSingleNode("//campaign")
                If Not oNodeItem Is Nothing AndAlso oNodeItem.NodeType = XmlNodeType.Element Then
                    oNode = xmlDoc1.CreateElement("r")
                    setElement(oNode, oNodeItem)
                    If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                End If
                oNodeItem = oRoot.SelectSingleNode("//telemarketer")
                If Not oNodeItem Is Nothing Then

                    'selection for telemarketer
                    sTagName = oNodeItem.Name
                    sUDFId = String.Empty
                    If Not oRoot.SelectSingleNode("//additionalinfo/pkfields/resource") Is Nothing Then
                        sUDFId = Trim(oRoot.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If sUDFId <> "" Then
                        sTagName = sTagName & "." & sUDFId
                    End If

                    If oNodeItem.NodeType = XmlNodeType.Element Then

                        oNode = xmlDoc1.CreateElement("r")
                        setElement(oNode, oNodeItem, sTagName)
                        If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                    End If
                End If
                ' The parent customer takes its suffix from the pkfields/customer value instead of
                ' the resource one.
                oNodeItem = oRoot.SelectSingleNode("//parentcustomer")
                If Not oNodeItem Is Nothing Then
                    sTagName = oNodeItem.Name
                    sUDFId = String.Empty
                    If Not oRoot.SelectSingleNode("//additionalinfo/pkfields/customer") Is Nothing Then
                        sUDFId = Trim(oRoot.SelectSingleNode("//additionalinfo/pkfields/customer").InnerText)
                    End If

                    If sUDFId <> "" Then
                        sTagName = sTagName & "." & sUDFId
                    End If

                    If oNodeItem.NodeType = XmlNodeType.Element Then

                        oNode = xmlDoc1.CreateElement("r")
                        setElement(oNode, oNodeItem, sTagName)
                        If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                    End If


                End If
            End If
            ' Each billing office element is passed on. setElement adds those with an id straight
            ' to BillingOffices, and only those without one become r elements.
            oedges = oCom.SelectNodes("//billingoffices/billingoffice")
            If Not oedges Is Nothing AndAlso oedges.Count > 0 Then
                For Each oedge In oedges
                    If Not oedge Is Nothing AndAlso oedge.NodeType = XmlNodeType.Element Then

                        oNode = xmlDoc1.CreateElement("r")
                        setElement(oNode, oedge)
                        If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                    End If
                Next
            End If

            ' oanode belongs to oCom, the document parsed from sXML, so removing children below
            ' changes only that local parse.
            oanode = oCom.SelectSingleNode("//customeraddresses")
            If Not oanode Is Nothing AndAlso oanode.HasChildNodes Then

                ' Each pass handles the first child and then removes it, so the loop ends once the
                ' node is empty. Because processed addresses are gone, the document-wide //country
                ' search on the next pass reaches the next address, provided no matching element
                ' appears earlier in the document.
                Do While oanode.ChildNodes.Count > 0

                    oedge = oanode.FirstChild

                    'for each address, find out if any ids
                    If Not oedge Is Nothing AndAlso oedge.NodeType = XmlNodeType.Element Then
                        ' Every element child must carry an id attribute. Without it,
                        ' Attributes("id") yields Nothing, .Value throws, and the method ends in
                        ' the Catch with ds still Nothing.
                        sInternalId = oedge.Attributes("id").Value

                        andoe = oedge.SelectSingleNode("//country")
                        If Not andoe Is Nothing Then
                            ' The address id is appended without a separator; for example, country
                            ' and address id 2 give country2. setElement still recognises that tag
                            ' because it searches it for the word country.
                            sTagName = andoe.Name & sInternalId
                            If andoe.NodeType = XmlNodeType.Element Then
                                oNode = xmlDoc1.CreateElement("r")
                                setElement(oNode, andoe, sTagName)
                                If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                            End If
                        End If

                        andoe = oedge.SelectSingleNode("//stateprovince")
                        If Not andoe Is Nothing Then
                            sTagName = andoe.Name & sInternalId
                            If andoe.NodeType = XmlNodeType.Element Then
                                oNode = xmlDoc1.CreateElement("r")
                                setElement(oNode, andoe, sTagName)
                                If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                            End If
                        End If

                        andoe = oedge.SelectSingleNode("//worklocation")
                        If Not andoe Is Nothing Then
                            sTagName = andoe.Name & sInternalId
                            If andoe.NodeType = XmlNodeType.Element Then
                                oNode = xmlDoc1.CreateElement("r")
                                setElement(oNode, andoe, sTagName)
                                If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                            End If
                        End If
                        andoe = oedge.SelectSingleNode("//worklocationgroup")
                        If Not andoe Is Nothing Then
                            sTagName = andoe.Name & sInternalId
                            If andoe.NodeType = XmlNodeType.Element Then
                                oNode = xmlDoc1.CreateElement("r")
                                setElement(oNode, andoe, sTagName)
                                If oNode.HasAttributes Then xmlDoc1.DocumentElement.AppendChild(oNode)
                            End If
                        End If

                    End If
                    ' Non-element children such as comments are removed too, so they cannot stall
                    ' the loop.
                    oanode.RemoveChild(oedge)

                Loop

            End If
            'save the ids to db and retrieve them.
            If xmlDoc1.SelectNodes("//r").Count > 0 Then
                ' A missing or invalid creator falls back to the connection's user, but only when
                ' there is something to resolve.
                If _CreatedBy Is Nothing OrElse Not COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) Then
                    _CreatedBy = New Signature(mCPCon.AlbezoUserId)
                End If

                _oLookup.CPConnection = mCPCon
                data = New ArrayList
                data.Add(New CPDBParameter("@XMLString", DbType.String, xmlDoc1.OuterXml))
                data.Add(New CPDBParameter("@ResourceId", DbType.String, mCPCon.AlbezoUserId))

                ' The XML sent has one r per reference, each with tagname, id, name, firstname,
                ' lastname and userdefinedid attributes.
                ds = _oLookup.executeDataSet("API_GetIdsForCustomer", data, CommandType.StoredProcedure)

            End If

        Catch ee As Exception
            ex.CopyError(ee, True)
        Finally
            ' ex is copied into mCPEx and logs are written on every call, whether or not an error
            ' occurred.
            mCPEx.CopyError(ex, False)
            mCPEx.WriteLogs(False)
            ex.Dispose()
        End Try
        Return ds

    End Function
    ''' <summary>
    ''' Decides how one reference node is handled, reading the trimmed child elements id, name,
    ''' firstname, lastname and userdefinedid (missing ones stay empty). sTagName defaults to the
    ''' node's own name. With an id and a tag that contains neither country nor worklocationgroup,
    ''' nothing is written to oNode, and a billingoffice id is added to BillingOffices instead.
    ''' Otherwise the node gets attributes if it has an id that passed, a name, a user-defined id,
    ''' or both a first and a last name.
    ''' </summary>
    Private Sub setElement(ByRef oNode As XmlElement, ByVal xmlNodeItem As XmlNode, Optional ByVal sTagName As String = "")

        Dim sId As System.String = System.String.Empty
        Dim sName As String = String.Empty
        Dim sFirstName As String = String.Empty
        Dim sLastName As String = String.Empty
        Dim sUserDefinedId As String = String.Empty

        If Not xmlNodeItem.SelectSingleNode("id") Is Nothing Then
            sId = Trim(xmlNodeItem("id").InnerText)
        End If

        If Not xmlNodeItem.SelectSingleNode("name") Is Nothing Then
            sName = Trim(xmlNodeItem("name").InnerText)
        End If

        If Not xmlNodeItem.SelectSingleNode("firstname") Is Nothing Then
            sFirstName = Trim(xmlNodeItem("firstname").InnerText)
        End If

        If Not xmlNodeItem.SelectSingleNode("lastname") Is Nothing Then
            sLastName = Trim(xmlNodeItem("lastname").InnerText)
        End If

        If Not xmlNodeItem.SelectSingleNode("userdefinedid") Is Nothing Then
            sUserDefinedId = Trim(xmlNodeItem("userdefinedid").InnerText)
        End If


        If sTagName = "" Then sTagName = xmlNodeItem.Name
        Dim bPass As Boolean
        '(country or worklocationgroup), we might no id, no name and userdefinedid
        If sId.Length > 0 And (sTagName.IndexOf("country") <> -1 Or sTagName.IndexOf("worklocationgroup") <> -1) Then
            bPass = True
        End If

        If sId.Length > 0 And Not bPass Then


            Select Case sTagName
                Case "billingoffice"
                    ' Select Case matches only the exact tag billingoffice, so a suffixed tag, or
                    ' any other reference given by id, is left out of the lookup entirely. The
                    ' Find check stops the same office from being added twice.
                    If BillingOffices.Find(Function(o) o.Id = sId) Is Nothing Then
                        BillingOffices.Add(New Identity(sId))
                    End If
            End Select

        ElseIf sName.Length > 0 Or sUserDefinedId.Length > 0 Or sFirstName.Length > 0 And sLastName.Length > 0 Or bPass Then

            ' All six attributes are written, empty ones included, so the stored procedure always
            ' sees the same attribute set.
            oNode.SetAttribute("tagname", sTagName)
            oNode.SetAttribute("id", sId)
            oNode.SetAttribute("name", sName)
            oNode.SetAttribute("firstname", sFirstName)
            oNode.SetAttribute("lastname", sLastName)
            oNode.SetAttribute("userdefinedid", sUserDefinedId)

        End If


    End Sub
    ''' <summary>
    ''' Finds one live customer's id from a UDF field and value, a user-defined id or a name, tried
    ''' in that order. Exactly one matching row gives its id. No row records -10, several rows
    ''' record -11, and every failure returns an empty string. _Action is reset to None first.
    ''' </summary>
    Private Function getCustomerId(ByVal sUserDefinedId As String, ByVal sName As String, ByVal sUDFField As String, ByVal sUDFValue As String) As String

        Dim oSF As StackFrame = New StackFrame
        Dim ex As ApiException = mCPEx.Clone()
        Dim dba As DBAccess = New DBAccess(mCPCon.ConnectionString, "SqlClient")
        Dim params As System.Collections.ArrayList = New System.Collections.ArrayList

        Dim ds As DataSet = New DataSet
        Dim sId As String = String.Empty
        Dim sQuery As String = String.Empty

        Try
            ex.SetSource(oSF)
            oSF = Nothing

            _Action = CPObjectAction.None
            ex.SetLogs(CPLogLevelType.Trace, sUserDefinedId, "sUserDefinedId: ")
            ex.SetLogs(CPLogLevelType.Trace, sName, "sName: ")
            ex.SetLogs(CPLogLevelType.Trace, sUDFField, "sUDFField: ")
            ex.SetLogs(CPLogLevelType.Trace, sUDFValue, "sUDFValue: ")

            ' With all three search keys empty, -7 is recorded; no query is then built, so sId
            ' stays empty.
            If Len(sUserDefinedId) = 0 And Len(sName) = 0 And Len(sUDFField) = 0 Then

                ex.SetError(-7, "", True, "")
            End If

            validateConnection()

            If Len(sUDFField) > 0 Then

                If Len(sUDFValue) > 0 Then
                    ' GetIdByUDFText reports problems on mCPEx, so mCPEx is checked and copied
                    ' here. A UDF field without a value records -7, and no other key is tried.
                    sId = GetIdByUDFText(sUDFField, sUDFValue)
                    If mCPEx.HasError() Then
                        sId = ""
                        ex.CopyError(mCPEx, True)
                    End If
                Else
                    sId = ""
                    ex.SetError(-7, "The UDF text is required.", True, "")
                End If
            Else
                If Len(sUserDefinedId) > 0 Then
                    ' Deleted rows are excluded, and the value is passed as a parameter through
                    ' the ? placeholder. The name query is used only when no user-defined id is
                    ' given.
                    sQuery = "SELECT CustomerId FROM Customer WITH (NOLOCK) WHERE UserDefinedCustomerId = ? AND Deleted = 0"
                    params.Add(New CPDBParameter("@UserDefinedCustomerId", System.Data.DbType.String, sUserDefinedId))

                ElseIf Len(sName) > 0 Then
                    sQuery = "SELECT CustomerId FROM Customer WITH (NOLOCK) WHERE Name = ? AND Deleted = 0"
                    params.Add(New CPDBParameter("@Name", System.Data.DbType.String, sName))

                End If
            End If

            If Len(sQuery) > 0 Then
                ds = dba.ExecuteDataSet(sQuery, params, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)

                ' The row count selects the outcome; for example, two customers with the same name
                ' give -11, which asks for a unique key.
                If Not ds Is Nothing And ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count = 0 Then
                        sId = ""
                        ex.SetError(-10, "The customer cannot be found.", True, "")
                    ElseIf ds.Tables(0).Rows.Count = 1 Then
                        sId = ds.Tables(0).Rows(0).Item(0).ToString()
                    ElseIf ds.Tables(0).Rows.Count > 1 Then
                        sId = ""
                        ex.SetError(-11, "Either unique userdefinedid or name is required.", True, "")
                    Else
                        sId = ""
                        ex.SetError(-7, "", True, "")
                    End If

                Else
                    sId = ""
                    ex.SetError(-7, "", True, "")
                End If
            End If

        Catch vexp As Exception
            sId = ""
            ex.CopyError(vexp, False)
        Finally
            ' Every call copies ex into mCPEx and writes its logs, on success too.
            mCPEx.CopyError(ex, False)
            mCPEx.WriteLogs(False)
            ex = Nothing

            If Not dba Is Nothing Then dba = Nothing
            If Not ds Is Nothing Then ds = Nothing

            params = Nothing

        End Try
        Return sId
    End Function

#End Region

#Region " Complex Objects "
#End Region
#Region " Complex Public Properties "

#End Region
End Class
