' Loads a resource described in XML into this ApiResource object and supplies helpers for its save
' path. SetPropertiesByXML parses the XML and first calls getInternalIds. That step adds roles and
' features given by id straight to ResourceRoles and ResourceFeatures, and sends other references
' to the API_GetIdsForResource stored procedure so their ids can be looked up. It then loads the
' fields, the address, payroll and udf sections and the rates, and writes the looked-up ids back
' onto the matching properties. SetValues fills every property the caller has not assigned from
' the stored resource, so values taken from XML win over stored ones. Almost every method works on
' a clone of mCPEx and merges it back into mCPEx in its Finally block, so errors from all steps
' collect in that one shared object.
Imports System.Xml
Imports cpCommonServices
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices
Imports CommonServices.ADO.DBUtils
Imports Albezo.CommonServices.Crypto
Imports Albezo.GlobalVars
Imports System.Text
Imports Albezo.CommonServices.Shared.CommandObjects

Partial Public Class ApiResource
    Inherits APIEntityBase

    Implements IResourceBase

#Region " Private Variables "

    'Originals

#End Region

#Region " Private Methods "

#Region " Resource Methods "
    ''' <summary>
    ''' Builds a parameter document of the form &lt;root&gt;&lt;r .../&gt;&lt;/root&gt;, with one r
    ''' element for each reference found in sXML, and sends it to API_GetIdsForResource, which
    ''' returns the looked-up ids. The "//" paths search the whole document from its root, not only
    ''' the children of xNode. The method returns the empty DataSet created below when there is no
    ''' resource element, when nothing needs a lookup, or when an exception is caught.
    ''' </summary>
    Private Function getInternalIds(ByVal sXML As String) As DataSet
        ' Errors are recorded on this local clone and merged into the shared mCPEx in the Finally
        ' block, so a failure here still reaches the caller's exception object.
        Dim oex As ApiException = mCPEx.Clone
        Dim ods As New DataSet
        Dim xmlDoc As New XmlDocument
        Dim xNode As XmlNode
        Dim oNode As XmlNode
        Dim xmlList As XmlNodeList
        Dim xmlListOther As XmlNode
        Dim xmlDocParm As New XmlDocument
        Dim oNodeParm As XmlElement
        Dim sQueryParams As String, sTagName As String

        Dim ds As New ApiLookup

        Try
            oex.SetSource(New StackFrame)
            ' The parameter document needs a root element before any r element can be appended,
            ' and its OuterXml is later passed as a single string.
            xmlDocParm.LoadXml("<root></root>")

            xmlDoc.LoadXml(sXML)
            ' If the document has no resource element, no r elements are built, the
            ' stored-procedure call is skipped, and an empty DataSet is returned.
            xNode = xmlDoc.SelectSingleNode("//resource")
            If Not xNode Is Nothing Then
                'Manager
                oNode = xNode.SelectSingleNode("//reportsto")
                If Not oNode Is Nothing Then
                    ' The tag name starts as the element's own name. When
                    ' additionalinfo/pkfields/resource holds, say, "userdefinedid", it becomes
                    ' "reportsto.userdefinedid". SetPropertiesByXML later splits the returned
                    ' tagname at "." and keeps only "reportsto" to choose the property.
                    sQueryParams = oNode.Name
                    sTagName = ""
                    ' The pkfields/resource text is trimmed; a blank value leaves the tag as the
                    ' plain element name.
                    If xNode.SelectSingleNode("//additionalinfo/pkfields/resource") IsNot Nothing Then
                        sTagName = Trim(xNode.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If sTagName <> "" Then
                        sQueryParams = sQueryParams & "." & sTagName
                    End If

                    ' Only element nodes are passed to setElement, which reads child elements of
                    ' the node.
                    If oNode.NodeType = XmlNodeType.Element Then
                        oNodeParm = xmlDocParm.CreateElement("r")
                        setElement(oNodeParm, oNode, sQueryParams)
                        ' setElement adds attributes only when the reference has no id but can be
                        ' looked up by name, user-defined id or first and last name. An
                        ' attribute-less r is dropped, so references that already carry an id
                        ' never reach the stored procedure.
                        If oNodeParm.HasAttributes Then
                            xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                        End If
                    End If
                End If

                'Time Approver
                oNode = Nothing
                ' The time approver follows the same steps as reportsto, including the pkfields
                ' suffix, which is read again for each person reference.
                oNode = xNode.SelectSingleNode("//timeapprover")
                If Not oNode Is Nothing Then
                    sQueryParams = oNode.Name
                    sTagName = ""
                    If xNode.SelectSingleNode("//additionalinfo/pkfields/resource") IsNot Nothing Then
                        sTagName = Trim(xNode.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If sTagName <> "" Then
                        sQueryParams = sQueryParams & "." & sTagName
                    End If

                    If oNode.NodeType = XmlNodeType.Element Then
                        oNodeParm = xmlDocParm.CreateElement("r")
                        setElement(oNodeParm, oNode, sQueryParams)
                        If oNodeParm.HasAttributes Then
                            xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                        End If
                    End If
                End If

                'Delegate Time Approver
                oNode = Nothing
                ' The delegate time approver also gets the pkfields suffix on its tag.
                oNode = xNode.SelectSingleNode("//delegatetimeapprover")
                If Not oNode Is Nothing Then
                    sQueryParams = oNode.Name
                    sTagName = ""
                    If xNode.SelectSingleNode("//additionalinfo/pkfields/resource") IsNot Nothing Then
                        sTagName = Trim(xNode.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If sTagName <> "" Then
                        sQueryParams = sQueryParams & "." & sTagName
                    End If

                    If oNode.NodeType = XmlNodeType.Element Then
                        oNodeParm = xmlDocParm.CreateElement("r")
                        setElement(oNodeParm, oNode, sQueryParams)
                        If oNodeParm.HasAttributes Then
                            xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                        End If
                    End If
                End If

                'Expense Approver
                oNode = Nothing
                ' The expense approver is handled like the other person references.
                oNode = xNode.SelectSingleNode("//expenseapprover")
                If Not oNode Is Nothing Then
                    sQueryParams = oNode.Name
                    sTagName = ""
                    If xNode.SelectSingleNode("//additionalinfo/pkfields/resource") IsNot Nothing Then
                        sTagName = Trim(xNode.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If sTagName <> "" Then
                        sQueryParams = sQueryParams & "." & sTagName
                    End If

                    If oNode.NodeType = XmlNodeType.Element Then
                        oNodeParm = xmlDocParm.CreateElement("r")
                        setElement(oNodeParm, oNode, sQueryParams)
                        If oNodeParm.HasAttributes Then
                            xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                        End If
                    End If
                End If

                'Delegate Expense Approver
                oNode = Nothing
                ' The delegate expense approver is the last reference that gets the pkfields
                ' suffix; the references below pass an empty tag.
                oNode = xNode.SelectSingleNode("//delegateexpenseapprover")
                If Not oNode Is Nothing Then
                    sQueryParams = oNode.Name
                    sTagName = ""
                    If xNode.SelectSingleNode("//additionalinfo/pkfields/resource") IsNot Nothing Then
                        sTagName = Trim(xNode.SelectSingleNode("//additionalinfo/pkfields/resource").InnerText)
                    End If

                    If sTagName <> "" Then
                        sQueryParams = sQueryParams & "." & sTagName
                    End If

                    If oNode.NodeType = XmlNodeType.Element Then
                        oNodeParm = xmlDocParm.CreateElement("r")
                        setElement(oNodeParm, oNode, sQueryParams)
                        If oNodeParm.HasAttributes Then
                            xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                        End If
                    End If
                End If

                'primaryfunction
                oNode = Nothing
                ' With an empty tag, setElement uses the node name, so the returned tagname is
                ' just "primaryfunction".
                oNode = xNode.SelectSingleNode("//primaryfunction")
                If Not oNode Is Nothing Then
                    oNodeParm = xmlDocParm.CreateElement("r")
                    setElement(oNodeParm, oNode, "")
                    If oNodeParm.HasAttributes Then
                        xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                    End If
                End If

                'GlobalWorkgroup
                oNode = Nothing
                ' The global workgroup is searched by "//globalworkgroup", which matches that
                ' element wherever it sits in the document.
                oNode = xNode.SelectSingleNode("//globalworkgroup")
                If Not oNode Is Nothing Then
                    oNodeParm = xmlDocParm.CreateElement("r")
                    setElement(oNodeParm, oNode, "")
                    If oNodeParm.HasAttributes Then
                        xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                    End If
                End If

                'Workgroup
                oNode = Nothing
                ' "//workgroup" matches an element named exactly workgroup, so it does not pick up
                ' globalworkgroup.
                oNode = xNode.SelectSingleNode("//workgroup")
                If Not oNode Is Nothing Then
                    oNodeParm = xmlDocParm.CreateElement("r")
                    setElement(oNodeParm, oNode, "")
                    If oNodeParm.HasAttributes Then
                        xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                    End If
                End If

                'cost center
                oNode = Nothing
                ' The cost center is looked up by its own element name, with no pkfields suffix.
                oNode = xNode.SelectSingleNode("//costcenter")
                If Not oNode Is Nothing Then
                    oNodeParm = xmlDocParm.CreateElement("r")
                    setElement(oNodeParm, oNode, "")
                    If oNodeParm.HasAttributes Then
                        xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                    End If
                End If

                'Time Zone Information
                oNode = Nothing
                ' The time zone uses the same plain-name lookup as the other non-person
                ' references.
                oNode = xNode.SelectSingleNode("//timezone")
                If Not oNode Is Nothing Then
                    oNodeParm = xmlDocParm.CreateElement("r")
                    setElement(oNodeParm, oNode, "")
                    If oNodeParm.HasAttributes Then
                        xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                    End If
                End If

                'Country
                oNode = Nothing
                ' Country, state/province and location are read only when an address element
                ' exists and has children. The inner "//" paths still search from the document
                ' root.
                oNode = xNode.SelectSingleNode("//address")

                If Not oNode Is Nothing Then
                    ' An empty address element adds no lookups at all, even if a country,
                    ' stateprovince or location element exists elsewhere in the document.
                    If oNode.HasChildNodes Then
                        'Country
                        xmlListOther = oNode.SelectSingleNode("//country")
                        If Not xmlListOther Is Nothing Then
                            oNodeParm = xmlDocParm.CreateElement("r")
                            setElement(oNodeParm, xmlListOther, "")
                            If oNodeParm.HasAttributes Then
                                xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                            End If
                        End If

                        'State/Province
                        xmlListOther = oNode.SelectSingleNode("//stateprovince")
                        If Not xmlListOther Is Nothing Then
                            oNodeParm = xmlDocParm.CreateElement("r")
                            setElement(oNodeParm, xmlListOther, "")
                            If oNodeParm.HasAttributes Then
                                xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                            End If
                        End If

                        'Location
                        xmlListOther = oNode.SelectSingleNode("//location")
                        If Not xmlListOther Is Nothing Then
                            oNodeParm = xmlDocParm.CreateElement("r")
                            setElement(oNodeParm, xmlListOther, "")
                            If oNodeParm.HasAttributes Then
                                xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                            End If
                        End If
                    End If
                End If

                'payroll cycle
                oNode = Nothing
                ' Payroll and certification cycles are looked up only inside a payroll element
                ' that has children.
                oNode = xNode.SelectSingleNode("//payroll")

                If Not oNode Is Nothing Then
                    If oNode.HasChildNodes Then
                        'payroll cycle
                        xmlListOther = oNode.SelectSingleNode("//payrollcycle")
                        If Not xmlListOther Is Nothing Then
                            oNodeParm = xmlDocParm.CreateElement("r")
                            setElement(oNodeParm, xmlListOther, "")
                            If oNodeParm.HasAttributes Then
                                xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                            End If
                        End If
                        'certification cycle
                        xmlListOther = oNode.SelectSingleNode("//certificationcycle")
                        If Not xmlListOther Is Nothing Then
                            oNodeParm = xmlDocParm.CreateElement("r")
                            setElement(oNodeParm, xmlListOther, "")
                            If oNodeParm.HasAttributes Then
                                xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                            End If
                        End If
                    End If
                End If

                'Roles
                xmlList = Nothing
                ' For each role, setElement either adds its id straight to ResourceRoles or, when
                ' it has only a name or user-defined id, adds an r element for lookup.
                xmlList = xNode.SelectNodes("//roles/role")
                If Not xmlList Is Nothing Then
                    If xmlList.Count > 0 Then
                        For Each oNode In xmlList
                            If Not oNode Is Nothing Then
                                If oNode.NodeType = XmlNodeType.Element Then
                                    oNodeParm = xmlDocParm.CreateElement("r")
                                    setElement(oNodeParm, oNode, "")

                                    If oNodeParm.HasAttributes Then
                                        xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

                'Features
                xmlList = Nothing
                ' Features follow the same rule as roles, adding to ResourceFeatures when an id is
                ' given.
                xmlList = xNode.SelectNodes("//features/feature")
                If Not xmlList Is Nothing Then
                    If xmlList.Count > 0 Then
                        For Each oNode In xmlList
                            If Not oNode Is Nothing Then
                                If oNode.NodeType = XmlNodeType.Element Then
                                    oNodeParm = xmlDocParm.CreateElement("r")
                                    setElement(oNodeParm, oNode, "")

                                    If oNodeParm.HasAttributes Then
                                        xmlDocParm.DocumentElement.AppendChild(oNodeParm)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            ' The database is called only when at least one reference needs a lookup.
            If xmlDocParm.SelectNodes("//r").Count > 0 Then
                ds.CPConnection = mCPCon

                Dim alParms As New ArrayList
                ' The whole parameter document goes to the procedure as the single string
                ' parameter @XMLString.
                alParms.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@XMLString", DbType.String, xmlDocParm.OuterXml))
                ' The returned DataSet's first table is read by SetPropertiesByXML through its
                ' tagname and id columns.
                ods = ds.executeDataSet("API_GetIdsForResource", alParms, CommandType.StoredProcedure)

            End If
        Catch ex As Exception
            ' After a caught exception, ods is returned as it stands, which is the empty DataSet
            ' unless the procedure call had already finished.
            oex.CopyError(ex, True)
        Finally
            ' The merge and the log write run on success and on failure. ds is the lookup helper,
            ' not the returned DataSet, so disposing it leaves ods usable.
            mCPEx.CopyError(oex, False)
            mCPEx.WriteLogs(False)
            oex.Dispose()
            ds.Dispose()
        End Try
        Return (ods)
    End Function

    ''' <summary>
    ''' Finds a single ResourceId, trying sources in this order: a UDF field and value, then the
    ''' user-defined id, then first and last name, narrowed by middle name if one is given. It
    ''' returns "" and records an error when the input is missing, when no resource matches
    ''' (DD_E_OBJECT_NOT_FOUND), or when more than one matches (DD_E_DUPLICATE).
    ''' </summary>
    Private Function getResourceId(ByVal sUserDefinedId As String, ByVal sFirstName As String, ByVal sMiddleName As String,
        ByVal sLastName As String, ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim oex As ApiException = mCPEx.Clone
        Dim dbaccess As New Albezo.CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
        Dim parameters As New ArrayList
        Dim ds As New DataSet
        Dim sResId As String = String.Empty
        Dim sSQL As String = String.Empty

        Try
            oex.SetSource(New StackFrame)
            ' Any call to this lookup leaves the object's action set to AppendOnly.
            _Action = Base.BusinessBase.CPObjectAction.AppendOnly
            ' Each input is logged at warning level with its name as the label, so a failed lookup
            ' can be traced from the log.
            oex.SetLogs(CPLogLevelType.Warning, sUserDefinedId, "sUserDefinedId: ")
            oex.SetLogs(CPLogLevelType.Warning, sFirstName, "sFirstName: ")
            oex.SetLogs(CPLogLevelType.Warning, sMiddleName, "sMiddleName: ")
            oex.SetLogs(CPLogLevelType.Warning, sLastName, "sLastName: ")
            oex.SetLogs(CPLogLevelType.Warning, sUDFField, "sUDFField: ")
            oex.SetLogs(CPLogLevelType.Warning, sUDFValue, "sUDFValue: ")

            ' The input counts as missing only when all three keys are absent. For example, a
            ' first name with no last name, no user-defined id and no UDF field gets -7 here.
            If Len(sUserDefinedId) = 0 And (Len(sFirstName) = 0 Or Len(sLastName) = 0) And Len(sUDFField) = 0 Then
                oex.SetError(-7, "", True, "")
            End If

            ' The connection is validated before any of the three lookups below runs.
            validateConnection()

            ' A UDF field takes precedence, even when a user-defined id or a name is also
            ' supplied.
            If Len(sUDFField) > 0 Then
                If Len(sUDFValue) > 0 Then
                    sResId = GetIdByUDFText(sUDFField, sUDFValue)
                    ' GetIdByUDFText reports failure through mCPEx rather than through its return
                    ' value, so the id is cleared and the error is carried over.
                    If Me.mCPEx.HasError Then
                        sResId = ""
                        oex.CopyError(mCPEx, True)
                    End If
                Else
                    sResId = ""
                    oex.SetError(-7, "The UDF text is required.", True, "")
                End If
            ElseIf (Len(sUserDefinedId) > 0) Then
                ' The row count decides the outcome: 0 rows is not found, 1 row gives the id, more
                ' than 1 is a duplicate.
                ds = GetResourcesByUserDefinedId(sUserDefinedId)
                If Not ds Is Nothing And ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count = 0 Then
                        sResId = ""
                        oex.SetError(CPError.DD_E_OBJECT_NOT_FOUND, "The resource cannot be found.", True, "")
                    ElseIf ds.Tables(0).Rows.Count = 1 Then
                        sResId = ds.Tables(0).Rows(0)("ResourceId").ToString
                    ElseIf ds.Tables(0).Rows.Count > 1 Then
                        sResId = ""
                        oex.SetError(CPError.DD_E_DUPLICATE, "Unique userdefinedid is required.", True, "")
                    Else
                        sResId = ""
                        oex.SetError(-7, "", True, "")
                    End If
                Else
                    sResId = ""
                    oex.SetError(-7, "", True, "")
                End If
            Else
                If Len(sFirstName) > 0 AndAlso Len(sLastName) > 0 Then
                    ' The query has "?" placeholders filled from the parameter list in order and
                    ' skips rows marked deleted. NOLOCK lets SQL Server read without waiting for
                    ' locks.
                    sSQL = "SELECT ResourceId FROM Resources WITH (NOLOCK) WHERE deleted = 0 AND FirstName = ? AND LastName = ? "
                    parameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FirstName", DbType.String, sFirstName))
                    parameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@LastName", DbType.String, sLastName))

                    ' The middle name only narrows the match. For example, two resources both
                    ' named Ann Lee give a duplicate error, but adding a middle name that only one
                    ' of them has returns that one id.
                    If Len(sMiddleName) > 0 Then
                        sSQL = sSQL + " AND MiddleName = ? "
                        parameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@MiddleName", DbType.String, sMiddleName))
                    End If

                    ' When the name pair is incomplete, this query does not run and ds stays the
                    ' empty DataSet created at the top, which has no tables, so the check below
                    ' sets -7.
                    ds = dbaccess.ExecuteDataSet(sSQL, parameters, CommandType.Text, MissingSchemaAction.Add, 0)
                End If

                If Not ds Is Nothing And ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count = 0 Then
                        sResId = ""
                        oex.SetError(CPError.DD_E_OBJECT_NOT_FOUND, "The resource cannot be found.", True, "")
                    ElseIf ds.Tables(0).Rows.Count = 1 Then
                        sResId = ds.Tables(0).Rows(0)("ResourceId").ToString
                    ElseIf ds.Tables(0).Rows.Count > 1 Then
                        sResId = ""
                        oex.SetError(CPError.DD_E_DUPLICATE, "Unique firstname and lastname is required.", True, "")
                    Else
                        sResId = ""
                        oex.SetError(-7, "", True, "")
                    End If
                Else
                    sResId = ""
                    oex.SetError(-7, "", True, "")
                End If
            End If
        Catch ex As Exception
            ' After a caught exception, sResId keeps whatever value it held at that point.
            oex.CopyError(ex, False)
        Finally
            ' The local errors are merged into mCPEx before the references are cleared and the
            ' DataSet is disposed.
            mCPEx.CopyError(oex, False)
            mCPEx.WriteLogs(False)

            oex = Nothing
            If Not dbaccess Is Nothing Then dbaccess = Nothing
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            parameters = Nothing
        End Try
        Return sResId
    End Function

    ''' <summary>
    ''' Reads the trimmed id, name, firstname, lastname and userdefinedid children of xmlNodeItem
    ''' and decides how the reference is resolved. A reference with an id needs no lookup: roles and
    ''' features go straight into their lists, and other tags produce nothing. A reference without
    ''' an id gets lookup attributes on oNode. The condition parses as name Or userdefinedid Or
    ''' (firstname And lastname), because And binds tighter than Or. So a first name alone adds no
    ''' attributes, and getInternalIds drops the element.
    ''' </summary>
    Private Sub setElement(ByRef oNode As System.Xml.XmlElement, ByVal xmlNodeItem As XmlNode, Optional ByVal sTagName As String = "")
        'get the data
        Dim sId As String = String.Empty
        Dim sName As String = String.Empty
        Dim sFirstName As String = String.Empty
        Dim sLastName As String = String.Empty
        Dim sUserDefinedId As String = String.Empty

        ' Without an explicit tag, the element's own name is used; for example, "role" or
        ' "costcenter".
        If sTagName = "" Then sTagName = xmlNodeItem.Name

        ' SelectSingleNode with a bare name looks only at direct children, and Item returns the
        ' first child element of that name.
        If Not xmlNodeItem.SelectSingleNode("id") Is Nothing Then sId = Trim(xmlNodeItem.Item("id").InnerText)
        If Not xmlNodeItem.SelectSingleNode("name") Is Nothing Then sName = Trim(xmlNodeItem.Item("name").InnerText)
        If Not xmlNodeItem.SelectSingleNode("firstname") Is Nothing Then sFirstName = Trim(xmlNodeItem.Item("firstname").InnerText)
        If Not xmlNodeItem.SelectSingleNode("lastname") Is Nothing Then sLastName = Trim(xmlNodeItem.Item("lastname").InnerText)
        If Not xmlNodeItem.SelectSingleNode("userdefinedid") Is Nothing Then sUserDefinedId = Trim(xmlNodeItem.Item("userdefinedid").InnerText)

        ' An id wins over every other key, so name and user-defined id are ignored when an id is
        ' present.
        If sId.Length > 0 Then
            Select Case sTagName
                Case "role"
                    ' Find returns Nothing for a string list when there is no match, so each id is
                    ' added once however often it repeats in the XML.
                    If ResourceRoles.Find(Function(sx) sx = sId) Is Nothing Then
                        ResourceRoles.Add(sId)
                    End If
                Case "feature"

                    If ResourceFeatures.Find(Function(sx) sx = sId) Is Nothing Then
                        ResourceFeatures.Add(sId)
                    End If
            End Select
        ElseIf sName.Length > 0 Or sUserDefinedId.Length > 0 Or sFirstName.Length > 0 And sLastName.Length > 0 Then
            oNode.SetAttribute("tagname", sTagName)
            ' The id attribute is always empty here, because this branch runs only when sId is
            ' empty.
            oNode.SetAttribute("id", sId)
            oNode.SetAttribute("name", sName)
            oNode.SetAttribute("firstname", sFirstName)
            oNode.SetAttribute("lastname", sLastName)
            oNode.SetAttribute("userdefinedid", sUserDefinedId)
        End If
    End Sub

    ''' <summary>
    ''' Loads a resource element (CreateByXML, UpdateByXML) into this object: its fields through the
    ''' property metadata, the address and payroll sections into Address and Payroll, the rates,
    ''' roles, features and udf sections and the bypassmetadatacheck setting; references given only
    ''' by name or user-defined id get their ids from getInternalIds. With bNotInitialize False the
    ''' object is reset first. Returns 0, -7 for an invalid resource id, -9 when the XML cannot be
    ''' read.
    ''' </summary>
    Public Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim oex As ApiException = mCPEx.Clone
        ' iRet stays -9 until every step below has finished and it is set to 0.
        Dim iRet As Integer = -9
        Dim dsIds As DataSet = Nothing
        Dim xmlDoc As New XmlDocument
        Dim xResource As XmlNode
        Dim oNode As XmlNode
        Dim sResourceId As String = String.Empty

        Try
            oex.SetSource(New StackFrame)

            ' If "/root" appears after the first character, every <root> and </root> tag is
            ' removed, so that, for example, "<root><resource>…</resource></root>" parses with
            ' resource as the document element.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            xmlDoc.LoadXml(COMUtility.CleanXMLString(sXML))
            ' The child lookups below use names relative to this element, so they only see its
            ' direct children.
            xResource = xmlDoc.DocumentElement

            If Not bNotInitialize Then
                initial()
            End If

            ' Roles and features given with their id are added to the lists here; the other
            ' references come back as rows to resolve.
            dsIds = getInternalIds(xmlDoc.OuterXml)

            oNode = xResource.SelectSingleNode("resourceid")
            If Not oNode Is Nothing Then
                sResourceId = Trim(oNode.InnerText)
                ' An empty resourceid is allowed; only a non-empty value that fails IsValidId is
                ' rejected.
                If sResourceId.Length > 0 AndAlso Not COMUtility.IsValidId(sResourceId, False) Then
                    iRet = -7
                    oex.SetError(iRet, "Invalid ResourceId.", True, "")
                End If
            End If

            oNode = xResource.SelectSingleNode("bypassmetadatacheck")
            If Not oNode Is Nothing Then
                ' The text is passed together with whether it is numeric. The node is then
                ' removed, so xmlNodeToEntity never sees it.
                Me.BypassMetadataCheck = BypassMetadataCheckConvert(oNode.InnerText, IsNumeric(oNode.InnerText))
                xResource.RemoveChild(oNode)
            End If

            oNode = xResource.SelectSingleNode("udf")
            If Not oNode Is Nothing Then
                ' The udf XML is kept only when the element has children. The node is removed
                ' either way, so it is not mapped as an ordinary field.
                If oNode.HasChildNodes Then sxmlUDF = oNode.OuterXml
                xResource.RemoveChild(oNode)
            End If

            oNode = xResource.SelectSingleNode("address")
            If Not oNode Is Nothing Then
                If oNode.HasChildNodes Then
                    ' Address uses the same connection. Its errors are copied into oex, but
                    ' loading goes on with the remaining sections.
                    Address.CPConnection = mCPCon
                    If Address.SetPropertiesByXML(oNode.OuterXml, True) <> 0 Then oex.CopyError(Address.CPException, False)
                End If
                xResource.RemoveChild(oNode)
            End If

            oNode = xResource.SelectSingleNode("payroll")
            If Not oNode Is Nothing Then
                If oNode.HasChildNodes Then
                    ' Payroll follows the same pattern as Address: shared connection, errors
                    ' copied, loading continues.
                    Payroll.CPConnection = mCPCon
                    If Payroll.SetPropertiesByXML(oNode.OuterXml, True) <> 0 Then oex.CopyError(Payroll.CPException, False)
                End If
                xResource.RemoveChild(oNode)
            End If

            ' By this point the sections handled separately have been removed, so xmlNodeToEntity
            ' maps only the remaining plain fields.
            xmlNodeToEntity(xResource, False)

            ' Assigning the trimmed resource id after xmlNodeToEntity makes sure this value is the
            ' one kept.
            If sResourceId.Length > 0 Then ResourceId = sResourceId

            ' Ids resolved from names, user-defined ids or first and last names.
            If Not dsIds Is Nothing AndAlso dsIds.Tables.Count > 0 Then
                For Each oRow As DataRow In dsIds.Tables(0).Rows
                    ' The procedure's tagname may carry a pkfields suffix. For example,
                    ' "ReportsTo.userdefinedid" lowercases and splits to "reportsto".
                    Dim sTag As String = oRow.Item("tagname").ToString.ToLower.Split("."c)(0)
                    Dim sId As String = oRow.Item("id").ToString
                    ' The "multirow" and "norow" markers produce warnings -11 and -10. They do not
                    ' set errors, and the property keeps the value it already had.
                    If sId = "multirow" Then
                        oex.SetWarnings(-11, "Can't get internal id for [" & sTag & "] because duplicate name/userdefinedid exists in Albezo")
                    ElseIf sId = "norow" Then
                        oex.SetWarnings(-10, "Can't get internal id for [" & sTag & "] because name/userdefinedid doesn't exist in Albezo")
                    Else
                        Select Case sTag
                            Case "reportsto"
                                ReportsTo.Id = sId
                            Case "timeapprover"
                                TimeApprover.Id = sId
                            Case "delegatetimeapprover"
                                DelegateTimeApprover.Id = sId
                            Case "expenseapprover"
                                ExpenseApprover.Id = sId
                            Case "delegateexpenseapprover"
                                DelegateExpenseApprover.Id = sId
                            Case "primaryfunction"
                                PrimaryFunction.Id = sId
                            Case "globalworkgroup"
                                GlobalWorkgroup.Id = sId
                            Case "workgroup"
                                Workgroup.Id = sId
                            Case "costcenter"
                                CostCenter.Id = sId
                            Case "timezone"
                                TimeZone.Id = sId
                            Case "country"
                                ' These ids are set after Address and Payroll have loaded their
                                ' sections, so an id found by lookup replaces whatever those
                                ' sections held.
                                Address.Country.Id = sId
                            Case "stateprovince"
                                Address.StateProvince.Id = sId
                            Case "location"
                                Address.Location.Id = sId
                            Case "payrollcycle"
                                Payroll.PayrollCycle.Id = sId
                            Case "certificationcycle"
                                Payroll.CertificationCycle.Id = sId
                            Case "role"
                                If ResourceRoles.Find(Function(sx) sx = sId) Is Nothing Then ResourceRoles.Add(sId)
                            Case "feature"
                                If ResourceFeatures.Find(Function(sx) sx = sId) Is Nothing Then ResourceFeatures.Add(sId)
                        End Select
                    End If
                Next
            End If

            ' Rates come last: SetRates reads the resource id set above. It marks the object for
            ' update, so the caller's action is put back.
            oNode = xResource.SelectSingleNode("resourcerates")
            If Not oNode Is Nothing AndAlso Not oNode.SelectSingleNode("rate/*[text()]") Is Nothing Then
                Dim eAction As CPObjectAction = _Action
                SetRates(oNode.OuterXml)
                _Action = eAction
            End If

            iRet = 0
        Catch ex As Exception
            ' A caught exception leaves iRet at -9, or at -7 if the resource id check set it.
            oex.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oex, False)
            mCPEx.WriteLogs(False)
            oex.Dispose()
        End Try

        Return iRet
    End Function

#Region " Set Common Values "
    ''' <summary>
    ''' Chooses a date to use as an effective date. A given effective date later than the cutoff in
    ''' the code is used as is. Otherwise, for a resource that does not exist yet (bExist False),
    ''' the hire date is used if it is past the cutoff, and today's date if not; an existing
    ''' resource always falls back to today. For example, an unset effective date with a later hire
    ''' date on a new resource returns the hire date.
    ''' </summary>
    Private Function GetEffectiveDate(ByVal dEffDate As Date, ByVal dHireDate As Date, ByVal bExist As Boolean) As Date
        Dim oex As ApiException = mCPEx.Clone
        Dim dDate As Date

        Try
            oex.SetSource(New StackFrame)
            ' An unset Date has its default value, which is earlier than the cutoff, so it falls
            ' through to the fallback branch.
            If (IsDate(dEffDate) = True) _
                And (dEffDate.Date > #1/1/1753#.Date) Then
                dDate = dEffDate
            Else
                If bExist = False Then
                    If (IsDate(dHireDate) = True) _
                        And (dHireDate.Date > #1/1/1753#.Date) Then
                        dDate = dHireDate
                    Else
                        dDate = Date.Today
                    End If
                Else
                    dDate = Date.Today
                End If
            End If
        Catch ex As Exception
            ' After a caught exception, dDate is returned with whatever value it held.
            oex.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oex, False)
            mCPEx.WriteLogs(False)

            oex.Dispose()
        End Try
        Return dDate
    End Function

    ''' <summary>
    ''' For each id in Items, appends
    ''' &lt;sNodeName&gt;&lt;id&gt;…&lt;/id&gt;&lt;name/&gt;&lt;alternatename/&gt;&lt;/sNodeName&gt;
    ''' under itemsNodes. An empty list appends nothing.
    ''' </summary>
    Private Sub GetListOfRolesFeaturesNodes(ByVal xmlDoc As XmlDocument, ByVal itemsNodes As XmlNode, ByVal Items As Generic.List(Of String), ByVal sNodeName As String)
        Dim oex As ApiException = mCPEx.Clone
        oex.SetSource(New StackFrame)

        Try
            oex.SetLogs(CPLogLevelType.All, "Load list of role and feature collection.", "[GetListOfRolesFeaturesNodes]")
            For i As Integer = 0 To Items.Count - 1
                ' The elements are created from xmlDoc because an XmlNode can only be appended
                ' under nodes that belong to its own document.
                Dim itemNode As XmlNode = xmlDoc.CreateElement(sNodeName)
                Dim oNode As XmlNode = xmlDoc.CreateElement("id")

                oNode.InnerText = Items.Item(i)
                itemNode.AppendChild(oNode)
                oNode = Nothing

                oNode = xmlDoc.CreateElement("name")
                oNode.InnerText = String.Empty
                itemNode.AppendChild(oNode)
                oNode = Nothing

                oNode = xmlDoc.CreateElement("alternatename")
                itemNode.AppendChild(oNode)
                oNode = Nothing

                itemsNodes.AppendChild(itemNode)
            Next
        Catch ex As Exception
            ' A failure sets error -1700 directly on mCPEx and also copies the exception through
            ' oex.
            mCPEx.SetError(-1700, "", True, "")
            oex.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oex, False)
            oex.WriteLogs(False)
            oex = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds a readable message from a "|"-separated code string, with empty parts dropped. The
    ''' raw message comes first. If the text contains "110", the feature is taken from the third
    ''' part and the role from the second. Otherwise, if it contains "111", the feature is the
    ''' second part. For example, "110|R1|F1" names feature F1 of role R1.
    ''' </summary>
    Private Function GetReturnMessage(ByVal sMessage As String) As String
        Dim strarr() As String = sMessage.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        Dim sb As New System.Text.StringBuilder

        sb.AppendFormat(sMessage)
        sb.AppendLine()


        ' Contains matches the code anywhere in the string, and "110" is checked before "111".
        If sMessage.Contains("110") Then
            sb.AppendFormat("The feature is not valid, or no licenses are available for the feature: {0}({1}), of the role: {2}",
                        strarr(2), GetDescriptionCommand.GetFeatureName(strarr(2)).Description, GetDescriptionCommand.GetRoleName(strarr(1)).Description)
            sb.AppendLine()
            sb.AppendFormat("The information could not be saved. Please contact your System Administrator.")
        ElseIf sMessage.Contains("111") Then
            sb.AppendFormat("'The feature is not valid or no licenses are available for the feature: {0}({1})",
                                    strarr(1), GetDescriptionCommand.GetFeatureName(strarr(1)).Description)
            sb.AppendLine()
            sb.AppendFormat("The information could not be saved. Please contact your System Administrator.")
        End If
        sb.AppendLine()
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Turns a string of seven day flags into a bit mask: a "1" at zero-based position i sets bit
    ''' 2^i. For example, "0100011" sets positions 1, 5 and 6, giving 2 + 32 + 64 = 98.
    ''' </summary>
    Private Function UpdateNonWorkingDays(ByVal sNonWorkingDays As String) As Integer
        Dim intNonWorkingdays As Integer
        Dim i As Short
        Dim shtBitPattern As Short
        Dim shtRtnNum As Short

        shtBitPattern = 0

        If Len(sNonWorkingDays) > 0 Then
            i = 0
            ' Mid returns "" past the end of the string, so a shorter string leaves the missing
            ' days clear. Characters after the seventh are never read, and an empty string returns
            ' 0.
            Do
                If Mid(sNonWorkingDays, i + 1, 1) = "1" Then
                    Select Case i
                        Case 0 : shtRtnNum = 1
                        Case 1 : shtRtnNum = 2
                        Case 2 : shtRtnNum = 4
                        Case 3 : shtRtnNum = 8
                        Case 4 : shtRtnNum = 16
                        Case 5 : shtRtnNum = 32
                        Case 6 : shtRtnNum = 64
                    End Select
                    shtBitPattern = shtBitPattern Or shtRtnNum
                End If
                i = i + 1
            Loop While i <= 6
        End If
        intNonWorkingdays = shtBitPattern

        Return intNonWorkingdays
    End Function

    ''' <summary>
    ''' Loads the stored resource into a separate ApiResource and copies each property the caller
    ''' has not yet assigned, as tracked by ValueAssigned in mCPVars, so values already set from XML
    ''' are kept. It also records the stored ids in the _sOrig fields, loads Address, Payroll and
    ''' the stored rates, and then sets _bCurrDataLoaded. Once that flag is set, later calls read
    ''' nothing and return the initial DD_E_NO_DATA.
    ''' </summary>
    Friend Function SetValues(ByVal sResId As String) As Integer
        Dim oex As ApiException = mCPEx.Clone
        Dim oRes As New ApiResource
        Dim iRtn As Integer = CPError.DD_E_NO_DATA

        Try
            ' An invalid id returns -7 before any database access and without touching mCPEx.
            If Not COMUtility.IsValidId(sResId, True) Then
                Return -7
            End If

            If _bCurrDataLoaded = False Then
                ' Without an open connection, nothing is loaded and DD_E_NO_CONNECTION is
                ' returned.
                If mCPCon.Connected = True Then
                    oRes.CPConnection = mCPCon
                    iRtn = oRes.GetById(sResId)
                    ' A non-zero result from GetById is returned unchanged, and _bCurrDataLoaded
                    ' stays False, so a later call tries again.
                    If iRtn = 0 Then
                        If Not mCPVars.Item("CreatedById").ValueAssigned Then CreatedBy = oRes.CreatedBy
                        If Not mCPVars.Item("UpdatedById").ValueAssigned Then UpdatedBy = oRes.UpdatedBy
                        If Not mCPVars.Item("ResourceId").ValueAssigned Then ResourceId = sResId
                        If Not mCPVars.Item("ResourceType").ValueAssigned Then ResourceType = oRes.ResourceType
                        If Not mCPVars.Item("FirstName").ValueAssigned Then FirstName = oRes.FirstName
                        If Not mCPVars.Item("MiddleName").ValueAssigned Then MiddleName = oRes.MiddleName
                        If Not mCPVars.Item("LastName").ValueAssigned Then LastName = oRes.LastName
                        If Not mCPVars.Item("Description").ValueAssigned Then Description = oRes.Description
                        If Not mCPVars.Item("Title").ValueAssigned Then Title = oRes.Title
                        If Not mCPVars.Item("TitleEffectiveDate").ValueAssigned Then TitleEffectiveDate = oRes.TitleEffectiveDate
                        If Not mCPVars.Item("UserDefinedResourceId").ValueAssigned Then UserDefinedResourceId = oRes.UserDefinedResourceId
                        If Not mCPVars.Item("SQLUserId").ValueAssigned Then SQLUserId = oRes.SQLUserId
                        If Not mCPVars.Item("NTUserId").ValueAssigned Then NTUserId = oRes.NTUserId
                        If Not mCPVars.Item("Licensed").ValueAssigned Then Licensed = oRes.Licensed
                        If Not mCPVars.Item("License").ValueAssigned Then License = oRes.License
                        If Not mCPVars.Item("EmployeeType").ValueAssigned Then EmployeeType = oRes.EmployeeType
                        If Not mCPVars.Item("Signature").ValueAssigned Then Signature = oRes.Signature
                        If Not mCPVars.Item("AllowGaps").ValueAssigned Then AllowGaps = oRes.AllowGaps
                        If Not mCPVars.Item("MailURL").ValueAssigned Then MailURL = oRes.MailURL
                        If Not mCPVars.Item("AlternateName").ValueAssigned Then AlternateName = oRes.AlternateName
                        If Not mCPVars.Item("PrimaryFunction").ValueAssigned Then PrimaryFunction = oRes.PrimaryFunction
                        If Not mCPVars.Item("PrimaryFuncEffectiveDate").ValueAssigned Then PrimaryFuncEffectiveDate = oRes.PrimaryFuncEffectiveDate
                        If Not mCPVars.Item("GlobalWorkgroup").ValueAssigned Then GlobalWorkgroup = oRes.GlobalWorkgroup
                        If Not mCPVars.Item("Workgroup").ValueAssigned Then Workgroup = oRes.Workgroup
                        If Not mCPVars.Item("ReportsTo").ValueAssigned Then ReportsTo = oRes.ReportsTo
                        If Not mCPVars.Item("OrganizationalInfoEffectiveDate").ValueAssigned Then OrganizationalInfoEffectiveDate = oRes.OrganizationalInfoEffectiveDate
                        If Not mCPVars.Item("Language").ValueAssigned Then Language = oRes.Language
                        If Not mCPVars.Item("BaseCurrency").ValueAssigned Then BaseCurrency = oRes.BaseCurrency
                        If Not mCPVars.Item("IndustryExperience").ValueAssigned Then IndustryExperience = oRes.IndustryExperience
                        If Not mCPVars.Item("sxmlUDF").ValueAssigned Then sxmlUDF = oRes.sxmlUDF
                        If Not mCPVars.Item("HireDate").ValueAssigned Then HireDate = oRes.HireDate
                        If Not mCPVars.Item("TerminationDate").ValueAssigned Then TerminationDate = oRes.TerminationDate
                        If Not mCPVars.Item("CostCenter").ValueAssigned Then CostCenter = oRes.CostCenter
                        If Not mCPVars.Item("TimeApprover").ValueAssigned Then TimeApprover = oRes.TimeApprover
                        If Not mCPVars.Item("DelegateTimeApprover").ValueAssigned Then DelegateTimeApprover = oRes.DelegateTimeApprover
                        If Not mCPVars.Item("TimeApprovalDelegated").ValueAssigned Then TimeApprovalDelegated = oRes.TimeApprovalDelegated
                        If Not mCPVars.Item("ExpenseApprover").ValueAssigned Then ExpenseApprover = oRes.ExpenseApprover
                        If Not mCPVars.Item("DelegateExpenseApprover").ValueAssigned Then DelegateExpenseApprover = oRes.DelegateExpenseApprover
                        If Not mCPVars.Item("ExpenseApprovalDelegated").ValueAssigned Then ExpenseApprovalDelegated = oRes.ExpenseApprovalDelegated
                        If Not mCPVars.Item("InOut").ValueAssigned Then InOut = oRes.InOut
                        If Not mCPVars.Item("InOutMsg").ValueAssigned Then InOutMsg = oRes.InOutMsg
                        If Not mCPVars.Item("TimeZone").ValueAssigned Then TimeZone = oRes.TimeZone
                        If Not mCPVars.Item("ExemptFromResRequest").ValueAssigned Then ExemptFromResRequest = oRes.ExemptFromResRequest
                        If Not mCPVars.Item("ManagePersonalPortal").ValueAssigned Then ManagePersonalPortal = oRes.ManagePersonalPortal

                        ' The stored ids and title are kept separately from the current
                        ' properties, which the copies above may have left set to the caller's
                        ' values.
                        _sOrigWorkgroup = oRes.Workgroup.Id
                        _sOrigGlobWorkgroup = oRes.GlobalWorkgroup.Id
                        _sOrigTimeApprover = oRes.TimeApprover.Id
                        _sOrigExpenseApprover = oRes.ExpenseApprover.Id
                        _sOrigDelegateTimeApprover = oRes.DelegateTimeApprover.Id
                        _sOrigDelegateExpApprover = oRes.DelegateExpenseApprover.Id
                        _sOrigReportTo = oRes.ReportsTo.Id
                        _sOrigJobTitle = oRes.Title
                        _sOrigPrimaryFunction = oRes.PrimaryFunction.Id

                        ' A failing Address or Payroll load returns its code at once. Properties
                        ' already copied stay copied, and _bCurrDataLoaded stays False.
                        iRtn = Address.SetValues(ResourceId)
                        If iRtn <> 0 Then Return iRtn

                        iRtn = Payroll.SetValues(ResourceId)
                        If iRtn <> 0 Then Return iRtn

                        ' Each stored rate is added through the SetRates overload that takes an
                        ' ApiResourceRate. Any failure returns DD_E_NO_DATA instead of that call's
                        ' code.
                        For Each oRate As ApiResourceRate In oRes.ApiResourceRates
                            iRtn = SetRates(oRate)
                            If iRtn <> 0 Then
                                Return CPError.DD_E_NO_DATA
                            End If
                        Next

                        iRtn = 0
                        _bCurrDataLoaded = True
                    End If
                Else
                    iRtn = CPError.DD_E_NO_CONNECTION
                End If
            End If
            oRes = Nothing
            Return iRtn
        Catch ex As Exception
            ' Exceptions are logged to mCPEx here, since there is no Finally block, and are
            ' reported as DD_E_NO_DATA.
            oex.CopyError(ex)
            mCPEx.CopyError(oex, False)
            mCPEx.WriteLogs(False)
            oRes = Nothing
            Return CPError.DD_E_NO_DATA
        End Try
    End Function
#End Region


#End Region
#End Region

End Class
