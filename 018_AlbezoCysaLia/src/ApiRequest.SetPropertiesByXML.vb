' Fills a request entity from an XML payload, lists requests that match filter values through a
' built SQL query, and finds a request id from a user-defined field value. Each public method
' clones the shared exception object mCPEx into a local ApiEx, records the calling stack frame on
' it, and does its work inside a Try. Its Finally merges the local errors and warnings back into
' mCPEx and writes the logs, so callers read failures from mCPEx as well as from the return value.
' SetPropertiesByXML removes the special child nodes before the generic xmlNodeToEntity mapping,
' then assigns the foreign-key ids that getInternalIds resolved. After deserialization, Nothing
' members are replaced with empty values.
Imports Albezo.Base.BusinessBase
Imports System.Xml
Imports System.ComponentModel
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.Enumerations
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.DataAccess
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Partial Public Class ApiRequest
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IRequestBase

#Region "Private Members"

    Private Const _BASEDATE As Date = #1/1/1754#

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns CPAPIError.NoError when it runs to the end, the GetById code or InvalidRequestId
    ''' when the request id check fails, and ErrSetProperty on any exception. initial() is called
    ''' only when bNotInitialize is False, so by default the properties already set on the object
    ''' are kept and the XML overlays them.
    ''' </summary>
    Public Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer

        Dim iRes As Integer = 0

        Dim StckFrm As New System.Diagnostics.StackFrame
        ' Errors are gathered on this clone and reach mCPEx only in the Finally block, which also
        ' runs after every Exit Try.
        Dim ApiEx As ApiException = mCPEx.Clone

        Dim xmlDoc As New XmlDocument
        Dim xmlNode As XmlNode
        Dim dsIds As DataSet = Nothing

        Dim strRequestId As String = String.Empty

        Try

            ApiEx.SetSource(StckFrm)
            StckFrm = Nothing

            ' The document is parsed from the cleaned string, but getInternalIds below receives
            ' the raw sXML. Both must therefore see the same tags, including ones that are later
            ' removed from xmlDoc.
            xmlDoc.LoadXml(COMUtility.CleanXMLString(sXML))

            'get related ids
            dsIds = getInternalIds(sXML)

            ' Set up the look up object from the main API
            _oLookup.CPConnection = mCPCon
            _oLookup.GetUDFCodeByDescription(xmlDoc.SelectSingleNode("//udf"), xmlDoc.SelectSingleNode("//additionalinfo"))

            ' If there is no request element, xmlNode is Nothing and the HasChildNodes check
            ' throws. The Catch then turns this into ErrSetProperty. An empty request element
            ' instead records NoData and exits while iRes is still 0.
            xmlNode = xmlDoc.SelectSingleNode("//request")
            If xmlNode.HasChildNodes = False Then
                ApiEx.SetError(CPAPIError.NoData, "There is no request data in the parameter [sXML].", False)
                Exit Try
            End If

            If bNotInitialize = False Then
                initial()
            End If

            ' An XPath that starts with // searches the whole document, not only this node. The
            ' RemoveChild calls below therefore work only when these elements are direct children
            ' of request; any other parent makes RemoveChild throw.
            If xmlNode.SelectSingleNode("//requestid") Is Nothing = False Then
                strRequestId = xmlNode.SelectSingleNode("//requestid").InnerText
            End If

            'given default guid value.
            If strRequestId.IndexOf("00000000-0000-0000-0000-000000000000") <> -1 Then strRequestId = String.Empty
            ' A missing or all-zero request id is treated as "no id". For a modify, the object's
            ' current RequestId is used instead, and the empty requestid node is removed so that
            ' xmlNodeToEntity cannot overwrite that id.
            If Len(strRequestId) = 0 Then

                If _Action = CPObjectAction.CPModify Then
                    'this should only work for modify. Otherwise ID will be conflict.
                    strRequestId = RequestId
                    If xmlNode.SelectSingleNode("//requestid") Is Nothing = False Then

                        xmlNode.RemoveChild(xmlNode.SelectSingleNode("//requestid"))

                    End If
                End If

            End If

            ' On modify, the engagement element is dropped so the existing engagement is kept. The
            ' id loop below applies a matching guard, because dsIds still contains engagement from
            ' the raw XML.
            If _Action = CPObjectAction.CPModify Then
                If Not xmlNode.SelectSingleNode("//engagement") Is Nothing Then
                    xmlNode.RemoveChild(xmlNode.SelectSingleNode("//engagement"))
                End If
            End If

            If strRequestId.Length > 0 Then

                ' VB And does not short-circuit, so Exists is called even when IsValidId is False.
                ' Both must be true to load the current record.
                If COMUtility.IsValidId(strRequestId) And Exists(strRequestId) Then

                    ' When current data is already loaded, the fetch is skipped so values set
                    ' earlier on the object are not replaced by the stored record.
                    If _bCurrDataLoaded = False Then
                        iRes = GetById(strRequestId)
                    Else
                        iRes = 0
                    End If
                    If iRes <> 0 Then
                        ApiEx.SetError(iRes, "Error retrieving current data for this request")
                        Exit Try
                    End If

                Else
                    ' Either a malformed id or an id with no matching record ends processing with
                    ' this code.
                    iRes = CPAPIError.InvalidRequestId
                    ApiEx.SetError(iRes, "Invalid RequestId or no record found for: " & strRequestId)
                    Exit Try
                End If

            End If

            ' The first payload stores the udf element as it is. Later calls merge the new udf XML
            ' into the stored sxmlUDF through TransformUDFXml. In both cases the node is removed
            ' so xmlNodeToEntity never sees it.
            If xmlNode.SelectSingleNode("//udf") Is Nothing = False Then
                If sxmlUDF = "" Then
                    sxmlUDF = xmlNode.SelectSingleNode("//udf").OuterXml
                Else
                    sxmlUDF = COMUtility.TransformUDFXml(xmlNode.SelectSingleNode("//udf").OuterXml, sxmlUDF, mCPEx)
                End If
                xmlNode.RemoveChild(xmlNode.SelectSingleNode("//udf"))
            End If

            If xmlNode.SelectSingleNode("//requestdemand") Is Nothing = False Then
                ' The inner XML of requestdemand is stored as a string property only when the
                ' element has children. The node is removed even when it is empty.
                If xmlNode.SelectSingleNode("//requestdemand").HasChildNodes Then mCPVars.SetProperty("RequestDemand", DbType.String, xmlNode.SelectSingleNode("//requestdemand").InnerXml, "", "requestdemand")
                xmlNode.RemoveChild(xmlNode.SelectSingleNode("//requestdemand"))
            End If

            ' IsNumeric tells the converter whether the text is a numeric code or a name. When the
            ' element is absent, the value is reset to CheckNone, so each call sets this flag
            ' again.
            If xmlNode.SelectSingleNode("//bypassmetadatacheck") Is Nothing = False Then
                Dim bypass As String = String.Empty
                bypass = xmlNode.SelectSingleNode("//bypassmetadatacheck").InnerText
                Me.BypassMetadataCheck = Me.BypassMetadataCheckConvert(bypass, IsNumeric(bypass))
                xmlNode.RemoveChild(xmlNode.SelectSingleNode("//bypassmetadatacheck"))
            Else
                Me.BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.CheckNone
            End If

            ' Runs after the special nodes are removed and before the id loop. Ids resolved from
            ' names are therefore assigned afterwards and take precedence for those Id properties.
            xmlNodeToEntity(xmlNode)

            '...set foreign key names
            '------------------------------
            Dim id As String = String.Empty
            Dim name As String = String.Empty

            If dsIds IsNot Nothing Then
                If dsIds.Tables.Count > 0 Then
                    If dsIds.Tables(0).Rows.Count > 0 Then
                        For i As Integer = 0 To dsIds.Tables(0).Rows.Count - 1
                            ' The tag name is lower-cased and cut at the first dot, so a row with
                            ' tagname "Customer.Name" selects the "customer" case below.
                            name = dsIds.Tables(0).Rows(i).Item("tagname").ToString().ToLower()
                            name = name.Split("."c)(0)
                            id = dsIds.Tables(0).Rows(i).Item("id").ToString

                            ' "multirow" and "norow" are marker values from the id lookup. They
                            ' add warnings, not errors, and leave the entity's Id untouched. Tag
                            ' names that no case lists are ignored.
                            If id = "multirow" Then
                                'multiple rows retrieved ... set warning
                                ApiEx.SetWarnings(CPAPIWarning.MultipleRowsRetrieved, "Can't get internal id for [" & name & "] because duplicate name/userdefinedid exists in Albezo")
                            ElseIf id = "norow" Then
                                'case when no data is returned...
                                ApiEx.SetWarnings(CPAPIWarning.NoMatchingRows, "Can't get internal id for [" & name & "] because name/userdefinedid doesn't exist in Albezo")
                            Else
                                'assign ids to respective entity properties
                                Select Case name
                                    Case "customer"
                                        customer.Id = id
                                    Case "engagement"
                                        ' The engagement id is assigned only for an add, matching
                                        ' the removal of the engagement node on modify.
                                        If _Action = CPObjectAction.CPAdd Then engagement.Id = id
                                    Case "project"
                                        project.Id = id
                                    Case "initiator"
                                        initiator.Id = id
                                    Case "responsible"
                                        responsible.Id = id
                                    Case "assignment"
                                        assignment.Id = id
                                    Case "category"
                                        category.Id = id
                                    Case "helpdesk"
                                        helpdesk.Id = id
                                    Case "parentrequest"
                                        parentrequest.Id = id
                                    Case "priority"
                                        priority.Id = id
                                    Case "product"
                                        product.Id = id
                                    Case "requesttype"
                                        requesttype.Id = id
                                    Case "subcategory"
                                        subcategory.Id = id
                                End Select
                            End If
                        Next
                    End If

                End If
            End If

            ' Reached only when no Exit Try or exception happened earlier.
            iRes = CPAPIError.NoError

        Catch ex As Exception

            ' Any exception, including the null request node or a failed RemoveChild, is reported
            ' with this single code.
            iRes = CPAPIError.ErrSetProperty
            ApiEx.CopyError(ex)

        Finally

            ' Runs on every path. The clone is disposed only after its errors have been copied
            ' into mCPEx.
            mCPEx.CopyError(ApiEx)
            mCPEx.WriteLogs()
            ApiEx.Dispose()

        End Try

        Return iRes

    End Function

    ''' <summary>
    ''' Besides returning the template, this resets _Action to CPNone, so a caller must set the
    ''' action again before any later add or modify.
    ''' </summary>
    Public Function GetXMLStructure() As String Implements IRequestBase.GetXMLStructure

        _Action = CPObjectAction.CPNone
        Return _RequestXMLTemplate

    End Function

    Public Function GetRequests(Optional ByVal sCustomerName As String = "", Optional ByVal sCustomerId As String = "", Optional ByVal sProductName As String = "", Optional ByVal sProductId As String = "", Optional ByVal sEngagementName As String = "", Optional ByVal sEngagementId As String = "", Optional ByVal sProjectName As String = "", Optional ByVal sProjectId As String = "", Optional ByVal sRequestType As String = "", Optional ByVal sPriorityId As String = "", Optional ByVal sCategoryId As String = "", Optional ByVal sSubCategoryId As String = "") As DataSet

        Dim dsRequest As New DataSet
        Dim strSQL As String = String.Empty
        Dim strWHERE As String = String.Empty

        Dim StckFrm As New System.Diagnostics.StackFrame
        Dim ApiEx As ApiException = mCPEx.Clone

        Dim DBA As CommonServices.DataAccess.DBAccess = Nothing
        Dim arrParams As New ArrayList
        ' -1 means no condition has been added yet, which decides between " WHERE " and " AND ".
        ' Otherwise it is the index of the last parameter added. Placeholders are positional ?, so
        ' parameters must be added in the same order as their placeholders appear in the text.
        Dim iCount As Integer = -1
        Dim arrValues() As String = {""}

        Try

            ApiEx.SetSource(StckFrm)
            StckFrm = Nothing

            'connect SQLServer 
            If mCPCon.Connected Then

                'build query string 
                iCount = -1
                ' Joins are appended to strSQL while conditions build up in strWHERE. The two are
                ' joined only at the end, so every JOIN comes before the WHERE clause.
                strSQL = "SELECT R.RequestId, R.RequestNum FROM " & "Request R WITH (NOLOCK) "

                If sCustomerName <> String.Empty Then

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If
                    strSQL &= " INNER JOIN Customer C WITH (NOLOCK) ON R.CustomerId=C.CustomerId "

                    arrValues = Split(sCustomerName, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        ' Each name value gets a trailing % below, so the match is a prefix match.
                        strWHERE &= " C.Name LIKE ? ESCAPE '|' OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.String, arrValues(i) & "%", ParameterDirection.Input))
                    Next
                    ' Cuts the last three characters, "OR ", from the final term and closes the
                    ' group. The term keeps its trailing space, giving "... '|' ) ".
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                ' Only blanks the previous values; Split assigns a new array before arrValues is
                ' read again.
                If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                If sCustomerId <> String.Empty Then

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If

                    arrValues = Split(sCustomerId, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " R.CustomerId=? OR "
                        iCount += 1
                        ' An id value that is not a GUID throws here. The Catch then records the
                        ' error and returns the empty DataSet.
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.Guid, New Guid(arrValues(i)), ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                If Len(sProductName) > 0 Then

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If

                    ' Product is joined on R.Product, the same column that the product id filter
                    ' compares.
                    strSQL &= " INNER JOIN Product P ON R.Product=P.ProductId "

                    arrValues = Split(sProductName, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " P.ProductName LIKE ? ESCAPE '|' OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.String, arrValues(i) & "%", ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                If sProductId.Length > 0 Then

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If

                    arrValues = Split(sProductId, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " R.Product=? OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.Guid, New Guid(arrValues(i)), ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If sEngagementName.Length > 0 Then

                    If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If
                    strSQL &= " INNER JOIN Engagement E WITH (NOLOCK) ON R.EngagementId=E.EngagementId "
                    arrValues = Split(sEngagementName, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " E.Name LIKE ? ESCAPE '|' OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.String, arrValues(i) & "%", ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If sEngagementId.Length > 0 Then

                    If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If
                    arrValues = Split(sEngagementId, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " R.EngagementId=? OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.Guid, New Guid(arrValues(i)), ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If sProjectName.Length > 0 Then

                    If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If

                    ' Projects are linked through RequestEntity rows of type 'P' with action 'R'.
                    ' This join adds both the RE and Prj aliases.
                    strSQL &= " INNER JOIN RequestEntity RE WITH (NOLOCK) ON R.RequestId=RE.RequestId AND " & _
                                "Upper(RE.RequestEntityType) ='P' AND Upper(RE.Action) = 'R'  INNER JOIN Project Prj " & _
                                "WITH (NOLOCK) ON RE.EntityId = Prj.ProjectId "

                    arrValues = Split(sProjectName, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " Prj.Name LIKE ? ESCAPE '|' OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.String, arrValues(i) & "%", ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If sProjectId.Length > 0 Then

                    If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If

                    ' RE is joined here only when the name filter has not already added it;
                    ' joining it twice would repeat the alias. Both filters then use the same RE
                    ' row.
                    If sProjectName.Length = 0 Then

                        strSQL &= " INNER JOIN RequestEntity RE WITH (NOLOCK) ON R.RequestId=RE.RequestId AND RE.RequestEntityType ='P' AND RE.Action = 'R' "

                    End If

                    arrValues = Split(sProjectId, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " RE.EntityId=? OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.Guid, New Guid(arrValues(i)), ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If sRequestType.Length > 0 Then

                    If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If
                    arrValues = Split(sRequestType, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        ' The column is upper-cased but the parameter is passed as given, so a
                        ' mixed-case value matches only under a case-insensitive collation.
                        strWHERE &= " Upper(R.RequestType)=? OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.String, arrValues(i), ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If sPriorityId.Length > 0 Then

                    If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If
                    arrValues = Split(sPriorityId, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " R.RequestPriority=? OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.Guid, New Guid(arrValues(i)), ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If sCategoryId.Length > 0 Then

                    If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If
                    arrValues = Split(sCategoryId, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " R.RequestCategory=? OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.Guid, New Guid(arrValues(i)), ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                If sSubCategoryId.Length > 0 Then

                    If Not arrValues Is Nothing Then Array.Clear(arrValues, 0, arrValues.Length)

                    If iCount = -1 Then
                        strWHERE = " WHERE "
                    Else
                        strWHERE &= " AND "
                    End If
                    arrValues = Split(sSubCategoryId, "|")
                    strWHERE &= "("
                    For i As Integer = 0 To UBound(arrValues)
                        strWHERE &= " R.RequestSubCategory=? OR "
                        iCount += 1
                        arrParams.Add(New CPDBParameter("@P" & iCount, DbType.Guid, New Guid(arrValues(i)), ParameterDirection.Input))
                    Next
                    strWHERE = Left(strWHERE, Len(strWHERE) - 3) & ") "

                End If

                ' ORDER BY is added last so that it follows the full WHERE clause.
                strSQL &= strWHERE & " ORDER BY R.RequestNum"

                DBA = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                'execute the SQL string
                If iCount = -1 Then
                    ' With no filters at all, the query returns every request and no parameter
                    ' list is passed.
                    dsRequest = DBA.ExecuteDataSet(strSQL, Nothing)
                Else
                    dsRequest = DBA.ExecuteDataSet(strSQL, arrParams)
                End If

            Else

                ApiEx.SetError(CPAPIError.NoDbConnection, "No connection to the database.")
                Exit Try

            End If

        Catch ex As Exception

            ' The DataSet returned is the empty one created at the start unless ExecuteDataSet had
            ' already replaced it.
            ApiEx.CopyError(ex)

        Finally

            mCPEx.CopyError(ApiEx)
            mCPEx.WriteLogs()
            ApiEx.Dispose()

            ' DBA is Nothing when there was no connection, so it is released only if it was
            ' created.
            If (Not DBA Is Nothing) Then
                DBA.ReleaseObjects()
            End If
            arrParams = Nothing

        End Try

        Return dsRequest

    End Function

    ''' <summary>
    ''' Logs both inputs, rejects empty values with MissingRequiredData, and delegates the search to
    ''' a new ApiLookup on the current connection. Any error returns an empty string, whether it is
    ''' an exception or one reported by the lookup.
    ''' </summary>
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String

        Dim StckFrm As New System.Diagnostics.StackFrame
        Dim ApiEx As ApiException = mCPEx.Clone

        Dim DataSet As New DataSet
        Dim oLookup As New ApiLookup

        Dim strRequestId As String = String.Empty

        Try

            ApiEx.SetSource(StckFrm)
            StckFrm = Nothing

            ApiEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.CPLogDataStore, sUDFField, "sUDFField: ")
            ApiEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.CPLogDataStore, sUDFValue, "sUDFValue: ")

            ' Both values are required; either one being empty stops the call before the database
            ' is touched.
            If Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then

                ApiEx.SetError(CPAPIError.MissingRequiredData)
                Exit Try

            End If

            oLookup.CPConnection = mCPCon

            strRequestId = oLookup.GetIdByUDFText(CPEntity.Request, sUDFField, sUDFValue)

            ' The lookup reports failures on its own exception object rather than throwing, so its
            ' errors are copied across and any partial id is discarded.
            If oLookup.CPException.HasError Then
                ApiEx.CopyError(oLookup.CPException)
                strRequestId = String.Empty
            End If

        Catch ex As Exception

            strRequestId = String.Empty
            ApiEx.CopyError(ex)

        Finally

            mCPEx.CopyError(ApiEx)
            mCPEx.WriteLogs()
            ApiEx.Dispose()
            oLookup = Nothing

        End Try

        Return strRequestId

    End Function
#End Region

#Region "Deserialization Event Handler"
    ' handle the OnDeserialized event where the request has been updated
    <System.Runtime.Serialization.OnDeserialized()> _
    Private Overloads Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        ' After deserialization, members that the payload left out are Nothing. Replacing them
        ' with new Signature objects and empty strings lets later code use them without null
        ' checks.
        If CreatedBy Is Nothing Then CreatedBy = New Signature()
        If UpdatedBy Is Nothing Then UpdatedBy = New Signature()
        If Cause Is Nothing Then Cause = String.Empty
        If Description Is Nothing Then Description = String.Empty
        If Details Is Nothing Then Details = String.Empty
        If History Is Nothing Then History = String.Empty
        If HistoryUpdate Is Nothing Then HistoryUpdate = String.Empty
    End Sub
#End Region

End Class
