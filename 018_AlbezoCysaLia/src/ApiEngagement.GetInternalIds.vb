Imports Albezo.CommonServices.DataAccess
Imports System.Xml
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.GLOBAL.WebUI
Imports Albezo.CommonServices
Imports Albezo.CommonServices.AppExceptions
Imports OC.Validation
Imports Albezo.Base.BaseValidation
Imports Albezo.Base.BusinessBase
Imports Albezo.CysaLia.ObjectNameEnumerations
Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IEngagementBase

    '------------------------------------------------------------------------------
#Region "Get Internal Ids For Children"

    ''' <summary>
    ''' Gets internal ids for this object and all its children
    ''' </summary>
    Private Function GetInternalIds(ByRef oEngagementNode As XElement) As DataSet
        ' Builds one <r> element per referenced item found under the engagement, gathers them all
        ' under a single <root>, and sends that XML to API_GetIdsForEngagement in one call. The
        ' result is Nothing in three cases: the node is Nothing, nothing was found to resolve, or
        ' any step throws. Errors are logged here and not raised. The caller's XML is edited in
        ' place. SetXMLNode is applied to each child for index and, in most collections, action.
        ' Some children also receive empty id placeholders.
        Dim sMethodName As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame()
        ' Errors are gathered on a clone so this method's failures stay separate until Finally
        ' merges them into mCPEx.
        Dim sError As ApiException = mCPEx.Clone
        ' The <root> built here is the only payload the stored procedure receives. It is assigned
        ' as the first step inside Try, before any block can call Add on it, and it is read again
        ' only by the HasElements test after every section has run. If that assignment moved below
        ' any block, the first Add would hit Nothing and throw, and the method would return
        ' Nothing through the Catch.
        Dim oXMLNode As XElement
        ' One scratch variable serves every block. Each block assigns it from Element(...) before
        ' reading it, and Element returns Nothing for a missing name, so a node found in an
        ' earlier block cannot carry into a later block whose element is absent.
        Dim oXMLWorkNode As XElement
        ' Holds the <r> being filled. The fixed fee item and override sections also reuse it for
        ' the placeholder parentfixedfee or engagementfixedfee element. Every use starts with New,
        ' so no attributes or children from an earlier use carry over.
        Dim oNode As XElement
        ' Built only after the <root> is known to hold at least one <r>. It carries two or three
        ' parameters, depending on whether EngagementId has a value.
        Dim oReferenceIdList As ArrayList
        ' Position counter shared by all sections. Every section sets it back to 0 before
        ' counting, so list indexes are 1-based within their own list. Entries sent before any
        ' increment carry "0": the rules engagement, each mainengagement, and the revrec crgltime
        ' and drgltime.
        Dim nNewIdX As Integer
        ' Starting as Nothing means any path that skips executeDataSet, or fails before it
        ' returns, hands Nothing back to the caller.
        Dim dReturnDataSet As DataSet = Nothing
        ' Starts as Nothing so the Finally block can tell whether a lookup was ever created on
        ' this call.
        Dim oLookup As ApiLookup = Nothing
        ' Each block rebuilds this from scratch as prefix plus element name, then optionally a dot
        ' and a key. No block depends on the value a previous block left behind.
        Dim sXPath As String = String.Empty
        ' Holds the pkfields key for the reference being built. Keyed blocks reset it before
        ' reading the key; unkeyed blocks neither reset it nor read it, so a stale value here
        ' never reaches their paths.
        Dim sId As String = String.Empty
        ' Set once per section and always ending in a dot, so appending an element name yields
        ' paths such as "engagementproduct.resource".
        Dim sParentName As String = String.Empty
        Dim sChildName As String = String.Empty
        Try
            ' The StackFrame created at declaration describes the method that created it, so what
            ' SetSource receives refers to GetInternalIds itself.
            sError.SetSource(sMethodName)
            ' The frame is needed only to set the error source, so it is released right after.
            sMethodName = Nothing
            ' This is the container for every <r>. If it stays empty, no database call is made.
            oXMLNode = XElement.Parse("<root></root>")
            ' The prefix begins every path built in the engagement-level block. Each child section
            ' below replaces it with its own prefix.
            sParentName = "engagement."
            ' A Nothing node skips all collection work, so the procedure is never called and
            ' Nothing is returned.
            If oEngagementNode IsNot Nothing Then
                ' The engagement's own references are collected only when an action element exists
                ' and its value is not "9". A missing action skips this block exactly as "9" does.
                ' The child collections after this block are processed in either case, each under
                ' its own per-child action test.
                If oEngagementNode.Element("action") IsNot Nothing AndAlso Not oEngagementNode.Element("action").Value.Equals("9") Then
                    ' Element returns only the first child named customer. A second customer
                    ' sibling under the same engagement is never examined and produces no <r>.
                    oXMLWorkNode = oEngagementNode.Element("customer")
                    ' When customer is absent, no path is built, no key is read and no row is
                    ' added. The blocks that follow still run, each with its own presence test.
                    If oXMLWorkNode IsNot Nothing Then
                        ' Name.ToString gives the local name, or "{namespace}name" for an element
                        ' in a namespace; that full form would then appear inside the path.
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        ' This is reset for every reference. Without the reset, a key read for an
                        ' earlier reference would be appended to this path.
                        sId = String.Empty
                        ' The pkfields key for each reference type is always read from the
                        ' top-level engagement's additionalinfo, even inside child collections.
                        ' One value per key therefore applies to every reference of that kind in
                        ' the whole document.
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer") IsNot Nothing Then
                            ' Value joins all descendant text, so a key element with nested markup
                            ' contributes its combined text. The value is used untrimmed, exactly
                            ' as received.
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer").Value
                        End If
                        ' A non-empty key is appended after a dot. Example: with pkfields/customer
                        ' holding "X", the path becomes "engagement.customer.X"; an absent or
                        ' empty key leaves "engagement.customer". A value of only spaces is not
                        ' empty and is appended as is.
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        ' An XElement always reports XmlNodeType.Element, so once the node is
                        ' known to be non-null this test passes. The same holds for every NodeType
                        ' test on XElement values in this method.
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            ' Each reference is a fresh <r>. Its attributes are set by setElement
                            ' from the source node, the code string, the path and the index.
                            ' Engagement-level references pass an empty index.
                            oNode = New XElement("r")
                            ' The code string is written into the XML sent to
                            ' API_GetIdsForEngagement. The order of blocks in this method does not
                            ' affect it, so change a code only together with whatever reads it.
                            setElement(oNode, oXMLWorkNode, "1", sXPath, "")
                            ' An <r> that ends up with no attributes is dropped, so a source node
                            ' that gives setElement nothing to write adds no row.
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "2" with the resource key. Example: pkfields/resource holding "K" gives
                    ' "engagement.altexpenseapprover.K". With no additionalinfo element at all,
                    ' every keyed path falls back to prefix plus element name, here
                    ' "engagement.altexpenseapprover".
                    oXMLWorkNode = oEngagementNode.Element("altexpenseapprover")
                    If oXMLWorkNode IsNot Nothing Then
                        ' Name.ToString yields the element's own name, so the path segment follows
                        ' the XML tag rather than a fixed string, which matters only when the tag
                        ' carries a namespace.
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        ' The alternate and delegate approvers, the engagement manager, the
                        ' internal contact and the second-level approver all take their suffix
                        ' from the pkfields resource key.
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        ' Any non-empty key is appended, including "0". Example: a resource key of
                        ' "0" gives "engagement.altexpenseapprover.0".
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            ' Engagement-level codes run "1" to "29", then "72" to "78" and "97"
                            ' to "101". Each engagement-level element name has a code of its own,
                            ' so a returned row can be traced back to its element by code alone.
                            setElement(oNode, oXMLWorkNode, "2", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "3" with the resource key and an empty index; it mirrors the alternate
                    ' expense approver block except for the element name and code.
                    oXMLWorkNode = oEngagementNode.Element("alttimeapprover")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "3", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "4". Example: pkfields/engagement "E" gives
                    ' "engagement.associatedengagement.E". The same "E" is later appended to every
                    ' engagement and mainengagement path in the child sections.
                    oXMLWorkNode = oEngagementNode.Element("associatedengagement")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        ' The associated engagement takes its suffix from the pkfields engagement
                        ' key. That same key also serves every engagement reference in the child
                        ' sections.
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                            ' Read once here for this reference; each later engagement-keyed block
                            ' reads it again from the same pkfields element.
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "4", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' This reference carries no key suffix, so its path is just
                    ' "engagement.associatedworkgroup". The same holds for the offices, locations,
                    ' cost center, invoice format, line of business, remit-to address, support
                    ' desk, work-performed-for, and every type, status, term and GL field here.
                    oXMLWorkNode = oEngagementNode.Element("associatedworkgroup")
                    ' The unkeyed blocks have no NodeType test and call setElement straight after
                    ' the null check. Since Element returns XElement values only, this behaves as
                    ' the keyed blocks do.
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        ' Code "5" with an empty index, like every engagement-level reference
                        ' outside the two resource lists.
                        setElement(oNode, oXMLWorkNode, "5", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "6". Billing office also appears inside billing rates as "30" and
                    ' projected resources as "51"; the prefixes differ, so the three paths never
                    ' coincide.
                    oXMLWorkNode = oEngagementNode.Element("billingoffice")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "6", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "7" for the location group. It and the single work location after it
                    ' are separate elements with separate codes, and either may be present without
                    ' the other.
                    oXMLWorkNode = oEngagementNode.Element("billtoworklocationgroup")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "7", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "8"; the path is "engagement.billtoworklocation".
                    oXMLWorkNode = oEngagementNode.Element("billtoworklocation")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "8", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "9"; no key, so the path is "engagement.costcenter".
                    oXMLWorkNode = oEngagementNode.Element("costcenter")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "9", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "10" with the contact key. Example: pkfields/contact "C" gives
                    ' "engagement.additionalcontact.C"; the main contact below gets the same "C".
                    oXMLWorkNode = oEngagementNode.Element("additionalcontact")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        ' The additional contact and the main contact take their suffix from the
                        ' pkfields contact key.
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "10", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' The four delegate approvers, codes "11" to "14", share the resource key and
                    ' differ only in element name and code, so the same suffix ends all four
                    ' paths.
                    oXMLWorkNode = oEngagementNode.Element("delegatealtexpenseapprover")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "11", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "12", resource key, empty index.
                    oXMLWorkNode = oEngagementNode.Element("delegateexpenseapprover")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "12", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "13", resource key, empty index.
                    oXMLWorkNode = oEngagementNode.Element("delegatetimeapprover")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "13", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "14", resource key, empty index.
                    oXMLWorkNode = oEngagementNode.Element("delegatealttimeapprover")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "14", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "15". Example: key "K" gives "engagement.engagementmanager.K".
                    oXMLWorkNode = oEngagementNode.Element("engagementmanager")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "15", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "16", resource key. Distinct from the delegate and alternate expense
                    ' approvers by both code and path.
                    oXMLWorkNode = oEngagementNode.Element("expenseapprover")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "16", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "17" with the resource key, not the contact key, although the element
                    ' is a contact.
                    oXMLWorkNode = oEngagementNode.Element("internalcontact")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "17", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "18"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("invoiceformat")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "18", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "19"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("lineofbusiness")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "19", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "20", contact key. The maincontact entries in the split billing rule
                    ' and override sections read the same key.
                    oXMLWorkNode = oEngagementNode.Element("maincontact")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "20", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "21". Example: with no pkfields/opportunity the path is just
                    ' "engagement.opportunity".
                    oXMLWorkNode = oEngagementNode.Element("opportunity")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        ' The opportunity has its own pkfields key, opportunity, which no other
                        ' reference shares.
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("opportunity") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("opportunity").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "21", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "22"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("remittoaddress")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "22", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "23" with the request key.
                    oXMLWorkNode = oEngagementNode.Element("request")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        ' The request takes its suffix from the pkfields request key, which no
                        ' other reference shares.
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("request") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("request").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "23", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Codes jump from 23 to 72 here and later reach 101. Block order does not set
                    ' them.
                    oXMLWorkNode = oEngagementNode.Element("billingcurrency")
                    ' Code "72". Billing currency is also sent for rates as "79" and for history
                    ' rows as "81", each under its own prefix.
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "72", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "73"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("engagementstatus")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "73", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "74"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("expensebillingtype")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "74", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "75". The engagement may carry both expensegla and expenseglaid; they
                    ' are distinct element names with distinct codes ("75" and "99"), so both can
                    ' go out in the same call.
                    oXMLWorkNode = oEngagementNode.Element("expensegla")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "75", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "76"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("paymentterms")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "76", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "77"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("billingtype")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "77", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "78"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("contracttype")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "78", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "97"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("timeglaid")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "97", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "98"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("requesttimeglaid")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "98", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "99", the id counterpart sent alongside expensegla when both exist.
                    oXMLWorkNode = oEngagementNode.Element("expenseglaid")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "99", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "100"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("requestproductglaid")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "100", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "101", the last engagement-level GL reference.
                    oXMLWorkNode = oEngagementNode.Element("additionalitemsglaid")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "101", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' The counter restarts for each list, so indexes are per list and start at 1.
                    nNewIdX = 0
                    ' The container itself is only a presence test. Each child is sent under its
                    ' own name, so "resourcesallowededit" never appears in a path.
                    If oEngagementNode.Element("resourcesallowededit") IsNot Nothing Then
                        ' Every element child is taken regardless of its name. The path uses the
                        ' child's own name, such as "engagement.resource" for a child named
                        ' resource, not the container's name.
                        For Each oTemp In From oTempNode In oEngagementNode.Element("resourcesallowededit").Elements()
                            ' Elements() does not yield Nothing, so this test passes for every
                            ' child; the name-free Elements() call is what decides which children
                            ' are visited.
                            If oTemp IsNot Nothing Then
                                oXMLWorkNode = oTemp
                                sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                ' Incremented before use, so the first child gets 1 and the
                                ' counter ends equal to the number of children visited.
                                nNewIdX = nNewIdX + 1
                                ' The index is written into the child itself. No action is set or
                                ' tested in this list, so every child of resourcesallowededit
                                ' yields a reference while the engagement-level block runs.
                                SetXMLNode(oXMLWorkNode, "index", nNewIdX)
                                ' Reset per child, although every child reads the same key.
                                sId = String.Empty
                                If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                                    sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                                End If
                                ' The resource key is appended whatever the child's name. Example:
                                ' a child named group with key "K" gets "engagement.group.K".
                                If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    oNode = New XElement("r")
                                    ' The same position written onto the child is passed as a
                                    ' string, so the returned row and the child node share one
                                    ' index.
                                    setElement(oNode, oXMLWorkNode, "24", sXPath, nNewIdX.ToString)
                                    ' The edit and view lists can each contain a child with the
                                    ' same name and index; the codes "24" and "25" are then what
                                    ' tells an edit row from a view row.
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        Next
                    End If

                    ' Reset so the view list starts again at 1 even after the edit list counted,
                    ' for example, four children.
                    nNewIdX = 0
                    ' The view list follows the same rules as the edit list: its own 1-based
                    ' count, no action test, and the resource key suffix.
                    If oEngagementNode.Element("resourcesallowedview") IsNot Nothing Then
                        ' Code "25" below; otherwise the same steps as the edit list, including
                        ' writing the index back into each child.
                        For Each oTemp In From oTempNode In oEngagementNode.Element("resourcesallowedview").Elements()
                            If oTemp IsNot Nothing Then
                                oXMLWorkNode = oTemp
                                sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                nNewIdX = nNewIdX + 1
                                ' The view list's own count is written here, so a child can carry
                                ' index 1 in both lists.
                                SetXMLNode(oXMLWorkNode, "index", nNewIdX)
                                sId = String.Empty
                                If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                                    sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                                End If
                                If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    oNode = New XElement("r")
                                    ' The index string passed here matches the integer written
                                    ' into the child just above.
                                    setElement(oNode, oXMLWorkNode, "25", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        Next
                    End If

                    ' Code "26", resource key. Unlike the resource lists, this single approver
                    ' passes an empty index.
                    oXMLWorkNode = oEngagementNode.Element("secondlevelapprover")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "26", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "27"; no key suffix.
                    oXMLWorkNode = oEngagementNode.Element("supportdesk")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "27", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If

                    ' Code "28", resource key.
                    oXMLWorkNode = oEngagementNode.Element("timeapprover")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        sId = String.Empty
                        If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If
                        If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                        If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "28", sXPath, "")
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Code "29", the last engagement-level reference; the action-gated block ends
                    ' after it.
                    oXMLWorkNode = oEngagementNode.Element("workperformedfor")
                    If oXMLWorkNode IsNot Nothing Then
                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                        oNode = New XElement("r")
                        setElement(oNode, oXMLWorkNode, "29", sXPath, "")
                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                    End If


                End If   'action not delete

                '===============================
                'EngagementBillingRates Children
                '================================
                sParentName = "engagementbillingrate."
                ' From here on, the child collections are processed whatever the engagement's own
                ' action was.
                nNewIdX = 0
                ' Sections from here on run in a fixed order, so their <r> rows follow the
                ' engagement-level rows in the <root>: rates, history, fixed fees, items,
                ' products, projected resources, rules, SLAs, split billing, revrec, overrides,
                ' work code, work location.
                If oEngagementNode.Element("engagementbillingrates") IsNot Nothing Then
                    ' Every element child is visited whatever its name, in document order, so the
                    ' nth element child receives index n. This loop adds nothing to the container
                    ' it enumerates.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementbillingrates").Elements()
                        Dim oEngagementBillingRateNode As XElement = oTemp
                        ' Only element children advance the index.
                        If oEngagementBillingRateNode IsNot Nothing AndAlso oEngagementBillingRateNode.NodeType = XmlNodeType.Element Then
                            ' Example: rates A, B and C receive 1, 2 and 3 in that order, whatever
                            ' their actions.
                            nNewIdX = nNewIdX + 1
                            ' SetXMLNode runs before the action test below, and that test reads
                            ' action back through Element("action").Value. If no action element
                            ' exists at that point, the read throws NullReferenceException. The
                            ' Catch turns that into a logged error and a Nothing result, so keep
                            ' this call ahead of the test.
                            SetXMLNode(oEngagementBillingRateNode, "action", "9")
                            ' The index is the 1-based position among all element children of
                            ' engagementbillingrates. It is counted before the action test, so
                            ' skipped rates still use up a number. Example: with three rates where
                            ' only the second is processed, that rate's references carry index 2,
                            ' not 1, matching the index written onto its node.
                            SetXMLNode(oEngagementBillingRateNode, "index", nNewIdX)
                            ' Declared inside the loop, so each rate starts from Nothing and never
                            ' sees the previous rate's matches.
                            Dim oEngagementBillingRateHistoryList As IEnumerable(Of XElement) = Nothing
                            ' History matching needs two things: a non-blank billingrateindex on
                            ' the rate, and an engagementbillingrateshistory container with at
                            ' least one element. Otherwise the list stays Nothing and only the
                            ' rate's own action decides whether its references are sent.
                            If oEngagementBillingRateNode.Element("billingrateindex") IsNot Nothing AndAlso oEngagementBillingRateNode.Element("billingrateindex").Value.Trim.Length > 0 AndAlso oEngagementNode.Element("engagementbillingrateshistory") IsNot Nothing AndAlso oEngagementNode.Element("engagementbillingrateshistory").HasElements Then
                                ' The trimmed history value is compared with the rate's
                                ' billingrateindex as written, ordinally and case-sensitively.
                                ' Example: history "7" matches rate "7", but a rate value of " 7"
                                ' does not match. Only elements named engagementbillingratehistory
                                ' are searched.
                                oEngagementBillingRateHistoryList = oEngagementNode.Element("engagementbillingrateshistory").Elements("engagementbillingratehistory").Where(Function(item) item.Element("engagementbillingrateindex") IsNot Nothing AndAlso item.Element("engagementbillingrateindex").Value.Trim.Length > 0 AndAlso item.Element("engagementbillingrateindex").Value.Trim.Equals(oEngagementBillingRateNode.Element("billingrateindex").Value))
                            End If
                            ' A billing rate normally adds references only when its action is not
                            ' "9". It also adds them when at least one history row carries the
                            ' same billing rate index, even with action "9". Without the second
                            ' test, a rate whose only change is in its history would send no
                            ' references at all. Count runs the lazy Where query here, once per
                            ' rate.
                            If (Not oEngagementBillingRateNode.Element("action").Value.Equals("9")) OrElse (oEngagementBillingRateHistoryList IsNot Nothing AndAlso oEngagementBillingRateHistoryList.Count > 0) Then

                                ' For a rate kept only because of matching history, all of its
                                ' references are still collected, not just those tied to the
                                ' history.
                                oXMLWorkNode = oEngagementBillingRateNode.Element("billingoffice")
                                ' First reference of a rate, code "30". Every rate reference
                                ' passes the rate's index as a string, for example "2" for the
                                ' second rate.
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    ' Billing-rate paths carry no key suffix, except for resource
                                    ' and engagement below.
                                    setElement(oNode, oXMLWorkNode, "30", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "31"; no key suffix.
                                oXMLWorkNode = oEngagementBillingRateNode.Element("billingrole")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "31", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "79"; no key suffix.
                                oXMLWorkNode = oEngagementBillingRateNode.Element("billingcurrency")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "79", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "80"; no key suffix.
                                oXMLWorkNode = oEngagementBillingRateNode.Element("costcurrency")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "80", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "32". Example: key "K" on the third rate gives path
                                ' "engagementbillingrate.resource.K" with index "3".
                                oXMLWorkNode = oEngagementBillingRateNode.Element("resource")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    ' The resource key comes from the top-level engagement's
                                    ' pkfields, not from anything inside this rate.
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "32", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "33" with the engagement key from the top-level pkfields.
                                oXMLWorkNode = oEngagementBillingRateNode.Element("engagement")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "33", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "95" for the default billing role, sent beside the plain
                                ' billing role "31" when both exist.
                                oXMLWorkNode = oEngagementBillingRateNode.Element("defaultbillingrole")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "95", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        End If

                    Next
                End If

                '===============================
                'EngagementBillingRatesHistory Children
                '================================
                sParentName = "engagementbillingratehistory."
                ' History rows are numbered from 1 independently of the billing rates. The match
                ' against rates uses engagementbillingrateindex, not this index.
                nNewIdX = 0
                ' The rate loop has already compared rates against these rows before this loop
                ' writes their action and index; that comparison reads only
                ' engagementbillingrateindex.
                If oEngagementNode.Element("engagementbillingrateshistory") IsNot Nothing Then
                    ' This loop visits every element child, while the rate matching looked only at
                    ' elements named engagementbillingratehistory. Example: a container holding
                    ' <note/> and then two history rows numbers them 1, 2 and 3.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementbillingrateshistory").Elements()
                        Dim oEngagementBillingRateHistoryNode As XElement = oTemp
                        ' A history row whose action is "9" sends nothing here, yet it can still
                        ' have kept its rate in play above, since the matching filter does not
                        ' read action.
                        If oEngagementBillingRateHistoryNode IsNot Nothing AndAlso oEngagementBillingRateHistoryNode.NodeType = XmlNodeType.Element Then
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementBillingRateHistoryNode, "action", "9")
                            SetXMLNode(oEngagementBillingRateHistoryNode, "index", nNewIdX)
                            ' History rows follow only the usual action test. The history-based
                            ' exception applies to rates, not to the rows themselves.
                            If Not oEngagementBillingRateHistoryNode.Element("action").Value.Equals("9") Then

                                ' Code "81"; no key suffix.
                                oXMLWorkNode = oEngagementBillingRateHistoryNode.Element("billingcurrency")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "81", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "82"; no key suffix.
                                oXMLWorkNode = oEngagementBillingRateHistoryNode.Element("costcurrency")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "82", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' In history rows, only the resource reference gets a key suffix;
                                ' the currencies get none.
                                oXMLWorkNode = oEngagementBillingRateHistoryNode.Element("resource")
                                ' Code "34" with the resource key and the history row's own index.
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "34", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        End If
                    Next
                End If

                '==================================
                'EngagementFixedFee Children
                '==================================
                sParentName = "engagementfixedfee."
                ' Fixed fees are numbered from 1 over all element children, including any that are
                ' skipped by their action.
                nNewIdX = 0
                ' When the container is absent the whole section is skipped and no fixed fee is
                ' touched.
                If oEngagementNode.Element("engagementfixedfees") IsNot Nothing Then
                    ' Every element child is visited and numbered, whatever its name.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementfixedfees").Elements()
                        Dim oEngagementFixedFeeNode As XElement = oTemp
                        If oEngagementFixedFeeNode IsNot Nothing AndAlso oEngagementFixedFeeNode.NodeType = XmlNodeType.Element Then
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementFixedFeeNode, "action", "9")
                            SetXMLNode(oEngagementFixedFeeNode, "index", nNewIdX)
                            ' Only fees that pass this test send references; skipped fees still
                            ' took an index above.
                            If Not oEngagementFixedFeeNode.Element("action").Value.Equals("9") Then

                                ' Code "35"; no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeNode.Element("workcodecategory")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "35", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' When drgl holds text, no drgl row is sent at all; the fee's drgl
                                ' is neither sent itself nor resolved from its description.
                                oXMLWorkNode = oEngagementFixedFeeNode.Element("drgl")
                                ' Declared inside the fee loop and reused for crgl and revmethod
                                ' below.
                                Dim oXMLWorkNodeDescription As XElement = oEngagementFixedFeeNode.Element("drgldescription")
                                ' A description-based reference is sent only when drgl is absent
                                ' or blank and drgldescription exists. Value joins all text under
                                ' the element, so drgl counts as set if any descendant carries
                                ' text. When drgl already has a value, nothing is looked up for
                                ' it, and a drgl without a description is silently skipped.
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    ' Example: the second fee with <drgl> </drgl> and a
                                    ' drgldescription sends code "83", path
                                    ' "engagementfixedfee.drgl", index "2". Without a
                                    ' drgldescription, nothing is sent for drgl.
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        ' The path names the id field, not the description
                                        ' element, giving "engagementfixedfee.drgl". The node
                                        ' handed to setElement, however, is drgldescription. Crgl
                                        ' and revmethod below follow the same pattern, with
                                        ' revmethod paired to revmethdescription.
                                        sXPath = String.Concat(sParentName, "drgl")
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNodeDescription, "83", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                                ' Code "84" follows below, with crgldescription as the node
                                ' passed.
                                oXMLWorkNode = oEngagementFixedFeeNode.Element("crgl")
                                oXMLWorkNodeDescription = oEngagementFixedFeeNode.Element("crgldescription")
                                ' A crgl holding only whitespace counts as blank here, so its
                                ' description is used.
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        sXPath = String.Concat(sParentName, "crgl")
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNodeDescription, "84", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                                ' The description element is looked up as revmethdescription; an
                                ' element spelled revmethoddescription is not found and yields no
                                ' row.
                                oXMLWorkNode = oEngagementFixedFeeNode.Element("revmethod")
                                oXMLWorkNodeDescription = oEngagementFixedFeeNode.Element("revmethdescription")
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        sXPath = String.Concat(sParentName, "revmethod")
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNodeDescription, "85", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                                ' Code "36"; no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeNode.Element("worklocationgroup")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "36", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "37"; no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeNode.Element("workcode")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "37", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "38"; no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeNode.Element("worklocation")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "38", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' The engagement reference in a fixed fee takes the engagement
                                ' key, and invoiceglaid below takes none.
                                oXMLWorkNode = oEngagementFixedFeeNode.Element("engagement")
                                ' Code "39", engagement key, fee index.
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "39", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "102"; no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeNode.Element("invoiceglaid")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "102", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        End If
                    Next
                End If

                '==================================
                'EngagementFixedFeeItem Children
                '==================================
                sParentName = "engagementfixedfeeitem."
                ' Fixed fee items have their own 1-based count, unrelated to the fixed fee
                ' numbering above.
                nNewIdX = 0
                ' When the container is absent, no item is numbered and no placeholder is added.
                If oEngagementNode.Element("engagementfixedfeeitems") IsNot Nothing Then
                    ' Every element child is visited and numbered, whatever its name.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementfixedfeeitems").Elements()
                        Dim oEngagementFixedFeeItemNode As XElement = oTemp
                        If oEngagementFixedFeeItemNode IsNot Nothing AndAlso oEngagementFixedFeeItemNode.NodeType = XmlNodeType.Element Then
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementFixedFeeItemNode, "action", "9")
                            SetXMLNode(oEngagementFixedFeeItemNode, "index", nNewIdX)
                            ' Placeholders below are added only to items that pass this test;
                            ' skipped items keep their XML as received apart from the SetXMLNode
                            ' calls.
                            If Not oEngagementFixedFeeItemNode.Element("action").Value.Equals("9") Then

                                ' The parentfixedfee reference is sent only when the element
                                ' exists. Either way, the item leaves this block holding
                                ' parentfixedfee/id.
                                oXMLWorkNode = oEngagementFixedFeeItemNode.Element("parentfixedfee")
                                ' Example: an item with
                                ' <parentfixedfee><name>F</name></parentfixedfee> sends code "40"
                                ' and then gains an empty id; an item without parentfixedfee sends
                                ' no "40" row and gains parentfixedfee with an empty id.
                                If oXMLWorkNode IsNot Nothing Then
                                    If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                        oNode = New XElement("r")
                                        ' Code "40" with the item's index.
                                        setElement(oNode, oXMLWorkNode, "40", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                        ' This runs after setElement, so the reference is built
                                        ' from parentfixedfee as received. Afterwards the item
                                        ' always holds a parentfixedfee/id element, which is empty
                                        ' when none was sent.
                                        If oEngagementFixedFeeItemNode.Element("parentfixedfee").Element("id") Is Nothing Then
                                            ' Built detached and then added, so the parentfixedfee
                                            ' element gets exactly one new id child.
                                            Dim oEmpty As New XElement("id")
                                            oEmpty.Value = String.Empty
                                            oEngagementFixedFeeItemNode.Element("parentfixedfee").Add(oEmpty)
                                            ' Only the local reference is dropped; the id element
                                            ' stays in the tree it was added to.
                                            oEmpty = Nothing
                                        End If
                                    End If
                                Else
                                    ' When there is no parentfixedfee at all, a placeholder
                                    ' holding an empty id is added and no reference is sent. The
                                    ' new element goes into the current item, not into the
                                    ' collection being enumerated, so the loop over items is not
                                    ' disturbed.
                                    oNode = New XElement("parentfixedfee")
                                    ' The placeholder holds a single id child whose value is set
                                    ' to the empty string.
                                    Dim oEmpty As New XElement("id")
                                    oEmpty.Value = String.Empty
                                    oNode.Add(oEmpty)
                                    ' Added as the last child of the current item.
                                    oEngagementFixedFeeItemNode.Add(oNode)
                                    oEmpty = Nothing
                                End If


                                ' Code "41"; no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeItemNode.Element("workcodecategory")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "41", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "42"; no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeItemNode.Element("worklocationgroup")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "42", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "43"; no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeItemNode.Element("workcode")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "43", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "44"; no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeItemNode.Element("worklocation")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "44", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "118", the item's GL reference, distinct from the fee's
                                ' "102".
                                oXMLWorkNode = oEngagementFixedFeeItemNode.Element("invoiceglaid")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "118", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        End If
                    Next
                End If

                '==================================
                'EngagementProduct Children
                '==================================
                sParentName = "engagementproduct."
                ' Products are numbered from 1 over all element children, skipped ones included.
                nNewIdX = 0
                ' When the container is absent, no product is numbered or sent.
                If oEngagementNode.Element("engagementproducts") IsNot Nothing Then
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementproducts").Elements()
                        Dim oEngagementProductNode As XElement = oTemp
                        If oEngagementProductNode IsNot Nothing AndAlso oEngagementProductNode.NodeType = XmlNodeType.Element Then
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementProductNode, "action", "9")
                            SetXMLNode(oEngagementProductNode, "index", nNewIdX)
                            ' Skipped products still took an index above.
                            If Not oEngagementProductNode.Element("action").Value.Equals("9") Then

                                ' The product uses the product key, the project uses the project
                                ' key, the resource uses the resource key, and the engagement uses
                                ' the engagement key.
                                oXMLWorkNode = oEngagementProductNode.Element("product")
                                ' Code "45". Example: product key "P" on the second product gives
                                ' "engagementproduct.product.P" with index "2".
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("product") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("product").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "45", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "46" with the project key, the only use of that key in this
                                ' method.
                                oXMLWorkNode = oEngagementProductNode.Element("project")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("project") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("project").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "46", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "47" with the resource key.
                                oXMLWorkNode = oEngagementProductNode.Element("resource")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "47", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "48"; no key suffix.
                                oXMLWorkNode = oEngagementProductNode.Element("worklocationgroup")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "48", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "49"; no key suffix.
                                oXMLWorkNode = oEngagementProductNode.Element("worklocation")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "49", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "50" with the engagement key.
                                oXMLWorkNode = oEngagementProductNode.Element("engagement")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "50", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Products resolve drgl, crgl and revmethod from their description
                                ' elements under the same rule as fixed fees: only when the id is
                                ' absent or blank and the description exists.
                                oXMLWorkNode = oEngagementProductNode.Element("drgl")
                                ' Declared in the product loop and reused for crgl and revmethod
                                ' below.
                                Dim oXMLWorkNodeDescription As XElement = oEngagementProductNode.Element("drgldescription")
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        ' The path again names the id field, giving
                                        ' "engagementproduct.drgl", while the node passed is
                                        ' drgldescription.
                                        sXPath = String.Concat(sParentName, "drgl")
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNodeDescription, "86", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                                ' Code "87" follows, from crgldescription, under the same
                                ' blank-or-absent rule.
                                oXMLWorkNode = oEngagementProductNode.Element("crgl")
                                oXMLWorkNodeDescription = oEngagementProductNode.Element("crgldescription")
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        sXPath = String.Concat(sParentName, "crgl")
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNodeDescription, "87", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                                ' As with fixed fees, the description is read from
                                ' revmethdescription.
                                oXMLWorkNode = oEngagementProductNode.Element("revmethod")
                                oXMLWorkNodeDescription = oEngagementProductNode.Element("revmethdescription")
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        sXPath = String.Concat(sParentName, "revmethod")
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNodeDescription, "88", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                                ' Code "103"; no key suffix.
                                oXMLWorkNode = oEngagementProductNode.Element("billablestatus")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "103", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "104", the product's GL reference.
                                oXMLWorkNode = oEngagementProductNode.Element("invoiceglaid")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "104", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        End If
                    Next
                End If

                '==================================
                'EngagementProjectedResource Children
                '==================================
                sParentName = "engagementprojectedresource."
                ' Projected resources are numbered from 1 over all element children.
                nNewIdX = 0
                ' When the container is absent the section is skipped.
                If oEngagementNode.Element("engagementprojectedresources") IsNot Nothing Then
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementprojectedresources").Elements()
                        Dim oEngagementProjectedResourceNode As XElement = oTemp
                        If oEngagementProjectedResourceNode IsNot Nothing AndAlso oEngagementProjectedResourceNode.NodeType = XmlNodeType.Element Then
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementProjectedResourceNode, "action", "9")
                            SetXMLNode(oEngagementProjectedResourceNode, "index", nNewIdX)
                            If Not oEngagementProjectedResourceNode.Element("action").Value.Equals("9") Then

                                ' Code "51"; no key suffix.
                                oXMLWorkNode = oEngagementProjectedResourceNode.Element("billingoffice")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "51", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "52"; no key suffix.
                                oXMLWorkNode = oEngagementProjectedResourceNode.Element("billingrole")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "52", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "53"; no key suffix.
                                oXMLWorkNode = oEngagementProjectedResourceNode.Element("cpfunction")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "53", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "54" with the resource key.
                                oXMLWorkNode = oEngagementProjectedResourceNode.Element("resource")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("resource").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "54", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' The requested resource has its own pkfields key,
                                ' requestedresource, separate from the resource key used just
                                ' above.
                                oXMLWorkNode = oEngagementProjectedResourceNode.Element("requestedresource")
                                ' Example: resource key "K" and requestedresource key "R" give
                                ' "engagementprojectedresource.resource.K" and
                                ' "engagementprojectedresource.requestedresource.R" for the same
                                ' row.
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("requestedresource") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("requestedresource").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "96", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "55" with the engagement key.
                                oXMLWorkNode = oEngagementProjectedResourceNode.Element("engagement")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "55", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' The task takes its suffix from the pkfields task key.
                                oXMLWorkNode = oEngagementProjectedResourceNode.Element("task")
                                ' Code "56" with the task key; task is the only reference that
                                ' reads that key.
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("task") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("task").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "56", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If

                        End If
                    Next
                End If

                '==================================================
                'EngagementRequestProcessingRule Children
                '===================================================
                sParentName = "engagementrequestprocessingrule."
                ' This counter starts at 0, so the engagement entry below is sent with index "0"
                ' before any rule increments it.
                nNewIdX = 0
                ' When the container is absent, neither its engagement entry nor any rule is
                ' processed.
                If oEngagementNode.Element("engagementrequestprocessingrules") IsNot Nothing Then

                    ' The engagement element inside the rules container is sent once, with index
                    ' "0" because nNewIdX is still 0 here. This keeps it apart from the numbered
                    ' rule rows, which start at 1.
                    If oEngagementNode.Element("engagementrequestprocessingrules").Element("engagement") IsNot Nothing Then
                        ' Element returns the first child named engagement inside the rules
                        ' container; it is not subject to any action test.
                        Dim oEngagementRequestProcessingRuleNode As XElement = oEngagementNode.Element("engagementrequestprocessingrules").Element("engagement")
                        If oEngagementRequestProcessingRuleNode IsNot Nothing AndAlso oEngagementRequestProcessingRuleNode.NodeType = XmlNodeType.Element Then
                            sXPath = String.Concat(sParentName, oEngagementRequestProcessingRuleNode.Name.ToString)
                            sId = String.Empty
                            If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                            End If
                            If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                            oNode = New XElement("r")
                            ' Code "58", index "0".
                            setElement(oNode, oEngagementRequestProcessingRuleNode, "58", sXPath, nNewIdX.ToString)
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Only elements named engagementrequestprocessingrule are counted. The
                    ' engagement child above therefore takes no index and does not shift the
                    ' numbering, so the first rule gets 1.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementrequestprocessingrules").Elements("engagementrequestprocessingrule")
                        Dim oEngagementRequestProcessingRule As XElement = oTemp
                        If oEngagementRequestProcessingRule IsNot Nothing AndAlso oEngagementRequestProcessingRule.NodeType = XmlNodeType.Element Then
                            ' The first rule gets 1 whatever other children the container holds.
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementRequestProcessingRule, "action", "9")
                            SetXMLNode(oEngagementRequestProcessingRule, "index", nNewIdX)
                            ' Only rules passing this test send references; the counter has
                            ' already advanced for the rest.
                            If Not oEngagementRequestProcessingRule.Element("action").Value.Equals("9") Then

                                ' Billing role here takes no key suffix.
                                oXMLWorkNode = oEngagementRequestProcessingRule.Element("billingrole")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "56", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "57", no suffix. Unlike items and overrides, no placeholder
                                ' is added when fixedfee is missing.
                                oXMLWorkNode = oEngagementRequestProcessingRule.Element("fixedfee")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "57", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Rules resolve requesttype and requestbillingtype from
                                ' requesttypedescription and requestbillingtypedescription, and
                                ' only when the id is absent or blank.
                                oXMLWorkNode = oEngagementRequestProcessingRule.Element("requesttype")
                                Dim oXMLWorkNodeDescription As XElement = oEngagementRequestProcessingRule.Element("requesttypedescription")
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        ' The path names the id field, giving
                                        ' "engagementrequestprocessingrule.requesttype".
                                        sXPath = String.Concat(sParentName, "requesttype")
                                        oNode = New XElement("r")
                                        ' Code "89". Example: the first rule with no requesttype
                                        ' and a requesttypedescription sends path
                                        ' "engagementrequestprocessingrule.requesttype", index
                                        ' "1".
                                        setElement(oNode, oXMLWorkNodeDescription, "89", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                                ' Code "90" follows, from requestbillingtypedescription, under the
                                ' same blank-or-absent rule.
                                oXMLWorkNode = oEngagementRequestProcessingRule.Element("requestbillingtype")
                                oXMLWorkNodeDescription = oEngagementRequestProcessingRule.Element("requestbillingtypedescription")
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        sXPath = String.Concat(sParentName, "requestbillingtype")
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNodeDescription, "90", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                            End If
                        End If
                    Next


                End If

                '==================================================
                'EngagementRequestSla Children
                '===================================================
                sParentName = "engagementrequestsla."
                nNewIdX = 0
                ' When the container is absent the section is skipped.
                If oEngagementNode.Element("engagementrequestslas") IsNot Nothing Then

                    ' Every element child of the SLA container is counted here, unlike the rules
                    ' container, which filters by name.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementrequestslas").Elements()
                        ' Every element child counts toward the index here.
                        Dim oEngagementRequestSLANode As XElement = oTemp
                        If oEngagementRequestSLANode IsNot Nothing AndAlso oEngagementRequestSLANode.NodeType = XmlNodeType.Element Then
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementRequestSLANode, "action", "9")
                            SetXMLNode(oEngagementRequestSLANode, "index", nNewIdX)
                            If Not oEngagementRequestSLANode.Element("action").Value.Equals("9") Then

                                ' Code "59"; no key suffix.
                                oXMLWorkNode = oEngagementRequestSLANode.Element("priority")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "59", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "60" with the product key, the same key used for engagement
                                ' products.
                                oXMLWorkNode = oEngagementRequestSLANode.Element("product")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("product") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("product").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "60", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "61" with the engagement key.
                                oXMLWorkNode = oEngagementRequestSLANode.Element("engagement")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "61", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' SLAs pair requesttype with requesttypename, and timezone with
                                ' timezonename, rather than with description elements.
                                oXMLWorkNode = oEngagementRequestSLANode.Element("requesttype")
                                ' Example: an SLA with a blank requesttype and a requesttypename
                                ' sends code "91" with path "engagementrequestsla.requesttype"; a
                                ' filled requesttype sends nothing for it.
                                Dim oXMLWorkNodeDescription As XElement = oEngagementRequestSLANode.Element("requesttypename")
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        sXPath = String.Concat(sParentName, "requesttype")
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNodeDescription, "91", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                                ' Code "92" follows, passing timezonename when timezone is absent
                                ' or blank.
                                oXMLWorkNode = oEngagementRequestSLANode.Element("timezone")
                                oXMLWorkNodeDescription = oEngagementRequestSLANode.Element("timezonename")
                                If oXMLWorkNode Is Nothing OrElse oXMLWorkNode.Value.ToString.Trim = String.Empty Then
                                    If oXMLWorkNodeDescription IsNot Nothing Then
                                        sXPath = String.Concat(sParentName, "timezone")
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNodeDescription, "92", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                    End If
                                End If

                            End If
                        End If
                    Next


                End If


                '==================================================
                'EngagementSplitBillingRule Children
                '===================================================
                sParentName = "engagementsplitbillingrule."
                ' The same counter covers the mainengagement entry, which is sent with index "0",
                ' and the numbered rules after it.
                nNewIdX = 0
                ' When the container is absent, neither mainengagement nor any rule is processed.
                If oEngagementNode.Element("engagementsplitbillingrules") IsNot Nothing Then

                    ' The mainengagement element is looked up by name and sent once, with the
                    ' engagement key suffix.
                    If oEngagementNode.Element("engagementsplitbillingrules").Element("mainengagement") IsNot Nothing Then
                        ' Taken by name from the container and sent without any action test.
                        Dim oEngagementSplitBillingRuleNode As XElement = oEngagementNode.Element("engagementsplitbillingrules").Element("mainengagement")
                        If oEngagementSplitBillingRuleNode IsNot Nothing AndAlso oEngagementSplitBillingRuleNode.NodeType = XmlNodeType.Element Then
                            sXPath = String.Concat(sParentName, oEngagementSplitBillingRuleNode.Name.ToString)
                            sId = String.Empty
                            If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                            End If
                            If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                            oNode = New XElement("r")
                            ' Code "64", index "0".
                            setElement(oNode, oEngagementSplitBillingRuleNode, "64", sXPath, nNewIdX.ToString)
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Only engagementsplitbillingrule elements are numbered, so mainengagement
                    ' does not shift the indexes.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementsplitbillingrules").Elements("engagementsplitbillingrule")
                        Dim oEngagementSplitBillingRule As XElement = oTemp
                        If oEngagementSplitBillingRule IsNot Nothing AndAlso oEngagementSplitBillingRule.NodeType = XmlNodeType.Element Then
                            ' The first engagementsplitbillingrule gets 1.
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementSplitBillingRule, "action", "9")
                            SetXMLNode(oEngagementSplitBillingRule, "index", nNewIdX)
                            If Not oEngagementSplitBillingRule.Element("action").Value.Equals("9") Then

                                ' The customer reference uses the customer key and the maincontact
                                ' reference uses the contact key, in this section and in all three
                                ' override sections below.
                                oXMLWorkNode = oEngagementSplitBillingRule.Element("customer")
                                ' Code "62" with the customer key. Example: key "U" gives
                                ' "engagementsplitbillingrule.customer.U".
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "62", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "63" with the contact key.
                                oXMLWorkNode = oEngagementSplitBillingRule.Element("maincontact")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "63", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        End If
                    Next
                End If

                '==================================
                'EngagementRevRec Children
                '==================================
                sParentName = "engagementrevrec."
                ' Revrec has no list, so the counter stays 0 and crgltime and drgltime carry "0".
                nNewIdX = 0
                ' Revrec is a single node, not a list, so it carries no index of its own.
                Dim oEngagementRevRecNode As XElement = oEngagementNode.Element("engagementrevrec")
                ' When revrec is absent, SetXMLNode is not called on it and nothing is sent.
                If oEngagementRevRecNode IsNot Nothing Then
                    ' SetXMLNode is applied before the action read below. A revrec node that still
                    ' lacks action at that point makes the read throw, and the method then returns
                    ' Nothing.
                    SetXMLNode(oEngagementRevRecNode, "action", "9")
                    ' Only a revrec passing this test sends its engagement, crgltime and drgltime.
                    If Not oEngagementRevRecNode.Element("action").Value.Equals("9") Then
                        oXMLWorkNode = oEngagementRevRecNode.Element("engagement")
                        ' Presence is tested first; the path and key are computed before the
                        ' NodeType test.
                        If oXMLWorkNode IsNot Nothing Then
                            sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                            sId = String.Empty
                            If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                            End If
                            If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                            If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                oNode = New XElement("r")
                                ' The engagement reference passes an empty index here.
                                setElement(oNode, oXMLWorkNode, "65", sXPath, "")
                                If oNode.HasAttributes Then oXMLNode.Add(oNode)
                            End If
                        End If

                        ' Code "93"; no key suffix.
                        oXMLWorkNode = oEngagementRevRecNode.Element("crgltime")
                        If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                            oNode = New XElement("r")
                            ' Crgltime and drgltime pass "0" because nNewIdX stays 0, while the
                            ' engagement reference above passes an empty index. Unlike products,
                            ' they are sent directly and not through a description.
                            setElement(oNode, oXMLWorkNode, "93", sXPath, nNewIdX.ToString)
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If

                        ' Code "94"; no key suffix.
                        oXMLWorkNode = oEngagementRevRecNode.Element("drgltime")
                        If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                            sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                            oNode = New XElement("r")
                            setElement(oNode, oXMLWorkNode, "94", sXPath, nNewIdX.ToString)
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If

                    End If
                End If

                '===================================================================
                'EngagementFixedFeeSplitBillOverride Children
                '===================================================================
                sParentName = "engagementfixedfeesplitbilloverride."
                ' The counter starts at 0, so mainengagement below is sent with index "0" and the
                ' first override gets 1.
                nNewIdX = 0
                ' When the container is absent, neither mainengagement nor any override is
                ' processed.
                If oEngagementNode.Element("engagementfixedfeesplitbilloverrides") IsNot Nothing Then

                    ' The mainengagement here is independent of the one in the split billing
                    ' rules; each container is read separately.
                    If oEngagementNode.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement") IsNot Nothing Then
                        Dim oEngagementFixedFeeSplitBillOverrideNode As XElement = oEngagementNode.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement")
                        If oEngagementFixedFeeSplitBillOverrideNode IsNot Nothing AndAlso oEngagementFixedFeeSplitBillOverrideNode.NodeType = XmlNodeType.Element Then
                            sXPath = String.Concat(sParentName, oEngagementFixedFeeSplitBillOverrideNode.Name.ToString)
                            sId = String.Empty
                            If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                            End If
                            If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                            oNode = New XElement("r")
                            ' Code "105", index "0".
                            setElement(oNode, oEngagementFixedFeeSplitBillOverrideNode, "105", sXPath, nNewIdX.ToString)
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Only engagementfixedfeesplitbilloverride elements are numbered.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementfixedfeesplitbilloverrides").Elements("engagementfixedfeesplitbilloverride")
                        Dim oEngagementFixedFeeSplitBillOverride As XElement = oTemp
                        If oEngagementFixedFeeSplitBillOverride IsNot Nothing AndAlso oEngagementFixedFeeSplitBillOverride.NodeType = XmlNodeType.Element Then
                            ' The first engagementfixedfeesplitbilloverride gets 1.
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementFixedFeeSplitBillOverride, "action", "9")
                            SetXMLNode(oEngagementFixedFeeSplitBillOverride, "index", nNewIdX)
                            If Not oEngagementFixedFeeSplitBillOverride.Element("action").Value.Equals("9") Then

                                ' Code "106" with the customer key.
                                oXMLWorkNode = oEngagementFixedFeeSplitBillOverride.Element("customer")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "106", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' The engagementfixedfee reference takes no key suffix.
                                oXMLWorkNode = oEngagementFixedFeeSplitBillOverride.Element("engagementfixedfee")
                                ' When present, it yields a "107" row and then gains an empty id
                                ' if it had none. When absent, no row is sent and a placeholder is
                                ' added.
                                If oXMLWorkNode IsNot Nothing Then
                                    If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                        oNode = New XElement("r")
                                        ' Code "107" with the override's index.
                                        setElement(oNode, oXMLWorkNode, "107", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                        ' After the reference is built, the override always ends
                                        ' up with an engagementfixedfee/id element, which is empty
                                        ' if none was sent.
                                        If oEngagementFixedFeeSplitBillOverride.Element("engagementfixedfee").Element("id") Is Nothing Then
                                            ' Added to the existing engagementfixedfee element,
                                            ' not to the override itself.
                                            Dim oEmpty As New XElement("id")
                                            oEmpty.Value = String.Empty
                                            oEngagementFixedFeeSplitBillOverride.Element("engagementfixedfee").Add(oEmpty)
                                            oEmpty = Nothing
                                        End If
                                    End If
                                Else
                                    ' When engagementfixedfee is absent, a placeholder with an
                                    ' empty id is added inside the current override and no
                                    ' reference is sent.
                                    oNode = New XElement("engagementfixedfee")
                                    ' The placeholder's only child is this empty id.
                                    Dim oEmpty As New XElement("id")
                                    oEmpty.Value = String.Empty
                                    oNode.Add(oEmpty)
                                    oEngagementFixedFeeSplitBillOverride.Add(oNode)
                                    oEmpty = Nothing
                                End If

                                ' Code "111" with the contact key. Codes "108" to "110" belong to
                                ' the product override section below.
                                oXMLWorkNode = oEngagementFixedFeeSplitBillOverride.Element("maincontact")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "111", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        End If
                    Next
                End If

                '===================================================================
                'EngagementProductSplitBillOverride Children
                '===================================================================
                sParentName = "engagementproductsplitbilloverride."
                ' Product overrides keep their own count; mainengagement is sent with index "0".
                nNewIdX = 0
                ' When the container is absent, the section is skipped.
                If oEngagementNode.Element("engagementproductsplitbilloverrides") IsNot Nothing Then

                    If oEngagementNode.Element("engagementproductsplitbilloverrides").Element("mainengagement") IsNot Nothing Then
                        Dim oEngagementProductSplitBillOverrideNode As XElement = oEngagementNode.Element("engagementproductsplitbilloverrides").Element("mainengagement")
                        If oEngagementProductSplitBillOverrideNode IsNot Nothing AndAlso oEngagementProductSplitBillOverrideNode.NodeType = XmlNodeType.Element Then
                            sXPath = String.Concat(sParentName, oEngagementProductSplitBillOverrideNode.Name.ToString)
                            sId = String.Empty
                            If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                            End If
                            If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                            oNode = New XElement("r")
                            ' Code "108", index "0".
                            setElement(oNode, oEngagementProductSplitBillOverrideNode, "108", sXPath, nNewIdX.ToString)
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Only engagementproductsplitbilloverride elements are numbered, the first one
                    ' getting 1.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementproductsplitbilloverrides").Elements("engagementproductsplitbilloverride")
                        Dim oEngagementProductSplitBillOverride As XElement = oTemp
                        If oEngagementProductSplitBillOverride IsNot Nothing AndAlso oEngagementProductSplitBillOverride.NodeType = XmlNodeType.Element Then
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementProductSplitBillOverride, "action", "9")
                            SetXMLNode(oEngagementProductSplitBillOverride, "index", nNewIdX)
                            If Not oEngagementProductSplitBillOverride.Element("action").Value.Equals("9") Then

                                ' Code "109" with the customer key.
                                oXMLWorkNode = oEngagementProductSplitBillOverride.Element("customer")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "109", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' The engagementproduct reference takes its suffix from the
                                ' pkfields product key, not from an engagementproduct key.
                                oXMLWorkNode = oEngagementProductSplitBillOverride.Element("engagementproduct")
                                ' Example: product key "P" gives
                                ' "engagementproductsplitbilloverride.engagementproduct.P". No
                                ' placeholder is added when this element is absent.
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("product") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("product").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "110", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Code "112" with the contact key.
                                oXMLWorkNode = oEngagementProductSplitBillOverride.Element("maincontact")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "112", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                            End If
                        End If
                    Next
                End If

                '======================================================================
                'EngagementFixedFeeItemSplitBillOverride Children
                '======================================================================
                sParentName = "engagementfixedfeeitemsplitbilloverride."
                ' Fixed fee item overrides keep their own count; mainengagement is sent with index
                ' "0".
                nNewIdX = 0
                ' When the container is absent, the section is skipped.
                If oEngagementNode.Element("engagementfixedfeeitemsplitbilloverrides") IsNot Nothing Then

                    If oEngagementNode.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement") IsNot Nothing Then
                        Dim oEngagementFixedFeeItemSplitBillOverrideNode As XElement = oEngagementNode.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement")
                        If oEngagementFixedFeeItemSplitBillOverrideNode IsNot Nothing AndAlso oEngagementFixedFeeItemSplitBillOverrideNode.NodeType = XmlNodeType.Element Then
                            sXPath = String.Concat(sParentName, oEngagementFixedFeeItemSplitBillOverrideNode.Name.ToString)
                            sId = String.Empty
                            If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                            End If
                            If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                            oNode = New XElement("r")
                            ' Code "113", index "0".
                            setElement(oNode, oEngagementFixedFeeItemSplitBillOverrideNode, "113", sXPath, nNewIdX.ToString)
                            If oNode.HasAttributes Then oXMLNode.Add(oNode)
                        End If
                    End If

                    ' Only engagementfixedfeeitemsplitbilloverride elements are numbered.
                    For Each oTemp In From oTempNode In oEngagementNode.Element("engagementfixedfeeitemsplitbilloverrides").Elements("engagementfixedfeeitemsplitbilloverride")
                        Dim oEngagementFixedFeeItemSplitBillOverride As XElement = oTemp
                        If oEngagementFixedFeeItemSplitBillOverride IsNot Nothing AndAlso oEngagementFixedFeeItemSplitBillOverride.NodeType = XmlNodeType.Element Then
                            nNewIdX = nNewIdX + 1
                            SetXMLNode(oEngagementFixedFeeItemSplitBillOverride, "action", "9")
                            SetXMLNode(oEngagementFixedFeeItemSplitBillOverride, "index", nNewIdX)
                            If Not oEngagementFixedFeeItemSplitBillOverride.Element("action").Value.Equals("9") Then

                                ' Code "114" with the customer key.
                                oXMLWorkNode = oEngagementFixedFeeItemSplitBillOverride.Element("customer")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("customer").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "114", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' The same empty-id placeholder rule applies here for
                                ' engagementfixedfee as for fixed fee overrides.
                                oXMLWorkNode = oEngagementFixedFeeItemSplitBillOverride.Element("engagementfixedfee")
                                ' Code "115" when present; the same placeholder steps follow as
                                ' for fixed fee overrides.
                                If oXMLWorkNode IsNot Nothing Then
                                    If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNode, "115", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                        ' The empty id is added only when engagementfixedfee has
                                        ' no id child yet.
                                        If oEngagementFixedFeeItemSplitBillOverride.Element("engagementfixedfee").Element("id") Is Nothing Then
                                            Dim oEmpty As New XElement("id")
                                            oEmpty.Value = String.Empty
                                            oEngagementFixedFeeItemSplitBillOverride.Element("engagementfixedfee").Add(oEmpty)
                                            oEmpty = Nothing
                                        End If
                                    End If
                                Else
                                    ' A new engagementfixedfee holding an empty id is added to the
                                    ' current override.
                                    oNode = New XElement("engagementfixedfee")
                                    Dim oEmpty As New XElement("id")
                                    oEmpty.Value = String.Empty
                                    oNode.Add(oEmpty)
                                    oEngagementFixedFeeItemSplitBillOverride.Add(oNode)
                                    oEmpty = Nothing
                                End If

                                ' Code "116" with the contact key.
                                oXMLWorkNode = oEngagementFixedFeeItemSplitBillOverride.Element("maincontact")
                                If oXMLWorkNode IsNot Nothing AndAlso oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                    sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                    sId = String.Empty
                                    If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact") IsNot Nothing Then
                                        sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("contact").Value
                                    End If
                                    If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                                    oNode = New XElement("r")
                                    setElement(oNode, oXMLWorkNode, "116", sXPath, nNewIdX.ToString)
                                    If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                End If

                                ' Parentfixedfee gets the same treatment as in fixed fee items: a
                                ' reference when present, and an empty id placeholder either way.
                                oXMLWorkNode = oEngagementFixedFeeItemSplitBillOverride.Element("parentfixedfee")
                                ' Code "117" when present. This override can therefore gain
                                ' placeholders for both engagementfixedfee and parentfixedfee.
                                If oXMLWorkNode IsNot Nothing Then
                                    If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                        sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                                        oNode = New XElement("r")
                                        setElement(oNode, oXMLWorkNode, "117", sXPath, nNewIdX.ToString)
                                        If oNode.HasAttributes Then oXMLNode.Add(oNode)
                                        ' The empty id is added only when parentfixedfee has no id
                                        ' child yet.
                                        If oEngagementFixedFeeItemSplitBillOverride.Element("parentfixedfee").Element("id") Is Nothing Then
                                            Dim oEmpty As New XElement("id")
                                            oEmpty.Value = String.Empty
                                            oEngagementFixedFeeItemSplitBillOverride.Element("parentfixedfee").Add(oEmpty)
                                            oEmpty = Nothing
                                        End If
                                    End If
                                Else
                                    ' A new parentfixedfee holding an empty id is added to the
                                    ' current override.
                                    oNode = New XElement("parentfixedfee")
                                    Dim oEmpty As New XElement("id")
                                    oEmpty.Value = String.Empty
                                    oNode.Add(oEmpty)
                                    oEngagementFixedFeeItemSplitBillOverride.Add(oNode)
                                    oEmpty = Nothing
                                End If

                            End If
                        End If
                    Next

                End If

                '===================================================================
                'EngagementWorkCode Children
                '===================================================================
                sParentName = "engagementworkcode."
                ' The counter is not used in this section; every work code reference passes an
                ' empty index.
                nNewIdX = 0
                ' The work code node is single, like revrec, and its references pass an empty
                ' index.
                Dim oEngagementWorkCodeNode As XElement = oEngagementNode.Element("engagementworkcode")
                ' When engagementworkcode is absent, nothing in this section runs.
                If oEngagementWorkCodeNode IsNot Nothing Then
                    SetXMLNode(oEngagementWorkCodeNode, "action", "9")
                    ' Only a work code node passing this test sends its references.
                    If Not oEngagementWorkCodeNode.Element("action").Value.Equals("9") Then

                        ' Code "66"; no key suffix.
                        oXMLWorkNode = oEngagementWorkCodeNode.Element("defaultworkcodecategory")
                        If oXMLWorkNode IsNot Nothing Then
                            sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                            If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                oNode = New XElement("r")
                                setElement(oNode, oXMLWorkNode, "66", sXPath, "")
                                If oNode.HasAttributes Then oXMLNode.Add(oNode)
                            End If
                        End If

                        ' Code "67"; no key suffix.
                        oXMLWorkNode = oEngagementWorkCodeNode.Element("defaultworkcode")
                        If oXMLWorkNode IsNot Nothing Then
                            sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                            If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                oNode = New XElement("r")
                                setElement(oNode, oXMLWorkNode, "67", sXPath, "")
                                If oNode.HasAttributes Then oXMLNode.Add(oNode)
                            End If
                        End If

                        ' Only the engagement reference here gets a key suffix; the default work
                        ' code category and default work code get none.
                        oXMLWorkNode = oEngagementWorkCodeNode.Element("engagement")
                        ' Code "68" with the engagement key.
                        If oXMLWorkNode IsNot Nothing Then
                            sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                            sId = String.Empty
                            If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                            End If
                            If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                            If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                oNode = New XElement("r")
                                setElement(oNode, oXMLWorkNode, "68", sXPath, "")
                                If oNode.HasAttributes Then oXMLNode.Add(oNode)
                            End If
                        End If

                    End If
                End If


                '===================================================================
                'EngagementWorkLocation Children
                '===================================================================

                sParentName = "engagementworklocation."
                ' As for work code, the counter is not used and indexes are empty.
                nNewIdX = 0
                ' The work location node is single, and its references pass an empty index.
                Dim oEngagementWorkLocationNode As XElement = oEngagementNode.Element("engagementworklocation")
                ' When engagementworklocation is absent, nothing in this section runs.
                If oEngagementWorkLocationNode IsNot Nothing Then
                    SetXMLNode(oEngagementWorkLocationNode, "action", "9")
                    ' Only a work location node passing this test sends its references.
                    If Not oEngagementWorkLocationNode.Element("action").Value.Equals("9") Then

                        ' Code "69"; no key suffix.
                        oXMLWorkNode = oEngagementWorkLocationNode.Element("defaultworklocationgroup")
                        If oXMLWorkNode IsNot Nothing Then
                            sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                            If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                oNode = New XElement("r")
                                setElement(oNode, oXMLWorkNode, "69", sXPath, "")
                                If oNode.HasAttributes Then oXMLNode.Add(oNode)
                            End If
                        End If

                        ' Code "70"; no key suffix.
                        oXMLWorkNode = oEngagementWorkLocationNode.Element("defaultworklocation")
                        If oXMLWorkNode IsNot Nothing Then
                            sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                            If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                oNode = New XElement("r")
                                setElement(oNode, oXMLWorkNode, "70", sXPath, "")
                                If oNode.HasAttributes Then oXMLNode.Add(oNode)
                            End If
                        End If

                        ' Only the engagement reference gets a key suffix; the default work
                        ' location group and default work location get none.
                        oXMLWorkNode = oEngagementWorkLocationNode.Element("engagement")
                        ' Code "71" with the engagement key, the last reference collected.
                        If oXMLWorkNode IsNot Nothing Then
                            sXPath = String.Concat(sParentName, oXMLWorkNode.Name.ToString)
                            sId = String.Empty
                            If oEngagementNode.Element("additionalinfo") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement") IsNot Nothing Then
                                sId = oEngagementNode.Element("additionalinfo").Element("pkfields").Element("engagement").Value
                            End If
                            If Not sId = "" Then sXPath = String.Concat(sXPath, ".", sId)
                            If oXMLWorkNode.NodeType = XmlNodeType.Element Then
                                oNode = New XElement("r")
                                setElement(oNode, oXMLWorkNode, "71", sXPath, "")
                                If oNode.HasAttributes Then oXMLNode.Add(oNode)
                            End If

                        End If

                    End If
                End If

            End If

            ' The procedure is called only when at least one <r> was added. An engagement with
            ' nothing to resolve returns Nothing without a database call, the same value an error
            ' produces.
            If oXMLNode.HasElements Then
                ' The lookup is created only when there is something to send, so an empty <root>
                ' costs no object or call.
                oLookup = New ApiLookup()
                ' The lookup shares this object's connection, so it runs on that connection rather
                ' than opening its own.
                oLookup.CPConnection = mCPCon
                ' Two parameters are always added below; a third is added only when EngagementId
                ' has a value.
                oReferenceIdList = New ArrayList
                ' The whole <root> goes as one string parameter. XElement.ToString includes
                ' indentation whitespace between the <r> elements.
                oReferenceIdList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@XMLString", DbType.String, oXMLNode.ToString))
                ' The current user's id is sent with every call.
                oReferenceIdList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.String, mCPCon.AlbezoUserId))
                ' When EngagementId is Nothing or empty, the parameter is left out entirely rather
                ' than sent empty.
                If EngagementId IsNot Nothing AndAlso EngagementId.Length > 0 Then
                    ' Example: an EngagementId of "" sends just @XMLString and @ResourceId.
                    oReferenceIdList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@EngagementId", DbType.String, EngagementId))
                End If
                'Pass the xml string to the sp to get the ids
                dReturnDataSet = oLookup.executeDataSet("API_GetIdsForEngagement", oReferenceIdList, CommandType.StoredProcedure)

            End If

        Catch ex As Exception
            ' Exceptions are not rethrown. They are recorded in sError, and the method returns
            ' whatever dReturnDataSet held, which is Nothing unless executeDataSet had already
            ' returned.
            sError.CopyError(ex, True)
        Finally
            ' This copies into the shared mCPEx before sError is disposed below; reversing the
            ' order loses the error. It runs on success too, so logs are written on every call.
            mCPEx.CopyError(sError, False)
            mCPEx.WriteLogs(False)
            ' sError is disposed on every path, always after its contents have been copied.
            sError.Dispose()
            ' Only the local reference is dropped; the connection the lookup used is mCPCon, which
            ' stays with this object.
            If Not oLookup Is Nothing Then oLookup = Nothing
        End Try
        ' The return is Nothing for a Nothing node, when no reference was built, or on any error;
        ' otherwise it is the procedure's result.
        Return dReturnDataSet
    End Function
#End Region
    '------------------------------------------------------------------------------
End Class
