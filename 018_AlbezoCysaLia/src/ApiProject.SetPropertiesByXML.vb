' Loads project XML into this ApiProject and prepares the lookups that turn named references into
' internal ids. SetPropertiesByXML and SetPropertiesByXML2 lay the XML over the entity and read
' its udf, iUpdate and BypassMetadataCheck sections, then hand the same string to
' SetPropertiesByXMLForProjectSB, which rebuilds the split-bill override list. GetInternalIds uses
' SetElement to gather each reference given by name or user-defined id into one request for the
' API_GetIdsForProject procedure, and the DataSet it returns has the tagname/id rows that
' SetInternalIds writes back onto the reference properties. Most methods that can fail record
' errors on a clone of mCPEx and copy the clone back into mCPEx.
Imports System.Runtime.InteropServices
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.Project
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlTypes
Imports System.Linq
Imports System.Data
Imports System.Xml.Linq

Partial Public Class ApiProject
    Inherits APIEntityBase
    Implements IProjectBase, IProjectWorkCodeLocation

#Region "Private Functions"
    ''' <summary>
    ''' Finds the split-bill rule of the engagement whose customer matches the override's customer
    ''' and copies that rule's SplitEngagementId onto the override; with no match the override keeps
    ''' its current value.
    ''' </summary>
    Private Sub SetSplitEngagementId(ByVal sEngagementId As Guid, ByRef oProSplitBilling As ProjectSplitBillOverrideEntity)
        Dim SplitRules As EngagementSplitBillingRuleNameValueList
        Dim sCustomerId As String = String.Empty
        ' Set the splitengagementid (if one exists)
        If Not (sEngagementId.ToString = Guid.Empty.ToString) Then
            SplitRules = EngagementSplitBillingRuleNameValueList.GetSplitBillingRulesList(sEngagementId)
            For Each sb As Csla.NameValueListBase(Of Guid, EngagementSplitBillingRuleNameValueList.Result).NameValuePair In SplitRules
                sCustomerId = sb.Value.CustomerId.ToString()
                ' Both ids pass through COMUtility.ValidatedId and are compared
                ' case-insensitively; the first matching rule wins and later rules are not read.
                If (String.Compare(COMUtility.ValidatedId(oProSplitBilling.CustomerId.Id.ToString, False, False), COMUtility.ValidatedId(sCustomerId, False, False), True) = 0) Then
                    oProSplitBilling.SplitEngagementId = sb.Value.SplitEngagementId
                    Exit Sub ' exit the loop if record found
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Keeps in mList only the overrides whose SplitEngagementId is in EntityList; an empty
    ''' EntityList clears mList.
    ''' </summary>
    Private Sub RemoveProSplitBillings(ByVal EntityList As Csla.Core.MobileList(Of System.Guid), ByRef mList As ProjectSplitBillOverrideEntityList)
        Dim iCount As Short = 0
        iCount = CShort(mList.Count)
        ' Walks from the last index down so a removal never shifts an item still to be visited;
        ' with 3 items and EntityList {A}, indices 2, 1 and 0 are checked in that order and every
        ' item not tied to A is removed.
        While iCount >= 1
            If EntityList.Count > 0 Then
                If Not EntityList.Contains(mList(iCount - 1).SplitEngagementId) Then
                    mList.RemoveAt(iCount - 1)
                End If
            Else 'Remove All Items if empty list
                mList.RemoveAt(iCount - 1)
            End If
            iCount -= 1
        End While
    End Sub

    ''' <summary>
    ''' Returns the split engagement id for one override element and makes sure the element carries
    ''' a splitengagementid child holding it. A value already in the XML is returned as is; when it
    ''' is empty, the id is looked up from the project id and customer/id and written into the
    ''' element.
    ''' </summary>
    Private Function GetSubItemId(ByRef oXmlNode As System.Xml.Linq.XElement, ByVal sProjectId As String) As String
        Dim thisStackFrame As New System.Diagnostics.StackFrame
        Dim Ex As ApiException = mCPEx.Clone
        Dim sSplitEngagementId As String = String.Empty
        Dim sAction As String = String.Empty

        Try
            Ex.SetSource(thisStackFrame)
            thisStackFrame = Nothing

            Ex.SetLogs(CPLogLevelType.Trace, oXmlNode, "oXmlNode: ")
            If Not oXmlNode.Element("action") Is Nothing Then
                'Only a subtask
                sAction = oXmlNode.Element("action").Value.ToLower()
            End If

            ' Adds an empty splitengagementid child when there is none, so the write-back further
            ' down always finds the element.
            If oXmlNode.Element("splitengagementid") Is Nothing Then
                Dim oXmlElement As XElement = New XElement("splitengagementid")
                oXmlNode.Add(oXmlElement)
            Else
                sSplitEngagementId = oXmlNode.Element("splitengagementid").Value
            End If

            ' An id already present in the XML is kept; only a missing or empty one triggers a
            ' lookup.
            If sSplitEngagementId = String.Empty Then
                Dim oSubItem As ApiProjectSplitBillOverride
                Dim sCombination As String = String.Empty
                Dim customerId As String = String.Empty

                oSubItem = New ApiProjectSplitBillOverride
                ' Both sides of And are evaluated, and the lookup happens only when this project
                ' has an id and the two IsValidId results are equal.
                If Me.ProjectId <> String.Empty _
                        And COMUtility.IsValidId(sProjectId, False) = COMUtility.IsValidId(Me.ProjectId, False) Then

                    If Not oXmlNode.Element("customer") Is Nothing _
                            AndAlso Not oXmlNode.Element("customer").Element("id") Is Nothing Then
                        customerId = oXmlNode.Element("customer").Element("id").Value
                    End If

                    oSubItem.CPConnection = Me.mCPCon
                    ' The lookup needs both a customer id and a project id; if either is empty,
                    ' sSplitEngagementId stays empty and the empty value is still written into the
                    ' element below.
                    If customerId.Length > 0 And sProjectId.Length > 0 Then
                        sSplitEngagementId = oSubItem.getSplitEngagementId(sProjectId, customerId)
                    End If
                    oXmlNode.Element("splitengagementid").Value = sSplitEngagementId
                End If
                oSubItem = Nothing
            End If
        Catch ex1 As Exception
            ' A failure is recorded on the clone rather than rethrown; the method then returns
            ' whatever id it had reached, possibly empty.
            Ex.CopyError(ex1, False)
        Finally
            ' Runs on success and failure alike, so the clone's state and logs always reach mCPEx.
            mCPEx.CopyError(Ex, False)
            mCPEx.WriteLogs(False)

            Ex = Nothing
        End Try

        Return sSplitEngagementId
    End Function

    ''' <summary>
    ''' Rebuilds _ProjectSplitBillOverrides from the projectsplitbilloverrides element directly
    ''' under the top element of sXML. lReturn is never assigned after its start value, so the
    ''' method returns -7 on every path, and both callers in this document ignore the result.
    ''' </summary>
    Friend Function SetPropertiesByXMLForProjectSB(ByVal sXML As String) As Integer
        Dim Ex As ApiException = mCPEx.Clone
        Ex.SetSource(New System.Diagnostics.StackFrame)
        Dim lReturn As Integer = -7
        Dim sSubXml As String = String.Empty
        Dim sAction As String = String.Empty

        Try
            ' Strips a <root> wrapper when "/root" appears after the first character, so the
            ' project element itself becomes the parsed root and projectsplitbilloverrides is
            ' looked up among its children.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If
            ' If the text left after stripping is not a single well-formed element, Parse throws
            ' and the catch below records it, leaving the list as it was.
            Dim xml As XElement = XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' Three outcomes: no element sets the list to Nothing and turns off
            ' _bUpdateSplitBillOverrides; an element with no children sets the list to Nothing but
            ' leaves the flag alone; an element with children builds a new list.
            If Not xml.Element("projectsplitbilloverrides") Is Nothing Then
                If xml.Element("projectsplitbilloverrides").HasElements Then
                    Dim oSplitBillOverrides As List(Of ApiProjectSplitBillOverride) = New List(Of ApiProjectSplitBillOverride)
                    Dim oItemCollection = From newItem In xml.Element("projectsplitbilloverrides").Elements("projectsplitbilloverride")
                                    Select newItem
                    'When Element is Empty, don't do anything.
                    For Each ee As XElement In oItemCollection
                        ' Override elements without child elements are skipped, so a list whose
                        ' overrides are all empty ends up as an empty list rather than Nothing.
                        If ee.HasElements Then
                            Dim newItem As ApiProjectSplitBillOverride = New ApiProjectSplitBillOverride
                            newItem.CPConnection = Me.mCPCon
                            ' Each override parses its own XML fragment against this project's id
                            ' and uses this object's connection.
                            newItem.SetPropertiesByXML(ee.ToString(), Me.ProjectId, False)
                            If Not newItem Is Nothing Then
                                oSplitBillOverrides.Add(newItem)
                            End If
                            newItem = Nothing
                        End If
                    Next
                    ' The new list replaces the previous one entirely; overrides from earlier
                    ' loads are not merged.
                    _ProjectSplitBillOverrides = oSplitBillOverrides
                    oSplitBillOverrides = Nothing
                    oItemCollection = Nothing
                Else
                    _ProjectSplitBillOverrides = Nothing
                End If
            Else
                _ProjectSplitBillOverrides = Nothing
                _bUpdateSplitBillOverrides = False
            End If
        Catch ex1 As Exception
            Ex.CopyError(ex1, True)
        End Try

        ' The clone is copied into mCPEx and logged only when it holds an error or a warning, and
        ' is disposed either way.
        If Ex.HasError Or Ex.Warnings.Count > 0 Then
            mCPEx.CopyError(Ex, False)
            Ex.WriteLogs(False)
        End If
        Ex.Dispose()

        Return lReturn
    End Function

    ''' <summary>
    ''' Loads the first element named exactly "Project" into this object, reads the udf, iUpdate and
    ''' BypassMetadataCheck sections and, for an Update, reloads the split-bill overrides. Returns
    ''' -7 for empty or unparsable XML or a missing or childless Project element, -15 when some
    ''' section is missing, else 0.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String) As Integer
        Dim Ex As ApiException = mCPEx.Clone
        Ex.SetSource(New System.Diagnostics.StackFrame)

        Dim lReturn As Integer = -7
        Dim iFound As Integer = 0

        Try

            'If no passed in XML, no need to load the empty string 
            If sXML.Length > 0 Then

                Dim xmldoc As New XmlDocument
                xmldoc.LoadXml(sXML)

                ' XPath names are case-sensitive, so a lower-case project element is not found
                ' here and the method returns -7; SetPropertiesByXML2 reads the document element
                ' instead.
                Dim xmlNode As XmlNode = xmldoc.SelectSingleNode("//Project")
                ' Exit Try skips the rest of the block with lReturn still -7.
                If xmlNode Is Nothing OrElse Not (xmlNode.HasChildNodes) Then Exit Try
                xmlNodeToEntity(xmlNode, False)

                'default
                mAction = CPObjectAction.NA
                ' mAction and the UDF XML are reset before the loop, so a document without iUpdate
                ' or udf leaves NA and an empty string, not values from an earlier load.
                _sxmlUDF = String.Empty

                Dim iIndex As Integer, iCnt As Integer = 0

                ' Each section adds its own weight to iCnt (iUpdate 1, udf 10, BypassMetadataCheck
                ' 100), so the sum says which were found; all three give 111.
                For iIndex = 0 To xmlNode.ChildNodes.Count - 1
                    If xmlNode.ChildNodes(iIndex).Name = "udf" Then
                        _sxmlUDF = ApiUDF.SetUDFByXMLNode(xmlNode.ChildNodes(iIndex), "Project", Me.ProjectId, String.Empty, String.Empty, True)
                        ' A udf section whose processing yields an empty string adds nothing and
                        ' is reported as missing.
                        If _sxmlUDF.Length > 0 Then
                            iCnt += 10
                        End If
                    End If

                    If xmlNode.ChildNodes(iIndex).Name = "iUpdate" Then
                        ' "1", "2" and "3" map to Create, Update and Delete; any other text,
                        ' including an empty one, gives NA.
                        Select Case xmlNode.ChildNodes(iIndex).InnerText
                            Case "1"
                                mAction = CPObjectAction.Create
                            Case "2"
                                mAction = CPObjectAction.Update
                            Case "3"
                                mAction = CPObjectAction.Delete
                            Case Else
                                mAction = CPObjectAction.NA
                        End Select
                        Ex.SetLogs(CPLogLevelType.Debug, CByte(mAction), "Action for the project:")
                        iCnt += 1
                    End If

                    If xmlNode.ChildNodes(iIndex).Name = "BypassMetadataCheck" Then
                        ' Only "1" and "2" change BypassMetadataCheck; any other text keeps the
                        ' value it already had.
                        Select Case xmlNode.ChildNodes(iIndex).InnerText
                            Case "1"
                                BypassMetadataCheck = CPMetadataCheck.Yes
                            Case "2"
                                BypassMetadataCheck = CPMetadataCheck.No
                        End Select
                        Ex.SetLogs(CPLogLevelType.Debug, CByte(BypassMetadataCheck), "MetadataCheck for the project:")
                        iCnt += 100
                    End If
                    ' The loop stops once all three sections have been counted (iCnt 111); until
                    ' then a repeated section adds its weight again.
                    If iCnt > 110 Then
                        Exit For
                    End If
                Next

                lReturn = -15

                ' Each missing combination gets its own warning; for example udf plus iUpdate give
                ' 11 and warn that BypassMetadataCheck was not found, with lReturn left at -15.
                If iCnt = 0 Then
                    Ex.SetWarnings("UDF, BypassMetadataCheck and iUpdate sections were not found.")
                ElseIf iCnt = 1 Then
                    Ex.SetWarnings("UDF and BypassMetadataCheck sections were not found.")
                ElseIf iCnt = 10 Then
                    Ex.SetWarnings("iUpdate and BypassMetadataCheck sections were not found.")
                ElseIf iCnt = 100 Then
                    Ex.SetWarnings("UDF and iUpdate sections were not found.")
                ElseIf iCnt = 11 Then
                    Ex.SetWarnings("BypassMetadataCheck section was not found.")
                ElseIf iCnt = 101 Then
                    Ex.SetWarnings("UDF section was not found.")
                ElseIf iCnt = 110 Then
                    Ex.SetWarnings("iUpdate section was not found.")
                Else
                    ' Reached at 111 and at any sum not listed above, such as 2 from two iUpdate
                    ' sections, which returns 0 without a warning.
                    lReturn = 0
                End If

                ' Split-bill overrides are reloaded only for an Update, and at this point lReturn
                ' is always 0 or -15.
                If mAction = CPObjectAction.Update Then
                    If lReturn = 0 OrElse lReturn = -15 Then
                        SetPropertiesByXMLForProjectSB(sXML)
                    End If
                End If
            End If
        Catch ex1 As Exception
            ' An exception leaves lReturn at its last value, -7 if it came before the counting
            ' ended.
            Ex.CopyError(ex1, True)
        End Try

        If Ex.HasError Or Ex.Warnings.Count > 0 Then
            mCPEx.CopyError(Ex, False)
            Ex.WriteLogs(False)
        End If
        Ex.Dispose()

        Return lReturn
    End Function

    ''' <summary>
    ''' UpdateByXML's load: the document's project element (lower case there) is laid over the
    ''' values GetById loaded (with bNotInitialize True they stay where the XML has none), then its
    ''' udf and BypassMetadataCheck sections and the split-bill overrides are read. Returns 0, or -7
    ''' when the XML is empty or its element has no children.
    ''' </summary>
    Friend Function SetPropertiesByXML2(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        ' Errors are reported to mCPEx the same way as in SetPropertiesByXML: only when the clone
        ' has an error or warnings.
        Dim Ex As ApiException = mCPEx.Clone
        Ex.SetSource(New System.Diagnostics.StackFrame)

        Dim lReturn As Integer = -7

        Try
            If sXML.Length > 0 Then
                Dim xmldoc As New XmlDocument
                xmldoc.LoadXml(sXML)

                ' Takes the document element whatever its name, so unlike SetPropertiesByXML the
                ' root does not need to be called Project.
                Dim xmlNode As XmlNode = xmldoc.DocumentElement
                If xmlNode Is Nothing OrElse Not (xmlNode.HasChildNodes) Then Exit Try
                ' The flag is passed inverted, so the default of True sends False to
                ' xmlNodeToEntity.
                xmlNodeToEntity(xmlNode, Not bNotInitialize)

                For Each oChild As XmlNode In xmlNode.ChildNodes
                    ' Child names are matched case-insensitively; iUpdate is not read and mAction
                    ' and _sxmlUDF are not reset, so values from earlier loads stay unless the XML
                    ' replaces them.
                    Select Case oChild.Name.ToLower
                        Case "udf"
                            _sxmlUDF = ApiUDF.SetUDFByXMLNode(oChild, "Project", Me.ProjectId, String.Empty, String.Empty, True)
                        Case "bypassmetadatacheck"
                            Select Case oChild.InnerText
                                Case "1"
                                    BypassMetadataCheck = CPMetadataCheck.Yes
                                Case "2"
                                    BypassMetadataCheck = CPMetadataCheck.No
                            End Select
                    End Select
                Next

                ' lReturn is set to 0 before the overrides load, and
                ' SetPropertiesByXMLForProjectSB catches and reports its own errors, so a problem
                ' there does not change this result.
                lReturn = 0
                SetPropertiesByXMLForProjectSB(sXML)
            End If
        Catch ex1 As Exception
            Ex.CopyError(ex1, True)
        End Try

        If Ex.HasError Or Ex.Warnings.Count > 0 Then
            mCPEx.CopyError(Ex, False)
            Ex.WriteLogs(False)
        End If
        Ex.Dispose()

        Return lReturn
    End Function

    ' This function is to set some internal ids from the data set to the ApiProject instance (and passed in node XML doc) 
    ' for the properties which need to be set from data set.
    Private Sub SetInternalIds(ByVal dsIds As System.Data.DataSet, ByRef nodeXmlDoc As System.Xml.XmlDocument)
        ' Writes the ids from the first table of dsIds onto the matching reference properties,
        ' then turns UDF lookup descriptions in sxmlUDF into codes. Expects tagname and id
        ' columns, the shape GetInternalIds produces.
        Dim Ex As ApiException = mCPEx.Clone
        Dim tagName As String
        Dim sTemp As String
        Dim iIndex As Short
        Dim sUDFDoc As XmlDocument

        Try
            ' A Nothing DataSet, one with no tables or an empty first table skips the id mapping
            ' but still runs the UDF step below.
            If Not dsIds Is Nothing AndAlso dsIds.Tables.Count > 0 AndAlso dsIds.Tables(0).Rows.Count > 0 Then

                For iIndex = 0 To dsIds.Tables(0).Rows.Count - 1
                    sTemp = dsIds.Tables(0).Rows(iIndex)("tagname").ToString().ToLower()
                    ' The tagname is lower-cased and cut at the first dot, undoing the pk-field
                    ' suffix GetInternalIds adds; "ProjectManager.x" becomes "projectmanager".
                    sTemp = sTemp.Split("."c)(0)
                    tagName = dsIds.Tables(0).Rows(iIndex)("id").ToString()
                    ' The id column may hold the markers "multirow" or "norow" instead of an id;
                    ' each becomes a warning (-11 or -10) and the property keeps its current id.
                    If tagName = "multirow" Then
                        Ex.SetWarnings(-11, "Can't get internal id for [" & sTemp & "] because duplicate name/userdefinedid exists in Albezo")
                        Continue For
                    End If
                    If tagName = "norow" Then
                        Ex.SetWarnings(-10, "Can't get internal id for [" & sTemp & "] because name/userdefinedid doesn't exist in Albezo")
                        Continue For
                    End If
                    ' Tag names not listed here are ignored without a warning.
                    Select Case sTemp
                        Case "customer"
                            Me.Customer.Id = tagName
                        Case "cpprojecttype"
                            Me.CPProjectType.Id = tagName
                        Case "engagement"
                            Me.Engagement.Id = tagName
                        Case "projectmanager"
                            Me.ProjectManager.Id = tagName
                        Case "secondlevelapprover"
                            Me.SecondLevelApprover.Id = tagName
                        Case "altsecondlevelapprover"
                            Me.AltSecondLevelApprover.Id = tagName
                        Case "billingcontact"
                            Me.BillingContact.Id = tagName
                        Case "projectcontact"
                            Me.ProjectContact.Id = tagName
                        Case "worklocationgroup"
                            Me.WorkLocationGroup.Id = tagName
                        Case "worklocation"
                            Me.WorkLocation.Id = tagName
                        Case "workcodecategory"
                            Me.WorkCodeCategory.Id = tagName
                        Case "workcode"
                            Me.WorkCode.Id = tagName
                    End Select
                Next
            End If

            'Change udf lookup value to id value 
            sUDFDoc = New System.Xml.XmlDocument
            ' With no UDF XML there is nothing to translate, and sxmlUDF is left untouched.
            If Not String.IsNullOrEmpty(Me.sxmlUDF) Then

                sUDFDoc.LoadXml(Me.sxmlUDF)

                'get udf lookup after set udfs
                _lookup.CPConnection = Me.mCPCon

                ' The udf node belongs to sUDFDoc, so writing sUDFDoc.OuterXml back on the next
                ' line keeps any change the lookup makes to that node.
                _lookup.GetUDFCodeByDescription(sUDFDoc.SelectSingleNode("//udf"), nodeXmlDoc.SelectSingleNode("//additionalinfo"))
                Me.sxmlUDF = sUDFDoc.OuterXml

                sUDFDoc = Nothing
            End If
        Catch ex1 As Exception
            Ex.CopyError(ex1, True)
        Finally
            ' Unlike the load methods, the clone is copied into mCPEx and logs are written on
            ' every run, with or without errors.
            mCPEx.CopyError(Ex, False)
            mCPEx.WriteLogs(False)
            Ex.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Copies a reference element's id, name, firstname, lastname and userdefinedid (trimmed, empty
    ''' when absent) onto xmlNode as attributes, under tagName or the element's own name when
    ''' tagName is empty. If nothing qualifies for a lookup, no attribute is set and the caller
    ''' drops the element.
    ''' </summary>
    Private Sub SetElement(ByRef xmlNode As XmlElement, ByVal xmlNodeItem As XmlNode, Optional ByVal tagName As String = "")
        Dim sID As String = String.Empty
        Dim sName As String = String.Empty
        Dim sFirstName As String = String.Empty
        Dim sLastName As String = String.Empty
        Dim sUserDefinedId As String = String.Empty
        Dim isWLGItem As Boolean

        ' SelectSingleNode guards each child read, so a missing child leaves its value empty
        ' instead of failing on Item.
        If Not xmlNodeItem.SelectSingleNode("id") Is Nothing Then
            sID = Trim(xmlNodeItem.Item("id").InnerText)
        End If

        If Not xmlNodeItem.SelectSingleNode("name") Is Nothing Then
            sName = Trim(xmlNodeItem.Item("name").InnerText)
        End If

        If Not xmlNodeItem.SelectSingleNode("firstname") Is Nothing Then
            sFirstName = Trim(xmlNodeItem.Item("firstname").InnerText)
        End If

        If Not xmlNodeItem.SelectSingleNode("lastname") Is Nothing Then
            sLastName = Trim(xmlNodeItem.Item("lastname").InnerText)
        End If

        If Not xmlNodeItem.SelectSingleNode("userdefinedid") Is Nothing Then
            sUserDefinedId = Trim(xmlNodeItem.Item("userdefinedid").InnerText)
        End If

        If String.IsNullOrEmpty(tagName) Then
            tagName = xmlNodeItem.Name
        End If

        ' IndexOf also matches suffixed names such as "worklocationgroup.x", so for a work
        ' location group an id alone is enough.
        If sID.Length > 0 AndAlso tagName.IndexOf("worklocationgroup") <> -1 Then
            isWLGItem = True
        End If

        ' A lookup needs a name, a user-defined id, both parts of a person's name, or a work
        ' location group id; for example a projectmanager with only a firstname, or any other
        ' element with only an id, gets no attributes.
        If sName.Length > 0 OrElse sUserDefinedId.Length > 0 _
            OrElse (sFirstName.Length > 0 AndAlso sLastName.Length > 0) OrElse isWLGItem Then
            xmlNode.SetAttribute("tagname", tagName)
            xmlNode.SetAttribute("id", sID)
            xmlNode.SetAttribute("name", sName)
            xmlNode.SetAttribute("firstname", sFirstName)
            xmlNode.SetAttribute("lastname", sLastName)
            xmlNode.SetAttribute("userdefinedid", sUserDefinedId)
        End If

    End Sub

    ''' <summary>
    ''' Collects each reference of the project XML that is given by name or user-defined id and
    ''' sends them in one call to API_GetIdsForProject, returning the DataSet that SetInternalIds
    ''' reads. Also fills _CreatedBy from createdbyid, or from the connection's user when a lookup
    ''' is sent and no valid creator is set.
    ''' </summary>
    Private Function GetInternalIds(ByVal xml As String) As System.Data.DataSet
        Dim Ex As ApiException = mCPEx.Clone
        Dim xmlLoadDoc As XmlDocument = New XmlDocument()
        Dim xmlLoadNode As XmlNode
        Dim xmlSaveDoc As XmlDocument = New XmlDocument()
        Dim nsattEle As XmlElement
        Dim nSearchNode As XmlNode
        Dim dsReturn As System.Data.DataSet = Nothing

        Try
            Ex.SetSource(New System.Diagnostics.StackFrame)

            ' The request document starts as an empty root; each qualifying reference adds one <r>
            ' element to it.
            xmlSaveDoc.LoadXml("<root></root>")

            xmlLoadDoc.LoadXml(xml)
            ' This path is lower-case, unlike the "//Project" used in SetPropertiesByXML; without
            ' a project element no lookup is sent and Nothing is returned.
            xmlLoadNode = xmlLoadDoc.SelectSingleNode("//project")

            If Not xmlLoadNode Is Nothing Then

                ' Any createdbyid element in the document sets the creator before the lookup
                ' decision further down.
                nSearchNode = xmlLoadDoc.SelectSingleNode("//createdbyid")
                If nSearchNode IsNot Nothing Then
                    _CreatedBy = New Signature(nSearchNode.InnerText)
                End If

                '   Project Manager, Second Level Approver and Altsecond level approver id are "Resource"
                nSearchNode = xmlLoadNode.SelectSingleNode("//projectmanager")
                Dim itemName As String
                Dim subItemName As String
                If Not nSearchNode Is Nothing Then
                    itemName = nSearchNode.Name
                    subItemName = String.Empty
                    ' A path beginning with "//" searches the whole document, not just below the
                    ' project node; a non-empty pkfields/resource value "x" turns the tag name
                    ' into "projectmanager.x".
                    If Not xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/resource") Is Nothing Then
                        subItemName = Trim(xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If Not String.IsNullOrEmpty(subItemName) Then
                        itemName = itemName + "." + subItemName
                    End If
                    ' Each reference goes through the same steps: a new <r>, SetElement, and an
                    ' append only if SetElement set attributes.
                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, itemName)
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If

                ' Customer uses the pkfields/customer value as its suffix.
                nSearchNode = xmlLoadNode.SelectSingleNode("//customer")
                If Not nSearchNode Is Nothing Then
                    itemName = nSearchNode.Name
                    subItemName = String.Empty
                    If Not xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/customer") Is Nothing Then
                        subItemName = Trim(xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/customer").InnerText)
                    End If

                    If Not String.IsNullOrEmpty(subItemName) Then
                        itemName = itemName + "." + subItemName
                    End If
                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, itemName)
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If

                ' Engagement uses the pkfields/engagement value as its suffix.
                nSearchNode = xmlLoadNode.SelectSingleNode("//engagement")
                If Not nSearchNode Is Nothing Then
                    itemName = nSearchNode.Name
                    subItemName = String.Empty
                    If Not xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/engagement") Is Nothing Then
                        subItemName = Trim(xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/engagement").InnerText)
                    End If

                    If Not String.IsNullOrEmpty(subItemName) Then
                        itemName = itemName + "." + subItemName
                    End If
                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, itemName)
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If

                ' The project contact's suffix comes from pkfields/contact, not from an element
                ' named after projectcontact.
                nSearchNode = xmlLoadNode.SelectSingleNode("//projectcontact")
                If Not nSearchNode Is Nothing Then
                    itemName = nSearchNode.Name
                    subItemName = String.Empty
                    If Not xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/contact") Is Nothing Then
                        subItemName = Trim(xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/contact").InnerText)
                    End If

                    If Not String.IsNullOrEmpty(subItemName) Then
                        itemName = itemName + "." + subItemName
                    End If
                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, itemName)
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If

                ' Both approvers share the pkfields/resource suffix with the project manager.
                nSearchNode = xmlLoadNode.SelectSingleNode("//secondlevelapprover")
                If Not nSearchNode Is Nothing Then
                    itemName = nSearchNode.Name
                    subItemName = String.Empty
                    If Not xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/resource") Is Nothing Then
                        subItemName = Trim(xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If Not String.IsNullOrEmpty(subItemName) Then
                        itemName = itemName + "." + subItemName
                    End If

                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, itemName)
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If

                nSearchNode = xmlLoadNode.SelectSingleNode("//altsecondlevelapprover")
                If Not nSearchNode Is Nothing Then
                    itemName = nSearchNode.Name
                    subItemName = String.Empty
                    If Not xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/resource") Is Nothing Then
                        subItemName = Trim(xmlLoadNode.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If Not String.IsNullOrEmpty(subItemName) Then
                        itemName = itemName + "." + subItemName
                    End If

                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, itemName)
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If


                ' From here on no pk-field suffix is added; the empty tagName makes SetElement use
                ' the element's own name.
                nSearchNode = xmlLoadNode.SelectSingleNode("//cpprojecttype")
                If Not nSearchNode Is Nothing Then
                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, "")
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If

                nSearchNode = xmlLoadNode.SelectSingleNode("//worklocation")
                If Not nSearchNode Is Nothing Then
                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, "")
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If

                ' For work location groups SetElement also accepts a bare id, so this reference
                ' can be sent with only an id.
                nSearchNode = xmlLoadNode.SelectSingleNode("//worklocationgroup")
                If Not nSearchNode Is Nothing Then
                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, "")
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If

                nSearchNode = xmlLoadNode.SelectSingleNode("//workcode")
                If Not nSearchNode Is Nothing Then
                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, "")
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If

                nSearchNode = xmlLoadNode.SelectSingleNode("//workcodecategory")
                If Not nSearchNode Is Nothing Then
                    If nSearchNode.NodeType = XmlNodeType.Element Then
                        nsattEle = xmlSaveDoc.CreateElement("r")
                        SetElement(nsattEle, nSearchNode, "")
                        If nsattEle.HasAttributes = True Then
                            xmlSaveDoc.DocumentElement.AppendChild(nsattEle)
                        End If
                    End If
                End If
            End If

            ' The procedure is called only when at least one reference qualified; otherwise
            ' dsReturn stays Nothing.
            If xmlSaveDoc.SelectNodes("//r").Count > 0 Then    ' if we have something to look up then do it
                ' The empty Then branch keeps a creator read from the XML when its ActionPerson id
                ' is valid; any other case falls back to the connection's user.
                If _CreatedBy IsNot Nothing AndAlso COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) Then
                Else
                    _CreatedBy = New Signature(mCPCon.AlbezoUserId)
                End If
                _lookup.CPConnection = mCPCon

                Dim mColl As New ArrayList
                ' The procedure receives the whole <root> of <r> elements as one string, along
                ' with the connection's user id and this project's id.
                mColl.Add(New CPDBParameter("@XMLString", DbType.String, xmlSaveDoc.OuterXml))
                mColl.Add(New CPDBParameter("@ResourceId", DbType.String, mCPCon.AlbezoUserId))
                mColl.Add(New CPDBParameter("@ProjectId", DbType.String, Me.ProjectId))

                dsReturn = _lookup.executeDataSet("API_GetIdsForProject", mColl, CommandType.StoredProcedure)
            End If

        Catch ex1 As Exception
            Ex.CopyError(ex1, True)
        Finally
            mCPEx.CopyError(Ex, False)
            mCPEx.WriteLogs(False)
            Ex.Dispose()
            xmlSaveDoc = Nothing
            xmlLoadDoc = Nothing
        End Try

        ' Nothing is returned when there is no project element, nothing qualified for lookup, or
        ' an error was caught; SetInternalIds then skips the id mapping.
        Return dsReturn
    End Function
#End Region

End Class
