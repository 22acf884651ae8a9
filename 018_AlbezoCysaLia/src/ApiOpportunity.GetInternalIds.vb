' Collects the lookup references in an opportunity request document and sends them in one stored
' procedure call, so that their internal ids come back as a DataSet. getInternalIds reads header
' fields from the opportunity and then the rows of the sales team, competitor, product, expense
' and service lists. Each reference is wrapped in an "r" element under a single root and passed to
' setElement. Detail rows whose id element is blank get a new GUID string written into the same
' document, so the caller sees the generated ids. Errors are gathered on a cloned exception object
' and merged back into the instance's mCPEx before the method returns.
Imports System.Xml
Imports System.Collections
Imports System.Data
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Utilities

Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IOpportunityBase

#Region "Other helper routines shared with Add/Update"

    ''' <summary>
    ''' Returns the DataSet from API_GetIdsForOpportunity, or Nothing when no reference produced an
    ''' "r" element or when an exception was caught. mNodeXmlDoc is changed in place: blank
    ''' opportunitydetailid, opportunityexpenseid and serviceid values are replaced with generated
    ''' GUID strings. _CreatedBy is also set as a side effect.
    ''' </summary>
    Private Function getInternalIds(ByRef mNodeXmlDoc As XmlDocument) As DataSet
        ' A new StackFrame captures the current method's frame, which is handed to SetSource below
        ' to tag any errors with this method.
        Dim FctName As New StackFrame
        ' Errors are recorded on a private clone first and merged into Me.mCPEx only in the
        ' Finally block, so the shared object receives one combined copy whatever path the method
        ' takes.
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        Dim lResultXmlDoc As New XmlDocument
        Dim oNode, oOpportunityNode As XmlNode
        Dim oIdXmlDoc As New XmlDocument, oIdElmt As System.Xml.XmlElement
        Dim oXmlNode1, oXmlNode2 As XmlNode
        Dim oOpportunityDetailNodeList, oOpportunityServiceNodeList As XmlNodeList
        Dim oXmlNodeList1, oXmlNodeList2 As XmlNodeList
        Dim sID As String = String.Empty
        Dim sOpportunityExpenseId As String = String.Empty
        Dim sOpportunityServiceId As String = String.Empty
        Dim sExpandPath As String = String.Empty
        Dim sPK2 As String = String.Empty
        Dim arrParams As ArrayList
        Dim oDataSet As DataSet = Nothing

        Try
            mCPEx.SetSource(FctName)
            FctName = Nothing

            ' Every lookup request is appended as a child of this single root, and the whole
            ' document is sent as one XML string parameter.
            oIdXmlDoc.LoadXml("<root></root>")

            ' Only the header lookups depend on finding an opportunity element. The sales team,
            ' competitor, product, expense and service sections below run even when this node is
            ' missing.
            oOpportunityNode = mNodeXmlDoc.SelectSingleNode("//opportunity")
            If Not oOpportunityNode Is Nothing Then
                ' Loop all nodes and build XML Doc to call Stored Procedure
                oNode = mNodeXmlDoc.SelectSingleNode("//createdbyid")
                If Not oNode Is Nothing Then
                    _CreatedBy = New Albezo.CommonServices.DataTypes.Signature(oNode.InnerText)
                End If

                ' Although called on oOpportunityNode, an XPath that starts with // searches from
                ' the document root, so this takes the first customer element anywhere in the
                ' request.
                oNode = oOpportunityNode.SelectSingleNode("//customer")
                If Not oNode Is Nothing Then
                    ' The expand path starts as the element name and gains a suffix when a
                    ' pkfields entry is present. For example, a pkfields/customer value of " code
                    ' " is trimmed, giving "customer.code". A missing or whitespace-only entry
                    ' leaves plain "customer".
                    sExpandPath = oNode.Name
                    sPK2 = String.Empty
                    If Not oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/customer") Is Nothing Then
                        sPK2 = Trim(oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/customer").InnerText)
                    End If
                    If sPK2 <> "" Then
                        sExpandPath &= "." & sPK2
                    End If
                    ' SelectSingleNode can return other node kinds, so only elements are turned
                    ' into lookup requests.
                    If oNode.NodeType = XmlNodeType.Element Then
                        ' setElement fills the new "r" element from the source node. The element
                        ' is appended only if it ends up with at least one attribute, and
                        ' otherwise it is dropped.
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", sExpandPath)
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                ' The sales rep takes its key suffix from the pkfields/resource entry rather than
                ' one named after salesrep. For example, a value of "code" gives "salesrep.code".
                oNode = oOpportunityNode.SelectSingleNode("//salesrep")
                If Not oNode Is Nothing Then
                    sExpandPath = oNode.Name
                    sPK2 = String.Empty
                    If Not oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/resource") Is Nothing Then
                        sPK2 = Trim(oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If
                    If sPK2 <> "" Then
                        sExpandPath &= "." & sPK2
                    End If
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", sExpandPath)
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                oNode = oOpportunityNode.SelectSingleNode("//request")
                If Not oNode Is Nothing Then
                    sExpandPath = oNode.Name
                    sPK2 = String.Empty
                    If Not oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/request") Is Nothing Then
                        sPK2 = Trim(oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/request").InnerText)
                    End If
                    If sPK2 <> "" Then
                        sExpandPath &= "." & sPK2
                    End If
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", sExpandPath)
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                ' The primary contact takes its key suffix from pkfields/contact, so the expand
                ' path becomes, for example, "primarycontact.contact-key-name".
                oNode = oOpportunityNode.SelectSingleNode("//primarycontact")
                If Not oNode Is Nothing Then
                    sExpandPath = oNode.Name
                    sPK2 = String.Empty
                    If Not oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/contact") Is Nothing Then
                        sPK2 = Trim(oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/contact").InnerText)
                    End If
                    If sPK2 <> "" Then
                        sExpandPath &= "." & sPK2
                    End If
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", sExpandPath)
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                ' Lookups like this one pass an empty expand path, so none of them uses a pkfields
                ' entry.
                oNode = oOpportunityNode.SelectSingleNode("//opportunitytype")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                ' An absolute path is used here, so only a billingoffice that is a direct child of
                ' a root opportunity element matches. This keeps the billingoffice elements inside
                ' service rows from being picked up as the header value.
                oNode = oOpportunityNode.SelectSingleNode("/opportunity/billingoffice")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If


                oNode = oOpportunityNode.SelectSingleNode("//fpbillingoffice")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                oNode = oOpportunityNode.SelectSingleNode("//staffingworkgroup")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                oNode = oOpportunityNode.SelectSingleNode("//status")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                oNode = oOpportunityNode.SelectSingleNode("//awardedtocompetitor")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                oNode = oOpportunityNode.SelectSingleNode("//opportunitycurrency")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If


                oNode = oOpportunityNode.SelectSingleNode("//opportunitypriority")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                ' Like billingoffice, product uses an absolute path so that the product elements
                ' nested inside opportunityproduct rows are not taken as the header product. Its
                ' suffix comes from pkfields/product.
                oNode = oOpportunityNode.SelectSingleNode("/opportunity/product")
                If Not oNode Is Nothing Then
                    sExpandPath = oNode.Name
                    sPK2 = String.Empty
                    If Not oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/product") Is Nothing Then
                        sPK2 = Trim(oOpportunityNode.SelectSingleNode("//additionalinfo/pkfields/product").InnerText)
                    End If
                    If sPK2 <> "" Then
                        sExpandPath &= "." & sPK2
                    End If
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", sExpandPath)
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                oNode = oOpportunityNode.SelectSingleNode("//campaign")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                oNode = oOpportunityNode.SelectSingleNode("//costcenter")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If

                oNode = oOpportunityNode.SelectSingleNode("//billingtype")
                If Not oNode Is Nothing Then
                    If oNode.NodeType = XmlNodeType.Element Then
                        oIdElmt = oIdXmlDoc.CreateElement("r")
                        setElement(oIdElmt, oNode, "", "")
                        If oIdElmt.HasAttributes Then
                            oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                        End If
                    End If
                End If
            End If

            ' Each salesteam row produces its own "r" element. Every row gets the same expand
            ' path, built from the element name and the document-wide pkfields/resource value, for
            ' example "salesteam.code".
            oXmlNodeList1 = mNodeXmlDoc.SelectNodes("//salesteams/salesteam")
            If Not oXmlNodeList1 Is Nothing Then
                If oXmlNodeList1.Count > 0 Then
                    For Each oOpportunityDetailNode As XmlNode In oXmlNodeList1
                        If Not oOpportunityDetailNode Is Nothing Then
                            sExpandPath = oOpportunityDetailNode.Name
                            sPK2 = String.Empty
                            If Not mNodeXmlDoc.SelectSingleNode("//additionalinfo/pkfields/resource") Is Nothing Then
                                sPK2 = Trim(mNodeXmlDoc.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                            End If
                            If sPK2 <> "" Then
                                sExpandPath &= "." & sPK2
                            End If
                            If oOpportunityDetailNode.NodeType = XmlNodeType.Element Then
                                oIdElmt = oIdXmlDoc.CreateElement("r")
                                setElement(oIdElmt, oOpportunityDetailNode, "", sExpandPath)
                                If oIdElmt.HasAttributes Then
                                    oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' Competitor rows are sent one "r" element each, with no expand path and no row id.
            oXmlNodeList1 = mNodeXmlDoc.SelectNodes("//competitors/competitor")
            If Not oXmlNodeList1 Is Nothing Then
                If oXmlNodeList1.Count > 0 Then
                    For Each oOpportunityDetailNode As XmlNode In oXmlNodeList1

                        If Not oOpportunityDetailNode Is Nothing Then
                            If oOpportunityDetailNode.NodeType = XmlNodeType.Element Then
                                oIdElmt = oIdXmlDoc.CreateElement("r")
                                setElement(oIdElmt, oOpportunityDetailNode, "", "")
                                If oIdElmt.HasAttributes Then
                                    oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' process opportunity products at the end after resolving office, product, and function
            oOpportunityDetailNodeList = mNodeXmlDoc.SelectNodes("//opportunityproducts/opportunityproduct")
            ' Each product row needs an opportunitydetailid element to be processed at all. A row
            ' without one is skipped, and its product is never looked up.
            If Not oOpportunityDetailNodeList Is Nothing Then
                If oOpportunityDetailNodeList.Count > 0 Then
                    For Each oOpportunityDetailNode As XmlNode In oOpportunityDetailNodeList
                        If Not oOpportunityDetailNode Is Nothing Then
                            If oOpportunityDetailNode.NodeType = XmlNodeType.Element Then
                                oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("opportunitydetailid")
                                If Not oXmlNode2 Is Nothing Then
                                    If oXmlNode2.NodeType = XmlNodeType.Element Then
                                        sID = oOpportunityDetailNode.SelectSingleNode("opportunitydetailid").InnerText
                                        ' A present but empty id is replaced with a new GUID
                                        ' string, written back into mNodeXmlDoc. This gives the
                                        ' lookup row and the caller's later processing the same
                                        ' row id.
                                        If sID.Length = 0 Then
                                            sID = COMUtility.Guid2String(Guid.NewGuid)
                                            oOpportunityDetailNode.SelectSingleNode("opportunitydetailid").InnerText = sID
                                        End If

                                        oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("product")
                                        If Not oXmlNode2 Is Nothing Then
                                            ' Product rows use the fixed prefix "oppproduct"
                                            ' instead of the element name, which keeps them apart
                                            ' from the header product. With a pkfields/product
                                            ' value of "code" the path is "oppproduct.code".
                                            sExpandPath = "oppproduct"
                                            sPK2 = String.Empty
                                            If Not mNodeXmlDoc.SelectSingleNode("//additionalinfo/pkfields/product") Is Nothing Then
                                                sPK2 = Trim(mNodeXmlDoc.SelectSingleNode("//additionalinfo/pkfields/product").InnerText)
                                            End If
                                            If sPK2 <> "" Then
                                                sExpandPath &= "." & sPK2
                                            End If
                                            If oOpportunityDetailNode.NodeType = XmlNodeType.Element Then
                                                oIdElmt = oIdXmlDoc.CreateElement("r")
                                                ' Unlike the header lookups, the row id is passed as
                                                ' the third argument, so each returned id can be
                                                ' tied back to its product row.
                                                setElement(oIdElmt, oXmlNode2, sID, sExpandPath)
                                                If oIdElmt.HasAttributes Then
                                                    oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' Expense rows are handled only when they contain an opportunityexpenseid element.
            ' Category and expense type are then each sent with that expense id and a fixed expand
            ' path.
            oXmlNodeList1 = mNodeXmlDoc.SelectNodes("//opportunityexpenses/opportunityexpense")
            If Not oXmlNodeList1 Is Nothing Then
                If oXmlNodeList1.Count > 0 Then
                    For Each oOpportunityDetailNode As XmlNode In oXmlNodeList1
                        If Not oOpportunityDetailNode Is Nothing Then
                            If oOpportunityDetailNode.NodeType = XmlNodeType.Element Then
                                oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("opportunityexpenseid")
                                If Not oXmlNode2 Is Nothing Then
                                    If oXmlNode2.NodeType = XmlNodeType.Element Then
                                        sOpportunityExpenseId = oOpportunityDetailNode.SelectSingleNode("opportunityexpenseid").InnerText
                                        ' A blank expense id gets a new GUID string, stored back
                                        ' in the request document before the category and type
                                        ' lookups use it.
                                        If sOpportunityExpenseId.Length = 0 Then
                                            sOpportunityExpenseId = COMUtility.Guid2String(Guid.NewGuid)
                                            oOpportunityDetailNode.SelectSingleNode("opportunityexpenseid").InnerText = sOpportunityExpenseId
                                        End If
                                    End If

                                    ' The category lookup uses "oppexpcategory" and the type
                                    ' lookup below uses "oppexptype". Neither has a pkfields
                                    ' suffix.
                                    oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("category")
                                    If Not oXmlNode2 Is Nothing Then
                                        sExpandPath = "oppexpcategory"
                                        If oOpportunityDetailNode.NodeType = XmlNodeType.Element Then
                                            oIdElmt = oIdXmlDoc.CreateElement("r")
                                            setElement(oIdElmt, oXmlNode2, sOpportunityExpenseId, sExpandPath)
                                            If oIdElmt.HasAttributes Then
                                                oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                            End If
                                        End If
                                    End If

                                    oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("expensetype")
                                    If Not oXmlNode2 Is Nothing Then
                                        sExpandPath = "oppexptype"
                                        If oOpportunityDetailNode.NodeType = XmlNodeType.Element Then
                                            oIdElmt = oIdXmlDoc.CreateElement("r")
                                            setElement(oIdElmt, oXmlNode2, sOpportunityExpenseId, sExpandPath)
                                            If oIdElmt.HasAttributes Then
                                                oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' Service rows are processed only when they contain a serviceid element. Up to six
            ' lookups are then sent for each row, all keyed by that service id.
            oOpportunityServiceNodeList = mNodeXmlDoc.SelectNodes("//opportunityservices/opportunityservice")
            If Not oOpportunityServiceNodeList Is Nothing Then
                If oOpportunityServiceNodeList.Count > 0 Then
                    For Each oOpportunityDetailNode As XmlNode In oOpportunityServiceNodeList
                        If Not oOpportunityDetailNode Is Nothing Then
                            If oOpportunityDetailNode.NodeType = XmlNodeType.Element Then
                                oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("serviceid")
                                If Not oXmlNode2 Is Nothing Then
                                    If oXmlNode2.NodeType = XmlNodeType.Element Then
                                        sOpportunityServiceId = oOpportunityDetailNode.SelectSingleNode("serviceid").InnerText
                                        ' A blank service id is filled with a new GUID string in
                                        ' mNodeXmlDoc, so every lookup for this row carries the
                                        ' same id.
                                        If sOpportunityServiceId.Length = 0 Then
                                            sOpportunityServiceId = COMUtility.Guid2String(Guid.NewGuid)
                                            oOpportunityDetailNode.SelectSingleNode("serviceid").InnerText = sOpportunityServiceId
                                        End If

                                        oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("billingrole")
                                        If Not oXmlNode2 Is Nothing Then
                                            ' Each service field has its own fixed expand path
                                            ' prefix (oppsvcbillingrole, oppsvcfunction and so
                                            ' on). This keeps service-level values apart from
                                            ' header fields of the same name.
                                            sExpandPath = "oppsvcbillingrole"
                                            If oXmlNode2.NodeType = XmlNodeType.Element Then
                                                oIdElmt = oIdXmlDoc.CreateElement("r")
                                                setElement(oIdElmt, oXmlNode2, sOpportunityServiceId, sExpandPath)
                                                If oIdElmt.HasAttributes Then
                                                    oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                                End If
                                            End If
                                        End If


                                        oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("osfunction")
                                        If Not oXmlNode2 Is Nothing Then
                                            sExpandPath = "oppsvcfunction"
                                            If oXmlNode2.NodeType = XmlNodeType.Element Then
                                                oIdElmt = oIdXmlDoc.CreateElement("r")
                                                setElement(oIdElmt, oXmlNode2, sOpportunityServiceId, sExpandPath)
                                                If oIdElmt.HasAttributes Then
                                                    oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                                End If
                                            End If
                                        End If


                                        ' The service resource is the only service field with a
                                        ' key suffix, taken from pkfields/resource. For example, a
                                        ' value of "code" gives "oppsvcresource.code".
                                        oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("resource")
                                        If Not oXmlNode2 Is Nothing Then
                                            sExpandPath = "oppsvcresource"
                                            sPK2 = String.Empty
                                            If Not mNodeXmlDoc.SelectSingleNode("//additionalinfo/pkfields/resource") Is Nothing Then
                                                sPK2 = Trim(mNodeXmlDoc.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                                            End If
                                            If sPK2 <> "" Then
                                                sExpandPath &= "." & sPK2
                                            End If
                                            If oXmlNode2.NodeType = XmlNodeType.Element Then
                                                oIdElmt = oIdXmlDoc.CreateElement("r")
                                                setElement(oIdElmt, oXmlNode2, sOpportunityServiceId, sExpandPath)
                                                If oIdElmt.HasAttributes Then
                                                    oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                                End If
                                            End If
                                        End If

                                        ' This relative path matches only the billingoffice inside
                                        ' this service row, unlike the absolute header query
                                        ' earlier.
                                        oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("billingoffice")
                                        If Not oXmlNode2 Is Nothing Then
                                            sExpandPath = "oppsvcbillingoffice"
                                            If oXmlNode2.NodeType = XmlNodeType.Element Then
                                                oIdElmt = oIdXmlDoc.CreateElement("r")
                                                setElement(oIdElmt, oXmlNode2, sOpportunityServiceId, sExpandPath)
                                                If oIdElmt.HasAttributes Then
                                                    oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                                End If
                                            End If
                                        End If

                                        oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("bobillingcurrency")
                                        If Not oXmlNode2 Is Nothing Then
                                            sExpandPath = "oppsvcbobillcurr"
                                            If oXmlNode2.NodeType = XmlNodeType.Element Then
                                                oIdElmt = oIdXmlDoc.CreateElement("r")
                                                setElement(oIdElmt, oXmlNode2, sOpportunityServiceId, sExpandPath)
                                                If oIdElmt.HasAttributes Then
                                                    oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                                End If
                                            End If
                                        End If

                                        oXmlNode2 = oOpportunityDetailNode.SelectSingleNode("fixedfee")
                                        If Not oXmlNode2 Is Nothing Then
                                            sExpandPath = "oppsvcfixedfee"
                                            If oXmlNode2.NodeType = XmlNodeType.Element Then
                                                oIdElmt = oIdXmlDoc.CreateElement("r")
                                                setElement(oIdElmt, oXmlNode2, sOpportunityServiceId, sExpandPath)
                                                If oIdElmt.HasAttributes Then
                                                    oIdXmlDoc.DocumentElement.AppendChild(oIdElmt)
                                                End If
                                            End If
                                        End If

                                    End If
                                End If

                            End If
                        End If
                    Next
                End If
            End If

            ' The stored procedure is called only when at least one lookup element was built. If
            ' none were built, oDataSet stays Nothing.
            If oIdXmlDoc.SelectNodes("//r").Count > 0 Then
                ' Before the call, _CreatedBy falls back to a signature for the connection's user
                ' when createdbyid was absent or its id fails COMUtility.IsValidId.
                If Not _CreatedBy Is Nothing Then
                    If Not COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) Then
                        _CreatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
                    End If
                Else
                    _CreatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
                End If

                ' The lookup object is pointed at this instance's connection before running the
                ' procedure.
                _oLookup.CPConnection = mCPCon
                arrParams = New ArrayList
                ' The whole root document goes in as one XML string, and the connection's user id
                ' is passed as @ResourceId.
                arrParams.Add(New CPDBParameter("@XMLString", DbType.String, oIdXmlDoc.OuterXml))
                arrParams.Add(New CPDBParameter("@ResourceId", DbType.String, mCPCon.AlbezoUserId))
                ' The procedure's result sets are returned unchanged. Matching the rows back to
                ' fields depends on the expand paths and row ids set on each "r" element.
                oDataSet = _oLookup.executeDataSet("API_GetIdsForOpportunity", arrParams, CommandType.StoredProcedure)
            End If

        Catch e As Exception
            ' Any failure is recorded on the local clone and the method falls through to return
            ' oDataSet, which is Nothing if the call had not completed.
            mCPEx.CopyError(e, True)
        Finally
            ' The clone's errors are copied into the shared mCPEx and logs are written on every
            ' path. The clone is disposed afterwards because it is used only within this method.
            Me.mCPEx.CopyError(mCPEx, False)
            Me.mCPEx.WriteLogs(False)
            mCPEx.Dispose()
        End Try

        ' Callers must treat Nothing as either "no lookups needed" or "failed", and check mCPEx to
        ' tell the two apart.
        Return oDataSet
    End Function

#End Region

End Class
