' Supports saving an expense through the API in three ways: it builds an audit trail of changed
' fields, it validates metadata and reads the federal-audit flag, and it turns the names,
' user-defined ids or key fields a caller sends into internal ids. GetInternalIds reads the
' request XML and uses setElement to turn each recognised child into an <r> row with a numeric
' field index. It sends those rows to a stored procedure, and SetInternalIds copies the returned
' ids onto the expense's properties. Audit history compares _ohtOrgTrace with _ohtNewTrace, tables
' in the shape SetTraceInfo writes, so both must be filled before GetTraceXml runs. Each method
' except BypassMetadataCheckConvert works on a clone of the shared mCPEx and merges that clone
' back in its Finally block, so errors from caught exceptions reach callers through mCPEx.
Option Strict On
Option Explicit On

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices.Shared.CommandObjects
Imports System.Xml


''' <summary>  
''' Partial class of ApiExpense. 
''' </summary>
Partial Public Class ApiExpense
    Inherits APIEntityBase
    Implements Base.BusinessBase.IExpenseBase

    ''' <summary>
    ''' Sets _bFedAudit from whether CheckCommand finds a federal-audit record for the expense's
    ''' project, keyed by the project id converted to a Guid.
    ''' </summary>
    Private Sub IsFedAudit()
        Dim oCPEx As ApiException = Me.mCPEx.Clone()
        oCPEx.SetSource(New StackFrame())
        oCPEx.SetLogs(CPLogLevelType.All, "Check the federal audit status for the expense", "[IsFedAudit]")
        Try
            ' The connection is checked before the lookup, so a connection problem lands in the
            ' Catch below and clears the flag.
            validateConnection()

            'Use CheckCommand API to check Expense records whether or we need to archive for audits.

            _bFedAudit = CheckCommand.IsFedAudit(CType(COMUtility.String2Guid(Me.Project.Id, False), Guid)).Found
        Catch ex As Exception
            ' A failed lookup counts as not under federal audit, and the clone keeps the error so
            ' it reaches mCPEx in Finally.
            _bFedAudit = False
            oCPEx.CopyError(ex, True)
        Finally
            ' Merging and writing logs happen on every path, so the "[IsFedAudit]" log entry is
            ' written whether or not the lookup succeeded.
            Me.mCPEx.CopyError(oCPEx, False)
            oCPEx.WriteLogs(False)
            oCPEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills the two ByRef outputs used to record a save. A new expense gets a fixed trace message.
    ''' An existing one gets ChangeReason as the trace text, and sHistory gets one trace element per
    ''' field whose value changed, with the wrapping root tags stripped.
    ''' </summary>
    Private Sub BuildAuditHistory(ByVal bNew As Boolean, ByRef sHistory As String, ByRef sTraceDetails As String)
        Dim oCPEx As ApiException = Me.mCPEx.Clone()
        oCPEx.SetSource(New StackFrame())
        Dim requiredAuditHistory As Boolean = True
        Dim RequiredAuditHistoryMessage As String = String.Empty
        Dim oXMLTrace As XElement = Nothing
        Try

            ' Only records an error on the clone, which Finally passes to mCPEx when HasError is
            ' set.
            If Not COMUtility.IsValidId(Me.ExpenseId, False) Then
                oCPEx.SetError(CPErrorType.InvalidParameter, "The ExpenseId is not valid.", True, "")
            End If

            If bNew Then
                'New expense need simple trace message
                sTraceDetails = "Created through API."

            Else
                oXMLTrace = Me.GetTraceXml()     'general xml string for expense trace
                ' A root with no children means no tracked field differs, so sHistory is left
                ' untouched for an update with no field changes.
                If oXMLTrace Is Nothing OrElse Not oXMLTrace.HasElements Then
                    requiredAuditHistory = False
                End If

                'use input changeReason for Rev field if we support it's value in webservice future
                sTraceDetails = Me.ChangeReason
            End If

            ' For a new expense oXMLTrace stays Nothing, so sHistory keeps whatever value the
            ' caller passed in.
            If requiredAuditHistory AndAlso Not oXMLTrace Is Nothing Then
                sHistory = oXMLTrace.ToString
                ' With one change the text is "<root>" + newline + indented trace element +
                ' newline + "</root>". Stripping both tags leaves just the trace element between
                ' whitespace, ready to sit beside other history entries.
                If sHistory.LastIndexOf("/root") > 0 Then
                    sHistory = sHistory.Replace("<root>", String.Empty)
                    sHistory = sHistory.Replace("</root>", String.Empty)
                End If
            End If

        Catch ex As Exception
            oCPEx.CopyError(ex, False)
        Finally
            ' Unlike the other methods, this one merges into mCPEx only when the clone holds an
            ' error, and it writes no logs.
            If oCPEx.HasError() Then
                Me.mCPEx.CopyError(oCPEx, False)
            End If
            oCPEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds a &lt;root&gt; element holding one &lt;trace&gt; child for each tracked field whose
    ''' original and new text values differ, with the field key, caption, old value and new value as
    ''' attributes.
    ''' </summary>
    Private Function GetTraceXml() As XElement
        Dim oStackTrace As New StackFrame()
        Dim oCPEx As ApiException = Me.mCPEx.Clone()
        Dim oXMLTrace As XElement = Nothing
        Try
            oCPEx.SetSource(oStackTrace)
            oStackTrace = Nothing
            ' Captions are rebuilt before the loop because each trace element reads its caption by
            ' the same key used in the two value tables.
            SetTraceCaption()
            SetDescForTrace()
            oXMLTrace = XElement.Parse("<root/>")
            ' Only keys in the original table are visited, so a key present only in _ohtNewTrace
            ' never produces a trace entry.
            For Each sKey As String In _ohtOrgTrace.Keys
                ' Values are compared as strings, so two values count as equal exactly when their
                ' ToString text matches.
                If _ohtOrgTrace.Contains(sKey) And _ohtNewTrace.Contains(sKey) AndAlso _ohtOrgTrace(sKey).ToString <> _ohtNewTrace(sKey).ToString Then
                    Dim oTrace As New XElement("trace")
                    oTrace.SetAttributeValue("name", sKey)
                    ' Captions exist only for the seven keys SetTraceCaption adds. A missing key
                    ' gives Nothing here, and the ToString call throws, which the Catch records.
                    oTrace.SetAttributeValue("caption", _ohtTraceCaption(sKey).ToString)
                    oTrace.SetAttributeValue("value", _ohtOrgTrace(sKey).ToString)
                    oTrace.SetAttributeValue("newValue", _ohtNewTrace(sKey).ToString)
                    oXMLTrace.Add(oTrace)
                End If
            Next
        Catch ex As Exception
            oCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oCPEx, False)
            Me.mCPEx.WriteLogs(False)
            oCPEx.Dispose()
        End Try
        ' When an exception stops the loop, the partly filled root is still returned and the error
        ' is left in mCPEx.
        Return oXMLTrace
    End Function

    ''' <summary>
    ''' Adds the seven tracked fields of the current expense, as text, to the given table under the
    ''' same keys SetTraceCaption uses. A table filled before a change and one filled after can then
    ''' be compared by GetTraceXml.
    ''' </summary>
    Private Sub SetTraceInfo(ByRef ohtTrace As Hashtable)
        Dim oStackTrace As New StackFrame()
        Dim oCPEx As ApiException = Me.mCPEx.Clone()
        Try
            oCPEx.SetSource(oStackTrace)
            oStackTrace = Nothing
            ' Hashtable.Add throws on an existing key, so the table must not already hold these
            ' keys. The Catch then records the error, and the fields after the failing one are not
            ' added.
            ohtTrace.Add(EXPDATE, Me.ExpenseDate.ToString)
            ' Lookup-type fields are traced by their Id, so a change of category is detected as a
            ' change of id text.
            ohtTrace.Add(EXPCATEGORY, Me.Category.Id.ToString)
            ohtTrace.Add(EXPTYPE, Me.ExpenseType.Id.ToString)
            ohtTrace.Add(EXPBILLABLE, Me.Billable.ToString)
            ohtTrace.Add(EXPCURRENCY, Me.Currency.Id.ToString)
            ohtTrace.Add(EXPQUANTITY, Me.Quantity.ToString)
            ohtTrace.Add(EXPUNITPRICE, Me.UnitPrice.ToString)
        Catch ex As Exception
            oCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oCPEx, False)
            Me.mCPEx.WriteLogs(False)
            oCPEx.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the caption table on every call, so calling it repeatedly never hits a
    ''' duplicate-key error from Add.
    ''' </summary>
    Private Sub SetTraceCaption()
        Dim oStackTrace As New StackFrame()
        Dim oCPEx As ApiException = Me.mCPEx.Clone()
        Try
            oCPEx.SetSource(oStackTrace)
            oStackTrace = Nothing
            _ohtTraceCaption = New Hashtable
            _ohtTraceCaption.Add(EXPDATE, "Expense Date:")
            _ohtTraceCaption.Add(EXPCATEGORY, "Category:")
            _ohtTraceCaption.Add(EXPTYPE, "ExpenseType:")
            _ohtTraceCaption.Add(EXPBILLABLE, "Billable:")
            _ohtTraceCaption.Add(EXPCURRENCY, "Currency:")
            _ohtTraceCaption.Add(EXPQUANTITY, "Quantity:")
            _ohtTraceCaption.Add(EXPUNITPRICE, "UnitPrice:")
        Catch ex As Exception
            oCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oCPEx, False)
            Me.mCPEx.WriteLogs(False)
            oCPEx.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs metadata validation on the expense's variables and returns the resulting log list. On
    ''' update, the original object's variables are passed so the validator can compare old and new
    ''' values.
    ''' </summary>
    Private Function ValidateMetadata(ByVal objOriginal As ApiExpense) As Albezo.CommonServices.DataTypes.CPLogs
        Dim oCPEx As ApiException = mCPEx.Clone
        oCPEx.SetSource(New StackFrame())
        Dim oLogs As New Albezo.CommonServices.DataTypes.CPLogs
        Dim oApiMeta As New ApiMetadata

        oApiMeta.CPConnection = Me.mCPCon
        Try
            ' Add has no stored id or original values yet, so empty strings and Nothing are passed
            ' in their place.
            If Me.mAction = CPObjectAction.Add Then
                oLogs = oApiMeta.Validate(CPEntity.Expense, mCPVars, Me.BypassMetadataCheck, Me.mAction, "", Nothing, "")
            ElseIf Me.mAction = CPObjectAction.Update Then
                oLogs = oApiMeta.Validate(CPEntity.Expense, mCPVars, Me.BypassMetadataCheck, Me.mAction, Me.ExpenseId, objOriginal.mCPVars, "")
            End If
            ' Checked because Validate may return Nothing, in which case nothing is logged.
            If Not oLogs Is Nothing Then
                Dim iCount As Integer = oLogs.Count
                If iCount = 0 Then
                    oCPEx.SetLogs(CPLogLevelType.Information, "Validate Metadata successfully.", "")
                Else
                    ' Logs the count of failing fields, appends the validator's own entries, and
                    ' copies its exception state so the failures reach mCPEx.
                    oCPEx.SetLogs(CPLogLevelType.Information, CStr(iCount), "Total not valid fields:")
                    oCPEx.Logs.Append(oLogs)
                    oCPEx.CopyError(oApiMeta.CPException, False)
                End If
            End If
        Catch ex As Exception
            oCPEx.CopyError(ex, False)
        Finally
            ' objOriginal is passed ByVal, so clearing it only drops this method's reference, not
            ' the caller's.
            objOriginal = Nothing
            oApiMeta = Nothing
            Me.mCPEx.CopyError(oCPEx, False)
            oCPEx.WriteLogs(False)
            oCPEx = Nothing
        End Try
        Return oLogs
    End Function

    ''' <summary>
    ''' Maps a switch setting to a CPMetadataCheck value. Numeric input uses codes and other input
    ''' uses enum member names; anything unrecognised falls back to All.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPMetadataCheck
        ' For example, "1" gives BlockIfConfigured and "2" gives LogOnly. "0", "3" or Nothing give
        ' All, because a Nothing string matches no Case.
        If bisInputNumeric = True Then
            Select Case CType(oSwitchSetting, String)
                Case "1"
                    Return CPMetadataCheck.BlockIfConfigured
                Case "2"
                    Return CPMetadataCheck.LogOnly
                Case Else
                    Return CPMetadataCheck.All
            End Select
        Else
            ' This branch calls ToString directly, so a Nothing setting throws here; the method
            ' has no handler of its own.
            Select Case oSwitchSetting.ToString()
                Case CPMetadataCheck.BlockIfConfigured.ToString()
                    Return CPMetadataCheck.BlockIfConfigured
                Case CPMetadataCheck.LogOnly.ToString()
                    Return CPMetadataCheck.LogOnly
                Case Else
                    Return CPMetadataCheck.All
            End Select
        End If
    End Function

    ''' <summary>
    ''' Looks up an expense id by a user-defined field and its value, returning an empty string when
    ''' the field name is blank, when the value is blank, or when the lookup fails.
    ''' </summary>
    Private Function GetExpenseId(ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim oStackTrace As New StackFrame()
        Dim oCPEx As ApiException = mCPEx.Clone()
        Dim oCPDB As DBAccess = Nothing
        Dim alParameters As New ArrayList
        Dim dsQuery As New DataSet
        Dim sReturnValue As String = String.Empty
        Try
            oCPEx.SetSource(oStackTrace)
            oStackTrace = Nothing
            oCPEx.SetLogs(CPLogLevelType.Parameters, sUDFField, "sUDFField: ")
            oCPEx.SetLogs(CPLogLevelType.Parameters, sUDFValue, "sUDFValue: ")
            validateConnection()

            ' The DBAccess object is released in Finally whenever it was created, even though the
            ' lookup below goes through GetIdByUDFText.
            oCPDB = New DBAccess(Me.mCPCon.ConnectionString, "SqlClient")

            ' Len returns 0 for Nothing, so a Nothing field name behaves like an empty one and
            ' returns "" without any error.
            If Len(sUDFField) > 0 Then
                If Len(sUDFValue) > 0 Then
                    sReturnValue = GetIdByUDFText(sUDFField, sUDFValue)

                    ' GetIdByUDFText reports failures through the shared mCPEx, so any error
                    ' present there clears the result and is copied into the clone.
                    If Me.mCPEx.HasError() Then
                        sReturnValue = ""
                        oCPEx.CopyError(Me.mCPEx, True)
                    End If
                Else
                    ' A field name with no value is treated as a missing required parameter rather
                    ' than a failed lookup.
                    sReturnValue = ""
                    ' Case 426623 Expense UDF is not an internal field but we get the error message "The fieldname "ApplyUDFField" is not a valid internal table fieldname."  This error should not even be written.
                    oCPEx.SetError(CPErrorType.InvalidParameter, "The expense UDF text: " + sUDFField.ToLower + " is required.", True, "")
                End If
            End If
        Catch oExcept As Exception
            oCPEx.CopyError(oExcept, True)
        Finally
            Me.mCPEx.CopyError(oCPEx, False)
            Me.mCPEx.WriteLogs(False)
            oCPEx = Nothing
            ' Runs after the error merge so the database objects are released even when the lookup
            ' threw.
            If oCPDB IsNot Nothing Then oCPDB.ReleaseObjects()
        End Try
        Return sReturnValue
    End Function

#Region "Util Functions"

    ''' <summary>
    ''' Builds one &lt;r&gt; row per recognised child of the request XML and sends them to
    ''' API_GetIdsForExpense. It returns the resulting DataSet, or Nothing when no row was built or
    ''' an exception occurred.
    ''' </summary>
    Private Function GetInternalIds(ByVal sXML As String) As DataSet
        Dim oStackTrace As New StackFrame
        Dim oCPEx As ApiException = Me.mCPEx.Clone()
        Dim oRequestedXML, oXMLData, xmlNodeItem, oNewXMLDataItem As XElement
        Dim alParameters As ArrayList
        Dim DS As DataSet = Nothing
        Dim oIdsLookup As ApiLookup = Nothing
        Dim sTempObjectName As String = String.Empty
        Dim sTempSubItemName As String = String.Empty
        Dim sTempSubItemId As String = String.Empty
        Try
            oCPEx.SetSource(oStackTrace)
            oStackTrace = Nothing
            oXMLData = XElement.Parse("<root></root>")
            ' The XML is passed through CleanXMLString before parsing; a parse failure is caught
            ' below and leaves the result Nothing.
            oRequestedXML = XElement.Parse(COMUtility.CleanXMLString(sXML))
            If Not oRequestedXML Is Nothing Then
                xmlNodeItem = oRequestedXML.Element("resource")
                If Not xmlNodeItem Is Nothing Then
                    sTempObjectName = xmlNodeItem.Name.ToString
                    sTempSubItemId = String.Empty
                    ' Key fields under additionalinfo/pkfields extend the tag name. For example,
                    ' <pkfields><resource>X</resource></pkfields> makes the tag name "resource.X",
                    ' and SetInternalIds later cuts it back to "resource".
                    If oRequestedXML.Element("additionalinfo") IsNot Nothing AndAlso oRequestedXML.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oRequestedXML.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                        sTempSubItemId = oRequestedXML.Element("additionalinfo").Element("pkfields").Element("resource").Value
                    End If

                    If sTempSubItemId <> "" Then
                        sTempObjectName &= "." & sTempSubItemId
                    End If
                    If xmlNodeItem.NodeType = XmlNodeType.Element Then
                        oNewXMLDataItem = New XElement("r")
                        ' Field indexes tie each row to its field: resource 1, project 2, category
                        ' 3, worklocationgroup 4, workcodecategory 5, worklocation 6, workcode 7,
                        ' expensetype 8, currency 9, associatedtask 13, fixedfee 14.
                        setElement(oNewXMLDataItem, xmlNodeItem, "1", sTempObjectName)
                        If oNewXMLDataItem.HasAttributes Then
                            oXMLData.Add(oNewXMLDataItem)
                        ElseIf Me._Action = CPObjectAction.Add And Me.Resource.Id.Length = 0 Then
                            Me.Resource.Id = Me.mCPCon.AlbezoUserId
                        End If
                    End If
                Else
                    ' With no resource element at all, a new expense is owned by the connected
                    ' user unless Resource.Id was already set.
                    If Me._Action = CPObjectAction.Add And Me.Resource.Id.Length = 0 Then
                        Me.Resource.Id = Me.mCPCon.AlbezoUserId
                    End If
                End If
                ' Project follows the same pattern as resource, with its key field read from
                ' pkfields/project, but no default id is assigned.
                xmlNodeItem = oRequestedXML.Element("project")
                If Not xmlNodeItem Is Nothing Then
                    sTempObjectName = xmlNodeItem.Name.ToString
                    sTempSubItemId = String.Empty
                    If oRequestedXML.Element("additionalinfo") IsNot Nothing AndAlso oRequestedXML.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oRequestedXML.Element("additionalinfo").Element("pkfields").Element("project") IsNot Nothing Then
                        sTempSubItemId = oRequestedXML.Element("additionalinfo").Element("pkfields").Element("project").Value
                    End If
                    If sTempSubItemId <> "" Then
                        sTempObjectName &= "." & sTempSubItemId
                    End If
                    If xmlNodeItem.NodeType = XmlNodeType.Element Then
                        oNewXMLDataItem = New XElement("r")
                        setElement(oNewXMLDataItem, xmlNodeItem, "2", sTempObjectName)
                        If oNewXMLDataItem.HasAttributes Then
                            oXMLData.Add(oNewXMLDataItem)
                        End If
                    End If
                End If
                ' Tags without a key field pass no tag name, so setElement uses the element's own
                ' name.
                xmlNodeItem = oRequestedXML.Element("category")
                If Not xmlNodeItem Is Nothing Then
                    oNewXMLDataItem = New XElement("r")
                    setElement(oNewXMLDataItem, xmlNodeItem, "3")
                    If oNewXMLDataItem.HasAttributes Then
                        oXMLData.Add(oNewXMLDataItem)
                    End If
                End If
                xmlNodeItem = oRequestedXML.Element("worklocationgroup")
                If Not xmlNodeItem Is Nothing Then
                    oNewXMLDataItem = New XElement("r")
                    setElement(oNewXMLDataItem, xmlNodeItem, "4")
                    If oNewXMLDataItem.HasAttributes Then
                        oXMLData.Add(oNewXMLDataItem)
                    End If
                End If
                xmlNodeItem = oRequestedXML.Element("workcodecategory")
                If Not xmlNodeItem Is Nothing Then
                    oNewXMLDataItem = New XElement("r")
                    setElement(oNewXMLDataItem, xmlNodeItem, "5")
                    If oNewXMLDataItem.HasAttributes Then
                        oXMLData.Add(oNewXMLDataItem)
                    End If
                End If
                xmlNodeItem = oRequestedXML.Element("worklocation")
                If Not xmlNodeItem Is Nothing Then
                    oNewXMLDataItem = New XElement("r")
                    setElement(oNewXMLDataItem, xmlNodeItem, "6")
                    If oNewXMLDataItem.HasAttributes Then
                        oXMLData.Add(oNewXMLDataItem)
                    End If
                End If
                xmlNodeItem = oRequestedXML.Element("workcode")
                If Not xmlNodeItem Is Nothing Then
                    oNewXMLDataItem = New XElement("r")
                    setElement(oNewXMLDataItem, xmlNodeItem, "7")
                    If oNewXMLDataItem.HasAttributes Then
                        oXMLData.Add(oNewXMLDataItem)
                    End If
                End If
                xmlNodeItem = oRequestedXML.Element("expensetype")
                If Not xmlNodeItem Is Nothing Then
                    oNewXMLDataItem = New XElement("r")
                    setElement(oNewXMLDataItem, xmlNodeItem, "8")
                    If oNewXMLDataItem.HasAttributes Then
                        oXMLData.Add(oNewXMLDataItem)
                    End If
                End If
                xmlNodeItem = oRequestedXML.Element("currency")
                If Not xmlNodeItem Is Nothing Then
                    oNewXMLDataItem = New XElement("r")
                    setElement(oNewXMLDataItem, xmlNodeItem, "9")
                    If oNewXMLDataItem.HasAttributes Then
                        oXMLData.Add(oNewXMLDataItem)
                    End If
                End If
                ' The key field for associatedtask is read from pkfields/task, not from a node
                ' named after the element.
                xmlNodeItem = oRequestedXML.Element("associatedtask")
                If Not xmlNodeItem Is Nothing Then
                    sTempObjectName = xmlNodeItem.Name.ToString
                    sTempSubItemId = String.Empty
                    If oRequestedXML.Element("additionalinfo") IsNot Nothing AndAlso oRequestedXML.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oRequestedXML.Element("additionalinfo").Element("pkfields").Element("task") IsNot Nothing Then
                        sTempSubItemId = oRequestedXML.Element("additionalinfo").Element("pkfields").Element("task").Value
                    End If
                    If sTempSubItemId <> "" Then
                        sTempObjectName &= "." & sTempSubItemId
                    End If
                    If xmlNodeItem.NodeType = XmlNodeType.Element Then
                        oNewXMLDataItem = New XElement("r")
                        setElement(oNewXMLDataItem, xmlNodeItem, "13", sTempObjectName)
                        If oNewXMLDataItem.HasAttributes Then
                            oXMLData.Add(oNewXMLDataItem)
                        End If
                    End If
                End If
                xmlNodeItem = oRequestedXML.Element("fixedfee")
                If Not xmlNodeItem Is Nothing Then
                    oNewXMLDataItem = New XElement("r")
                    setElement(oNewXMLDataItem, xmlNodeItem, "14")
                    If oNewXMLDataItem.HasAttributes Then
                        oXMLData.Add(oNewXMLDataItem)
                    End If
                End If
            End If
            ' The stored procedure is called only when at least one row was built, so a request
            ' naming nothing to resolve returns Nothing.
            If oXMLData.HasElements Then
                oIdsLookup = New ApiLookup
                oIdsLookup.CPConnection = Me.mCPCon
                alParameters = New ArrayList
                alParameters.Add(New CPDBParameter("@XMLString", DbType.String, oXMLData.ToString))
                ' Trim returns "" for Nothing, so a missing or blank resource id is sent as
                ' _NULLGUID.
                If (Trim(Resource.Id).Length = 0) Then
                    alParameters.Add(New CPDBParameter("@ResourceId", DbType.String, _NULLGUID))
                Else
                    alParameters.Add(New CPDBParameter("@ResourceId", DbType.String, Resource.Id))
                End If
                DS = oIdsLookup.executeDataSet("API_GetIdsForExpense", alParameters, CommandType.StoredProcedure)
            End If


        Catch oExcept As Exception
            oCPEx.CopyError(oExcept, True)
        Finally
            Me.mCPEx.CopyError(oCPEx, False)
            Me.mCPEx.WriteLogs(False)
            oCPEx.Dispose()
            If oIdsLookup IsNot Nothing Then
                oIdsLookup = Nothing
            End If
        End Try
        ' Callers must handle Nothing here; SetInternalIds already checks for it.
        Return DS

    End Function

    ''' <summary>
    ''' Copies ids from the first table of the lookup result onto the matching properties. Each row
    ''' has a tagname and an id, and the markers "multirow" and "norow" become warnings instead of
    ''' assignments.
    ''' </summary>
    Private Sub SetInternalIds(ByVal dsIds As DataSet)
        Dim oCPEx As ApiException = Me.mCPEx.Clone()
        Dim sId As String = String.Empty
        Dim sTagName As String = String.Empty
        Try
            If Not dsIds Is Nothing Then
                Dim iCounter As Int16
                If dsIds.Tables.Count > 0 Then
                    If dsIds.Tables(0).Rows.Count > 0 Then
                        ' The counter is Int16, so the conversion overflows if the table has more
                        ' than 32768 rows.
                        For iCounter = 0 To CType(dsIds.Tables(0).Rows.Count - 1, Int16)
                            sTagName = dsIds.Tables(0).Rows(iCounter).Item("tagname").ToString.ToLower
                            ' Tag names are lowercased and cut at the first dot, so "project.X" or
                            ' "resource.a.b" are matched as "project" or "resource". Tags not
                            ' listed below are ignored.
                            sTagName = sTagName.Split(New Char() {"."c})(0)    ' to handle multiple subitemid like resource.subitem.subitem
                            sId = dsIds.Tables(0).Rows(iCounter).Item("id").ToString
                            ' A duplicate or missing name only warns, and the property keeps its
                            ' previous id.
                            If sId = "multirow" Then
                                oCPEx.SetWarnings(CPWarningType.NonUniqueName, "Can't get internal id for [" & sTagName & "] because duplicate name/userdefinedid exists in Albezo")
                            ElseIf sId = "norow" Then
                                oCPEx.SetWarnings(CPWarningType.InvalidName, "Can't get internal id for [" & sTagName & "] because name/userdefinedid doesn't exist in Albezo")
                            Else
                                Select Case sTagName
                                    Case "project"
                                        Me.Project.Id = sId
                                    Case "resource"
                                        'Jira 107: throw an exception when not able to resolve the expense owner. 
                                        If sId = String.Empty Then
                                            ' An empty resource id is recorded as an error, but
                                            ' the assignment below still runs and clears
                                            ' Resource.Id.
                                            oCPEx.SetError(CPErrorType.InvalidValue, "[Resource.Id]. Can't get unique internal id for [" & sTagName & "].", True, "")
                                        End If

                                        Me.Resource.Id = sId
                                    Case "category"
                                        Me.Category.Id = sId
                                    Case "expensetype"
                                        Me.ExpenseType.Id = sId
                                    Case "recoverabletax"
                                        Me.RecoverableTax.Id = sId

                                    Case "currency"
                                        Me.Currency.Id = sId
                                    Case "worklocationgroup"
                                        Me.WorkLocationGroup.Id = sId
                                    Case "worklocation"
                                        Me.WorkLocation.Id = sId
                                    Case "workcodecategory"
                                        Me.WorkCodeCategory.Id = sId
                                    Case "workcode"
                                        Me.WorkCode.Id = sId
                                    Case "associatedtask"
                                        Me.AssociatedTask.Id = sId
                                    Case "fixedfee"
                                        Me.FixedFee.Id = sId
                                End Select
                            End If
                        Next
                    End If
                End If
            End If
        Catch oExcept As Exception
            oCPEx.CopyError(oExcept, True)
        Finally
            Me.mCPEx.CopyError(oCPEx, False)
            Me.mCPEx.WriteLogs(False)
            oCPEx.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Turns one request element into the attributes of a lookup row: tagname, id, name, firstname,
    ''' lastname, userdefinedid, fieldindex, and subitemid when it is given. If nothing usable is
    ''' found, oNode is left without attributes, and GetInternalIds treats that as "do not send".
    ''' </summary>
    Private Sub setElement(ByRef oNode As XElement, ByVal xmlNodeItem As XElement, ByVal sFieldIndex As String, Optional ByVal sTagName As String = "", Optional ByVal sSubItemId As String = "")
        Dim oCPEx As ApiException = Me.mCPEx.Clone()
        Dim sTempId As String = String.Empty
        Dim sTempName As String = String.Empty
        Dim sTempFirstName As String = String.Empty
        Dim sTempLastName As String = String.Empty
        Dim sTempUDF As String = String.Empty
        Dim bValidId As Boolean

        Try
            ' Each optional child is trimmed; an absent child leaves its value empty.
            If Not xmlNodeItem.Element("id") Is Nothing Then
                sTempId = Trim(xmlNodeItem.Element("id").Value)
            End If
            If Not xmlNodeItem.Element("name") Is Nothing Then
                sTempName = Trim(xmlNodeItem.Element("name").Value)
            End If
            If Not xmlNodeItem.Element("firstname") Is Nothing Then
                sTempFirstName = Trim(xmlNodeItem.Element("firstname").Value)
            End If
            If Not xmlNodeItem.Element("lastname") Is Nothing Then
                sTempLastName = Trim(xmlNodeItem.Element("lastname").Value)
            End If
            If Not xmlNodeItem.Element("userdefinedid") Is Nothing Then
                sTempUDF = Trim(xmlNodeItem.Element("userdefinedid").Value)
            End If


            ' GetInternalIds passes a tag name only when it may carry a key-field suffix;
            ' otherwise the element name is used.
            If sTagName = "" Then
                sTagName = xmlNodeItem.Name.ToString
            End If

            'Perform some verification to be sure that the user returned a valid id and if not inform the user before attempting to find
            'an internal id.
            If sTempId.Length > 0 Then
                ' A valid resource id is applied directly to the expense. Because "resource" is
                ' not in the list below, the method then exits without building a row.
                If sTagName.ToLower() = "resource" Then
                    If COMUtility.IsValidId(sTempId, False) Then
                        Me.Resource.Id = sTempId
                    Else
                        oCPEx.SetError(CPErrorType.InvalidValue, "[Resource.Id]", True, "")
                    End If
                End If
                ' Matching uses IndexOf, so suffixed names such as "project.X" still match. Any
                ' other tag that carries an id exits here, and its id is not resolved through the
                ' lookup.
                If sTagName.IndexOf("project") <> -1 Or _
                    sTagName.IndexOf("category") <> -1 Or _
                    sTagName.IndexOf("worklocationgroup") <> -1 Or _
                    sTagName.IndexOf("workcodecategory") <> -1 Then
                    If Not COMUtility.IsValidId(sTempId, False) Then
                        oCPEx.SetError(CPErrorType.InvalidValue, "[" & sTagName & ".Id]", True, "")
                    End If
                    ' Set whenever one of these tags carries an id, valid or not, so a row is
                    ' still written for it.
                    bValidId = True
                Else
                    'If the tagname isn't equal to one of the ones we're interested in or that the user returned a good id
                    'then we can just return since we don't have anything to process.
                    Exit Sub
                End If
            End If

            'Perform some verification to be sure that the user returned at least one option to find the internal id for.
            'If that isn't the case then we have no reason to continue so return control to the calling routine.
            If sTempName.Length > 0 Or sTempUDF.Length > 0 Or sTempFirstName.Length > 0 And sTempLastName.Length > 0 Or bValidId Then
                ' VB evaluates And before Or, so a row is written for a name, a user-defined id, a
                ' first and last name given together, or a flagged id. A first name alone is not
                ' enough; for example, <category><name>Travel</name></category> gives tagname
                ' "category", name "Travel" and fieldindex "3".
                oNode.SetAttributeValue("tagname", sTagName)
                oNode.SetAttributeValue("id", sTempId)
                oNode.SetAttributeValue("name", sTempName)
                oNode.SetAttributeValue("firstname", sTempFirstName)
                oNode.SetAttributeValue("lastname", sTempLastName)
                oNode.SetAttributeValue("userdefinedid", sTempUDF)
                oNode.SetAttributeValue("fieldindex", sFieldIndex)
                ' GetInternalIds never passes this argument, so its rows carry any key field only
                ' in the dotted tag name.
                If sSubItemId.Length > 0 Then
                    oNode.SetAttributeValue("subitemid", sSubItemId)
                End If
            End If
        Catch ex As Exception
            oCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(oCPEx, False)
            Me.mCPEx.WriteLogs(False)
            oCPEx.Dispose()
        End Try
    End Sub
#End Region

End Class
