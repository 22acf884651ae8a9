' Resolves lookup results into an opportunity XML request and keeps the opportunity's sales team
' and competitor lists in step with them. SetInternalIds walks a DataSet of resolved rows
' (tagname, id, optional subitemid). It writes each id into the matching reference element under
' the opportunity node, or into SalesTeam or Competitors, and raises warnings for names that
' matched no record or several. setElement writes attributes with those same tagname, id and
' subitemid names onto a caller-supplied element, taken from a reference node. GetWorkgroupId
' reads a resource's current workgroup pair, and LoadCompetitors fills Competitors from the stored
' opportunity. SetInternalIds, GetWorkgroupId and LoadCompetitors each catch exceptions into a
' clone of mCPEx, then merge it back and write logs in Finally.
Imports System.Xml
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements IOpportunityBase

#Region "Global variable"

#End Region

#Region "Private member for internal use"



    ''' <summary>
    ''' This will handle the ID for attribute
    ''' </summary>
    ''' <param name="dsIds"></param>
    ''' <param name="mNodeXmlDoc"></param>
    ''' <remarks></remarks>
    Private Sub SetInternalIds(ByVal dsIds As DataSet, ByRef mNodeXmlDoc As XmlDocument)
        Dim strInternalId As String = String.Empty
        Dim strTagName As String = String.Empty
        Dim sSubItemId As String = String.Empty
        ' Add all elements to root node
        Dim mNodeInternalId As XmlNode
        Dim mNodeType As XmlNode
        ' Warnings and caught errors collect on this clone. The Finally block copies them into
        ' mCPEx, so a -10 or -11 warning raised in the loop reaches the shared exception object
        ' even when no exception occurs.
        Dim oCPEx As ApiException = mCPEx.Clone()

        Try
            ' Every single-valued reference is looked up relative to the first opportunity element
            ' found anywhere in the document. Sub-item rows narrow further from here into the
            ' products, expenses or services collections.
            Dim mNodeProduct As XmlNode = mNodeXmlDoc.SelectSingleNode("//opportunity")
            Dim iCount As Int16

            ' With no DataSet, no table or no rows, the loop is skipped, but the UDF lookup after
            ' it still runs.
            If (Not dsIds Is Nothing) AndAlso dsIds.Tables.Count > 0 AndAlso dsIds.Tables(0).Rows.Count > 0 Then
                For iCount = 0 To dsIds.Tables(0).Rows.Count - 1
                    ' Tag names are compared case-insensitively by lowering them, and only the
                    ' segment before the first dot selects the case below. For example,
                    ' "Customer.Name" with id 123 becomes "customer" and writes 123 into
                    ' customer/id. A tag with no dot is used whole.
                    strTagName = dsIds.Tables(0).Rows(iCount).Item("tagname").ToString.ToLower()
                    ' Get Toplevel tagname from tagname string. Conventions for tagname are of the form
                    ' "toptaglevel.midleveltaglevel.bottomleveltagname", e.g. 
                    ' expense.category.
                    strTagName = strTagName.Split("."c)(0)
                    ' The id column carries either a resolved internal id or one of two marker
                    ' strings, "multirow" and "norow". The next branch turns those markers into
                    ' warnings instead of writing them into the XML.
                    strInternalId = dsIds.Tables(0).Rows(iCount).Item("id").ToString()

                    ' Both marker cases only add a warning (-11 for several matches, -10 for none)
                    ' and leave the document untouched, so processing continues with the next row.
                    If strInternalId = "multirow" Then
                        ' Duplicate userdefinedids exist in Albezo
                        oCPEx.SetWarnings(-11, "Can't get internal id for [" & strTagName & "] because duplicate name/userdefinedid exists in Albezo")
                    ElseIf strInternalId = "norow" Then
                        ' UserdefinedId doesn'nt exist
                        oCPEx.SetWarnings(-10, "Can't get internal id for [" & strTagName & "] because name/userdefinedid doesn't exist in Albezo")
                    Else
                        ' A tag name not listed here matches no case and is ignored without a
                        ' warning. The single-reference cases from customer through costcenter all
                        ' follow one pattern: overwrite an existing id child, or create one under
                        ' the named element.
                        Select Case strTagName
                            Case "customer"
                                ' When no id child exists yet, a new id element is appended to the
                                ' customer element. The customer element itself must be present,
                                ' since appending to Nothing throws and the Catch then ends
                                ' processing of all remaining rows.
                                If mNodeProduct.SelectSingleNode("customer/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    ' The new element receives the id through InnerXml, which
                                    ' parses the value as XML content. The update branch below
                                    ' uses InnerText, which stores it as plain text.
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("customer").AppendChild(mNodeInternalId)
                                Else
                                    ' An existing id is replaced, so a later row with the same
                                    ' top-level tag overwrites an earlier one.
                                    mNodeProduct.SelectSingleNode("customer/id").InnerText = strInternalId
                                End If
                            Case "salesrep"
                                If mNodeProduct.SelectSingleNode("salesrep/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("salesrep").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("salesrep/id").InnerText = strInternalId
                                End If
                            Case "request"
                                If mNodeProduct.SelectSingleNode("request/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("request").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("request/id").InnerText = strInternalId
                                End If
                            Case "primarycontact"
                                If mNodeProduct.SelectSingleNode("primarycontact/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("primarycontact").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("primarycontact/id").InnerText = strInternalId
                                End If
                            Case "opportunitytype"
                                If mNodeProduct.SelectSingleNode("opportunitytype/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("opportunitytype").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("opportunitytype/id").InnerText = strInternalId
                                End If
                            Case "billingoffice"
                                If mNodeProduct.SelectSingleNode("billingoffice/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("billingoffice").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("billingoffice/id").InnerText = strInternalId
                                End If
                            Case "fpbillingoffice"
                                If mNodeProduct.SelectSingleNode("fpbillingoffice/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("fpbillingoffice").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("fpbillingoffice/id").InnerText = strInternalId
                                End If
                            Case "billingtype"
                                If mNodeProduct.SelectSingleNode("billingtype/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("billingtype").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("billingtype/id").InnerText = strInternalId
                                End If
                            Case "staffingworkgroup"
                                If mNodeProduct.SelectSingleNode("staffingworkgroup/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("staffingworkgroup").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("staffingworkgroup/id").InnerText = strInternalId
                                End If
                            Case "status"
                                If mNodeProduct.SelectSingleNode("status/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("status").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("status/id").InnerText = strInternalId
                                End If
                            Case "awardedtocompetitor"
                                If mNodeProduct.SelectSingleNode("awardedtocompetitor/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("awardedtocompetitor").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("awardedtocompetitor/id").InnerText = strInternalId
                                End If
                            Case "opportunitycurrency"
                                If mNodeProduct.SelectSingleNode("opportunitycurrency/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("opportunitycurrency").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("opportunitycurrency/id").InnerText = strInternalId
                                End If
                            Case "opportunitypriority"
                                If mNodeProduct.SelectSingleNode("opportunitypriority/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("opportunitypriority").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("opportunitypriority/id").InnerText = strInternalId
                                End If
                            Case "product"
                                If mNodeProduct.SelectSingleNode("product/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("product").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("product/id").InnerText = strInternalId
                                End If
                            Case "campaign"
                                If mNodeProduct.SelectSingleNode("campaign/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("campaign").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("campaign/id").InnerText = strInternalId
                                End If
                            Case "costcenter"
                                If mNodeProduct.SelectSingleNode("costcenter/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeProduct.SelectSingleNode("costcenter").AppendChild(mNodeInternalId)
                                Else
                                    mNodeProduct.SelectSingleNode("costcenter/id").InnerText = strInternalId
                                End If
                            Case "salesteam"
                                ' Sales team members go into the SalesTeam list, not into the XML.
                                ' The Find by Id keeps duplicates out, so two rows resolving to
                                ' the same id add only one Identity.
                                If SalesTeam.Find(Function(x) x.Id = strInternalId) Is Nothing Then
                                    SalesTeam.Add(New Identity(strInternalId))
                                End If
                            Case "competitor"
                                ' Same duplicate check as for the sales team, applied to the
                                ' Competitors list, which LoadCompetitors also fills.
                                If Competitors.Find(Function(x) x.Id = strInternalId) Is Nothing Then
                                    Competitors.Add(New Identity(strInternalId))
                                End If
                            Case "oppproduct"
                                ' Find the corresponding node
                                sSubItemId = dsIds.Tables(0).Rows(iCount).Item("subitemid").ToString()
                                ' Sub-item rows use subitemid to pick the opportunityproduct whose
                                ' opportunitydetailid equals it. The value sits inside single
                                ' quotes in the XPath predicate, and the first matching line item
                                ' receives the product id.
                                mNodeType = mNodeProduct.SelectSingleNode("opportunityproducts/opportunityproduct[opportunitydetailid='" & sSubItemId & "']")
                                If mNodeType Is Nothing Then
                                    ' A row whose subitemid matches no line item is skipped
                                    ' without a warning. Continue For also skips the
                                    ' mNodeInternalId reset at the end of the loop body; every
                                    ' branch that uses that variable assigns it first.
                                    Continue For
                                End If
                                If mNodeType.SelectSingleNode("product/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeType.SelectSingleNode("product").AppendChild(mNodeInternalId)
                                Else
                                    mNodeType.SelectSingleNode("product/id").InnerText = strInternalId
                                End If
                            Case "oppexpcategory"
                                ' Find the corresponding node
                                sSubItemId = dsIds.Tables(0).Rows(iCount).Item("subitemid").ToString()
                                ' Both expense tags, oppexpcategory and oppexptype, locate the
                                ' same opportunityexpense by opportunityexpenseid. Each then fills
                                ' that expense's category or expensetype reference respectively.
                                mNodeType = mNodeProduct.SelectSingleNode("opportunityexpenses/opportunityexpense[opportunityexpenseid='" & sSubItemId & "']")
                                If mNodeType Is Nothing Then
                                    Continue For
                                End If
                                If mNodeType.SelectSingleNode("category/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeType.SelectSingleNode("category").AppendChild(mNodeInternalId)
                                Else
                                    mNodeType.SelectSingleNode("category/id").InnerText = strInternalId
                                End If
                            Case "oppexptype"
                                ' Find the corresponding node
                                sSubItemId = dsIds.Tables(0).Rows(iCount).Item("subitemid").ToString()
                                mNodeType = mNodeProduct.SelectSingleNode("opportunityexpenses/opportunityexpense[opportunityexpenseid='" & sSubItemId & "']")
                                If mNodeType Is Nothing Then
                                    Continue For
                                End If
                                If mNodeType.SelectSingleNode("expensetype/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeType.SelectSingleNode("expensetype").AppendChild(mNodeInternalId)
                                Else
                                    mNodeType.SelectSingleNode("expensetype/id").InnerText = strInternalId
                                End If
                            Case "oppsvcbillingrole"
                                ' Find the corresponding node
                                sSubItemId = dsIds.Tables(0).Rows(iCount).Item("subitemid").ToString()
                                ' The service tags from oppsvcbillingrole through oppsvcfixedfee
                                ' all locate an opportunityservice by serviceid. Each then fills
                                ' one reference inside it: billingrole, osfunction, resource,
                                ' billingoffice, bobillingcurrency or fixedfee.
                                mNodeType = mNodeProduct.SelectSingleNode("opportunityservices/opportunityservice[serviceid='" & sSubItemId & "']")
                                If mNodeType Is Nothing Then
                                    Continue For
                                End If
                                If mNodeType.SelectSingleNode("billingrole/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeType.SelectSingleNode("billingrole").AppendChild(mNodeInternalId)
                                Else
                                    mNodeType.SelectSingleNode("billingrole/id").InnerText = strInternalId
                                End If
                            Case "oppsvcfunction"
                                ' Find the corresponding node
                                sSubItemId = dsIds.Tables(0).Rows(iCount).Item("subitemid").ToString()
                                mNodeType = mNodeProduct.SelectSingleNode("opportunityservices/opportunityservice[serviceid='" & sSubItemId & "']")
                                If mNodeType Is Nothing Then
                                    Continue For
                                End If
                                If mNodeType.SelectSingleNode("osfunction/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeType.SelectSingleNode("osfunction").AppendChild(mNodeInternalId)
                                Else
                                    mNodeType.SelectSingleNode("osfunction/id").InnerText = strInternalId
                                End If
                            Case "oppsvcresource"
                                ' Find the corresponding node
                                sSubItemId = dsIds.Tables(0).Rows(iCount).Item("subitemid").ToString()
                                mNodeType = mNodeProduct.SelectSingleNode("opportunityservices/opportunityservice[serviceid='" & sSubItemId & "']")
                                If mNodeType Is Nothing Then
                                    Continue For
                                End If
                                If mNodeType.SelectSingleNode("resource/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeType.SelectSingleNode("resource").AppendChild(mNodeInternalId)
                                Else
                                    mNodeType.SelectSingleNode("resource/id").InnerText = strInternalId
                                End If
                            Case "oppsvcbillingoffice"
                                ' Find the corresponding node
                                sSubItemId = dsIds.Tables(0).Rows(iCount).Item("subitemid").ToString()
                                mNodeType = mNodeProduct.SelectSingleNode("opportunityservices/opportunityservice[serviceid='" & sSubItemId & "']")
                                If mNodeType Is Nothing Then
                                    Continue For
                                End If
                                If mNodeType.SelectSingleNode("billingoffice/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeType.SelectSingleNode("billingoffice").AppendChild(mNodeInternalId)
                                Else
                                    mNodeType.SelectSingleNode("billingoffice/id").InnerText = strInternalId
                                End If
                            Case "oppsvcbobillcurr"
                                ' Find the corresponding node
                                sSubItemId = dsIds.Tables(0).Rows(iCount).Item("subitemid").ToString()
                                mNodeType = mNodeProduct.SelectSingleNode("opportunityservices/opportunityservice[serviceid='" & sSubItemId & "']")
                                If mNodeType Is Nothing Then
                                    Continue For
                                End If
                                If mNodeType.SelectSingleNode("bobillingcurrency/id") Is Nothing Then
                                    mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                    mNodeInternalId.InnerXml = strInternalId
                                    mNodeType.SelectSingleNode("bobillingcurrency").AppendChild(mNodeInternalId)
                                Else
                                    mNodeType.SelectSingleNode("bobillingcurrency/id").InnerText = strInternalId
                                End If
                            Case "oppsvcfixedfee"
                                ' Find the corresponding node
                                sSubItemId = dsIds.Tables(0).Rows(iCount).Item("subitemid").ToString()
                                mNodeType = mNodeProduct.SelectSingleNode("opportunityservices/opportunityservice[serviceid='" & sSubItemId & "']")
                                ' This case guards with If instead of Continue For. The outcome
                                ' for an unmatched serviceid is the same: the row is skipped.
                                If Not (mNodeType Is Nothing) Then
                                    If mNodeType.SelectSingleNode("fixedfee/id") Is Nothing Then
                                        mNodeInternalId = mNodeXmlDoc.CreateElement("id")
                                        mNodeInternalId.InnerXml = strInternalId
                                        mNodeType.SelectSingleNode("fixedfee").AppendChild(mNodeInternalId)
                                    Else
                                        mNodeType.SelectSingleNode("fixedfee/id").InnerText = strInternalId
                                    End If
                                End If
                        End Select
                    End If
                    ' Clears the reference so a node from one row is not carried into the next.
                    mNodeInternalId = Nothing
                Next
            End If
            ' The lookup object is given the class connection before the UDF step. That step runs
            ' once after all rows, whether or not any ids were applied.
            _oLookup.CPConnection = mCPCon
            ' Passes the first udf and first additionalinfo elements found anywhere in the
            ' document to the lookup. SelectSingleNode yields Nothing when either element is
            ' absent.
            _oLookup.GetUDFCodeByDescription(mNodeXmlDoc.SelectSingleNode("//udf"), mNodeXmlDoc.SelectSingleNode("//additionalinfo"))
            mNodeProduct = Nothing
        Catch Ex As Exception
            ' An exception stops processing of the remaining rows and is recorded on the clone as
            ' an error. This covers a missing parent element as well as a failure in the UDF
            ' lookup.
            oCPEx.CopyError(Ex, True)
        Finally
            ' Merging into mCPEx and writing logs happen in Finally, so warnings and errors are
            ' kept whether the method finished or failed. The clone is disposed only after its
            ' contents have been copied.
            mCPEx.CopyError(oCPEx, False)
            mCPEx.WriteLogs(False)
            oCPEx.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Function to set values of node
    ''' </summary>
    ''' <param name="oNode"></param>
    ''' <param name="xmlNodeItem"></param>
    ''' <param name="sTagName"></param>
    ''' <remarks></remarks>
    Private Sub setElement(ByRef oNode As XmlElement, ByVal xmlNodeItem As XmlNode, Optional ByVal sSubItemId As String = "", Optional ByVal sTagName As String = "")
        Dim sId As String = String.Empty
        Dim sName As String = String.Empty
        Dim sFirstName As String = String.Empty
        Dim sLastName As String = String.Empty
        Dim sUserDefID As String = String.Empty
        Dim bIsWorkingGroup As Boolean

        ' When no tag name is passed, the node's own element name is used. Callers therefore pass
        ' sTagName only when it must differ from that name.
        If sTagName.Length = 0 Then sTagName = xmlNodeItem.Name
        ' Each value is trimmed and stays empty when its child element is missing, which is what
        ' the length tests below rely on.
        If (Not xmlNodeItem.SelectSingleNode("id") Is Nothing) Then sId = Trim(xmlNodeItem.Item("id").InnerText)
        If (Not xmlNodeItem.SelectSingleNode("name") Is Nothing) Then sName = Trim(xmlNodeItem.Item("name").InnerText)
        If (Not xmlNodeItem.SelectSingleNode("firstname") Is Nothing) Then sFirstName = Trim(xmlNodeItem.Item("firstname").InnerText)
        If (Not xmlNodeItem.SelectSingleNode("lastname") Is Nothing) Then sLastName = Trim(xmlNodeItem.Item("lastname").InnerText)
        If (Not xmlNodeItem.SelectSingleNode("userdefinedid") Is Nothing) Then sUserDefID = Trim(xmlNodeItem.Item("userdefinedid").InnerText)
        ' email1 is read into the same variable as userdefinedid, and it is read second. When both
        ' are present, the email value wins and goes out as the userdefinedid attribute.
        If (Not xmlNodeItem.SelectSingleNode("email1") Is Nothing) Then sUserDefID = Trim(xmlNodeItem.Item("email1").InnerText)

        ' If we pass a sales team and the id is null, it is just a name. Doesn't really need a user def id although
        ' it may get one later.
        If ((sId.Length > 0) And ((sTagName.IndexOf("salesrep") <> -1) Or (sTagName.IndexOf("opportunitycurrency") <> -1) Or sTagName = "billingoffice")) Then
            ' We allow a null WG id if this is a working group, but that is the only time that we allow it
            bIsWorkingGroup = True
        End If

        ' The flag is set only when the id is non-empty and the tag contains salesrep or
        ' opportunitycurrency or equals billingoffice; those nodes skip this branch and get
        ' attributes below. Other tags with an id take this branch, but only salesteam and
        ' competitor act here, each adding its id to its list once. For any other tag with an id,
        ' nothing is written at all.
        If (sId.Length > 0) And Not bIsWorkingGroup Then
            Select Case sTagName
                Case "salesteam"
                    If SalesTeam.Find(Function(x) x.Id = sId) Is Nothing Then
                        SalesTeam.Add(New Identity(sId))
                    End If
                Case "competitor"
                    If Competitors.Find(Function(x) x.Id = sId) Is Nothing Then
                        Competitors.Add(New Identity(sId))
                    End If
            End Select
        ElseIf ((sName.Length > 0) Or (sUserDefID.Length > 0) Or ((sFirstName.Length > 0) And (sLastName.Length > 0)) Or bIsWorkingGroup) Then
            ' Reached when there is no id, or for a flagged tag, and the node carries something to
            ' look up by: a name, a userdefinedid or email1, first and last name together, or the
            ' flag. A first name alone is not enough. For example, a customer node with only name
            ' "North" gets tagname "customer", an empty id, name "North" and empty person fields.
            ' A node with nothing usable gets no attributes. The attribute names tagname, id and
            ' subitemid match the columns SetInternalIds reads from its rows.
            oNode.SetAttribute("tagname", sTagName)
            oNode.SetAttribute("id", sId)
            oNode.SetAttribute("name", sName)
            oNode.SetAttribute("firstname", sFirstName)
            oNode.SetAttribute("lastname", sLastName)
            oNode.SetAttribute("userdefinedid", sUserDefID)
            ' Set sub item id if any
            If sSubItemId.Length > 0 Then oNode.SetAttribute("subitemid", sSubItemId)
        End If


    End Sub
#End Region

    ''' <summary>
    ''' Looks up one resource's current workgroup membership and returns GlobalWorkgroupId and
    ''' WorkgroupId through the two ByRef arguments. The outputs change only when exactly one
    ''' non-historical membership row exists. With zero or several rows they keep whatever the
    ''' caller passed in, and on an exception both become empty strings.
    ''' </summary>
    Private Sub GetWorkgroupId(ByVal sResourceId As String, ByRef sGlobalWorkgroupId As String, ByRef sWorkgroupId As String)
        ' The stack frame registers this method as the source of messages on the clone and is then
        ' released.
        Dim oSource As New StackFrame()
        Dim oCPEx As ApiException = mCPEx.Clone()
        Dim dsId As DataSet = New DataSet()
        Dim oLookup As New ApiLookup()

        Try
            oCPEx.SetSource(oSource)
            oSource = Nothing
            oLookup.CPConnection = mCPCon
            ' The id is validated before it reaches the query. An invalid one sets error -7 on the
            ' clone, and no lookup is made, leaving the outputs untouched.
            If Not COMUtility.IsValidId(sResourceId, False) Then
                oCPEx.SetError(-7, "Missing or invalid parameters.", True, "")
            Else
                ' Queries WorkgroupMember for the two workgroup columns, restricted to this
                ' resource and to rows whose Historical bit is 0. Single quotes in the id are
                ' doubled so the value stays one string literal in the filter.
                dsId = oLookup.GetLookupFields("WorkgroupMember", "GlobalWorkgroupId", "WorkgroupId", String.Empty, " ResourceId = '" & sResourceId.Replace("'", "''") & "' AND Historical = CAST(0 AS BIT)")

                ' Because exactly one row is required, a resource in several current workgroups
                ' gets no result, the same as a resource in none.
                If dsId.Tables.Count > 0 AndAlso dsId.Tables(0).Rows.Count = 1 Then

                    ' We found a resource with exactly one workgroup! Ta da!
                    ' Should winding up here, except in cases where Resource is assinged workgroup, but framework does not initiate sales team
                    sGlobalWorkgroupId = COMUtility.DBNull2Empty(dsId.Tables(0).Rows(0).Item("GlobalWorkGroupId"), DbType.Guid).ToString()
                    ' Both values come from the same row, so the returned pair always describes
                    ' one membership.
                    sWorkgroupId = COMUtility.DBNull2Empty(dsId.Tables(0).Rows(0).Item("WorkGroupId"), DbType.Guid).ToString()

                    ' Note that we don't report anything out if we get more than one workgroup. What's the point? You can't 
                    ' store more than one anyhow on the Opportunity so, it is a dead end.

                End If
            End If
        Catch ex As Exception
            ' Clearing both outputs on failure keeps a half-assigned pair from reaching the
            ' caller.
            sGlobalWorkgroupId = ""
            sWorkgroupId = ""
            oCPEx.CopyError(ex, True)
        Finally
            ' As in SetInternalIds, the clone's messages are merged into mCPEx and logged whether
            ' or not the lookup succeeded.
            mCPEx.CopyError(oCPEx, False)
            mCPEx.WriteLogs(False)
            oCPEx.Dispose()
            oLookup = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Fills Competitors from the competitor rows stored for the current OpportunityId, taking each
    ''' row's CompetitorId and Name. Rows are appended without the Find-by-Id check that
    ''' SetInternalIds and setElement apply to this list.
    ''' </summary>
    Private Sub LoadCompetitors()
        Dim oCPEx As ApiException = mCPEx.Clone()
        oCPEx.SetSource(New StackFrame())

        Try
            ' A detail-level log entry on the clone marks the start of the load.
            oCPEx.SetLogs(CPLogLevelType.Detail, "Load competitors.", "[LoadCompetitors]")
            ' The connection is validated before the query; if that throws, the Catch below
            ' records the failure and nothing is added.
            validateConnection()

            Dim dsCompetitors As DataSet = New DataSet()

            ' The opportunity id string is converted to a Guid for the load call.
            dsCompetitors = _oOpportunity.LoadCompetitors(COMUtility.String2Guid(OpportunityId, False))

            ' With no DataSet, no table or no rows, Competitors is left as it was.
            If Not dsCompetitors Is Nothing AndAlso dsCompetitors.Tables.Count > 0 AndAlso dsCompetitors.Tables(0).Rows.Count > 0 Then
                For i As Long = 0 To dsCompetitors.Tables(0).Rows.Count - 1
                    Dim oIds As Identity = New Identity()
                    oIds.Id = dsCompetitors.Tables(0).Rows(i).Item("CompetitorId").ToString()
                    ' CStr throws on a DBNull Name. That ends the loop through the Catch, and the
                    ' competitors already added stay in the list.
                    oIds.Name = CStr(dsCompetitors.Tables(0).Rows(i).Item("Name"))
                    Competitors.Add(oIds)
                Next
            End If

        Catch ex As Exception
            ' A failure sets error -1401 directly on mCPEx and copies the exception into the
            ' clone. After the Finally merge, mCPEx carries both.
            mCPEx.SetError(-1401, "", True, "")
            oCPEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oCPEx, False)
            ' Here the clone writes the logs, whereas SetInternalIds and GetWorkgroupId call
            ' WriteLogs on mCPEx.
            oCPEx.WriteLogs(False)
            oCPEx = Nothing
        End Try

    End Sub


End Class
