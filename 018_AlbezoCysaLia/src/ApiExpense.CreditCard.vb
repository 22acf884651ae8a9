' Resolves credit-card expense transactions to internal ids and serves expense lookup lists for
' the ApiExpense API class. GetInternalIdsForCreditCard tags each ccexpense with a fresh pid GUID
' and packs its resource and expense-type references into one XML batch for the
' API_GetIdsForExpense stored procedure. It hands the result rows to SetInternalIdsForCreditCard,
' which writes the ids back into the same transaction XML by matching each row's subitemid to a
' pid. WriteErrorLogs turns an error XML of transaction ids and semicolon-separated numbers into
' warnings. The Get methods validate ids, fetch a name-value list and return it as a DataSet with
' renamed columns, and every method works on a clone of mCPEx that it merges back in its Finally
' block.
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Albezo.BusinessBase

Imports Albezo.CommonServices

Imports Albezo.BusinessServices
Imports Albezo.CommonServices.Shared
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Albezo.Base.BusinessServices

Partial Public Class ApiExpense
    Inherits APIEntityBase
    Implements IExpenseBase


    ''' <summary>
    ''' Builds one lookup batch for all ccexpense children of oExpCCTransactions, runs it through
    ''' the stored procedure, and fills in resource and expensetype ids in place on the caller's
    ''' XElement. Returns 0 when no exception occurs, because iRowCount is only assigned in the
    ''' Catch, and -1 when one is caught.
    ''' </summary>
    Private Function GetInternalIdsForCreditCard(ByRef oExpCCTransactions As XElement, ByRef oValidateErrorXml As XElement) As Integer
        Dim oStackFrame As StackFrame = New StackFrame()
        ' Errors and logs for this call collect on a clone of mCPEx, so they can be merged into
        ' mCPEx as a unit in the Finally block.
        Dim oException As ApiException = mCPEx.Clone()

        Dim oElement, oChildElement, oConvertedElement As XElement
        Dim sTagName, sPKFieldName As String

        Dim oDs As DataSet = Nothing
        Dim oLookup As ApiLookup = Nothing
        Dim strXpath As String = String.Empty
        Dim udid As String = String.Empty
        Dim i16Index As Int16 = 1
        Dim iRowCount As Integer

        Dim sSQL As String = String.Empty
        Dim alParamList As ArrayList
        Dim intDefaultProjectSearchLength As Integer
        Dim sProjectSubItemId As String = String.Empty
        Dim sPID As String = String.Empty
        Dim index As Int16 = 1

        Try
            oException.SetSource(oStackFrame)
            oStackFrame = Nothing

            ' Collects one r element per reference to resolve, and is later serialized whole into
            ' the @XMLString parameter.
            oElement = XElement.Parse("<root></root>")
            If Not (oExpCCTransactions Is Nothing) Then

                For Each CheckItem As XElement In From Item In oExpCCTransactions.Elements("ccexpense") Where Not Item Is Nothing Select Item

                    ' A new GUID per transaction is the key that links stored-procedure result
                    ' rows back to this transaction, through the pid child added below.
                    sPID = Guid.NewGuid().ToString()

                    oChildElement = CheckItem.Element("resource")
                    If oChildElement IsNot Nothing Then
                        strXpath = "ccres"
                        udid = String.Empty
                        ' The pkfields/resource value is read from additionalinfo at collection
                        ' level, so the same suffix applies to every transaction in the batch. For
                        ' example, a value of code makes the tag ccres.code, while an empty or
                        ' missing value leaves plain ccres.
                        If oExpCCTransactions.Element("additionalinfo") IsNot Nothing AndAlso oExpCCTransactions.Element("additionalinfo").Element("pkfields") IsNot Nothing AndAlso oExpCCTransactions.Element("additionalinfo").Element("pkfields").Element("resource") IsNot Nothing Then
                            udid = oExpCCTransactions.Element("additionalinfo").Element("pkfields").Element("resource").Value
                        End If

                        If udid <> "" Then
                            strXpath = strXpath & "." & udid
                        End If

                        If oChildElement.NodeType = Xml.XmlNodeType.Element Then
                            oConvertedElement = New XElement("r")

                            ' setElement receives the 1-based transaction index, the tag and the
                            ' pid. The converted element is added only if setElement gave it
                            ' attributes, so a reference that yields nothing adds no row to the
                            ' batch.
                            setElement(oConvertedElement, oChildElement, i16Index.ToString(), strXpath, sPID)

                            If oConvertedElement.HasAttributes Then
                                oElement.Add(oConvertedElement)
                            End If
                        End If
                    End If

                    oChildElement = CheckItem.Element("expensetype")
                    If oChildElement IsNot Nothing Then
                        ' Produces ccexpensetype. Unlike the resource tag, it never takes a
                        ' pkfields suffix.
                        strXpath = "cc" & oChildElement.Name.ToString()
                        oConvertedElement = New XElement("r")
                        setElement(oConvertedElement, oChildElement, i16Index.ToString(), strXpath, sPID)
                        If oConvertedElement.HasAttributes Then
                            oElement.Add(oConvertedElement)
                        End If
                    End If


                    ' The pid element is what SetInternalIdsForCreditCard searches for with XPath,
                    ' so it must be added before that method runs. The index attribute mirrors the
                    ' counter passed to setElement, so the first transaction is 1, the second 2,
                    ' and so on.
                    CheckItem.Add(New XElement("pid", sPID))
                    CheckItem.SetAttributeValue("index", i16Index.ToString())

                    i16Index = i16Index + 1
                Next
            End If

            ' The procedure is called only when at least one reference was converted, so an empty
            ' or missing transaction list causes no database call.
            If (oElement.HasElements) Then
                oLookup = New ApiLookup()
                oLookup.CPConnection = mCPCon
                alParamList = New ArrayList()

                alParamList.Add(New CPDBParameter("@XMLString", DbType.String, oElement.ToString()))
                ' A blank or whitespace resource id is sent as _NULLGUID instead of an empty
                ' string.
                If (Trim(Resource.Id).Length = 0) Then
                    alParamList.Add(New CPDBParameter("@ResourceId", DbType.String, _NULLGUID))
                Else
                    alParamList.Add(New CPDBParameter("@ResourceId", DbType.String, Resource.Id))
                End If

                oDs = oLookup.executeDataSet("API_GetIdsForExpense", alParamList, CommandType.StoredProcedure)
                ' The result rows update oExpCCTransactions itself, which is why the caller sees
                ' the resolved ids in its own XElement.
                SetInternalIdsForCreditCard(oDs, oExpCCTransactions)
            End If

        Catch oException1 As Exception
            iRowCount = -1
            oException.CopyError(oException1)

        Finally
            ' Runs on success and failure alike: merges the clone's errors into mCPEx without the
            ' flag, writes mCPEx's logs, then disposes the clone.
            mCPEx.CopyError(oException, False)
            mCPEx.WriteLogs(False)
            oException.Dispose()

            If (oLookup IsNot Nothing) Then
                oLookup = Nothing
            End If
        End Try

        Return iRowCount
    End Function

    ''' <summary>
    ''' Walks the first table of the stored-procedure result and, for each row, finds the ccexpense
    ''' whose pid equals the row's subitemid. It then sets that transaction's resource/id or
    ''' expensetype/id. Rows with the sentinel ids multirow or norow produce warnings and leave the
    ''' XML unchanged.
    ''' </summary>
    Private Sub SetInternalIdsForCreditCard(ByVal ds As DataSet, ByRef oXmlDoc As XElement)
        Dim oException As ApiException = mCPEx.Clone()

        Dim sId As String = String.Empty
        Dim sTagName As String = String.Empty
        Dim nIdx As Int16 = 0
        Dim sPIVId As String = String.Empty
        Dim oRowItem As XElement
        Dim ChildElement As XElement
        Dim sNewNode As XElement
        Dim rusubitemid As String = String.Empty
        Dim ruf As String = String.Empty

        Try
            ' A null DataSet, no tables, or an empty first table does nothing.
            If (Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0) Then

                For nIdx = 0 To ds.Tables(0).Rows.Count - 1
                    sTagName = ds.Tables(0).Rows(nIdx).Item("tagname").ToString().ToLower()
                    ' Only the part before the first dot is kept, so a returned tag of CCRes.code
                    ' becomes ccres after lowercasing and matches the ccres branch.
                    sTagName = sTagName.Split(".")(0)

                    sId = ds.Tables(0).Rows(nIdx).Item("id").ToString()
                    ' subitemid carries back the pid GUID sent for the transaction, so the XPath
                    ' below finds the ccexpense that produced this row.
                    rusubitemid = ds.Tables(0).Rows(nIdx).Item("subitemid").ToString()
                    ruf = ds.Tables(0).Rows(nIdx).Item("fieldindex").ToString()

                    oRowItem = oXmlDoc.XPathSelectElement("//ccexpense[pid='" & rusubitemid & "']")

                    ' multirow means the reference matched several records and norow means it
                    ' matched none. Both are reported as warnings, not errors, and processing
                    ' continues with the next row.
                    If (sId = "multirow") Then
                        oException.SetWarnings(ApiWarnings.ProjectDuplicated, "Can't get internal id for [" & sTagName & "] because duplicate name/userdefinedid exists in Albezo. transactionid = [" & rusubitemid & "]")
                    ElseIf (sId = "norow") Then
                        oException.SetWarnings(ApiWarnings.ProjectNotExist, "Can't get internal id for [" & sTagName & "] because name/userdefinedid doesn't exist in Albezo. transactionid = [" & rusubitemid & "]")
                    Else
                        ' The id child is created when absent and overwritten when present, so
                        ' running the lookup again replaces earlier values instead of adding
                        ' duplicates.
                        If (sTagName = "ccres") Then
                            ChildElement = oRowItem.Element("resource").Element("id")
                            If (ChildElement Is Nothing) Then
                                sNewNode = New XElement("id")
                                sNewNode.Value = sId
                                oRowItem.Element("resource").Add(sNewNode)
                            Else
                                ChildElement.Value = sId
                            End If
                        ElseIf (sTagName = "ccexpensetype") Then
                            ChildElement = oRowItem.Element("expensetype").Element("id")
                            If (ChildElement Is Nothing) Then
                                sNewNode = New XElement("id")
                                sNewNode.Value = sId
                                oRowItem.Element("expensetype").Add(sNewNode)
                            Else
                                ChildElement.Value = sId
                            End If
                        End If
                    End If
                Next
            End If
        Catch oException1 As Exception
            ' Any exception, including one from a row whose transaction has no resource or
            ' expensetype child, is recorded on the clone, and the remaining rows are skipped.
            oException.CopyError(oException1, True)

        Finally
            mCPEx.CopyError(oException, False)
            mCPEx.WriteLogs(False)
            oException.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Parses an error XML of error elements, each with a transactionid and an errnums list. It
    ''' raises one warning per error number, tagged with the transaction id.
    ''' </summary>
    Private Sub WriteErrorLogs(sErrorXml As String)
        Dim oException As ApiException = mCPEx.Clone()
        oException.SetSource(New StackFrame())

        Dim xmlErrorDoc As XElement
        Dim eErrNumbers As String = String.Empty
        Dim aNumbers As String()
        Dim iNumber As Integer
        Dim sId As String = String.Empty

        Dim children As IEnumerable

        Try

            oException.SetLogs(CPLogLevelType.Params, sErrorXml, "xml string of the error")

            oException.SetLogs(CPLogLevelType.Method, "Begin ApiExpense.WriteErrorLogs", "WriteErrorLogs")

            ' The string is cleaned with CleanXMLString before parsing. A parse failure lands in
            ' the Catch, and no warnings are raised.
            xmlErrorDoc = XElement.Parse(COMUtility.CleanXMLString(sErrorXml))
            If Not xmlErrorDoc Is Nothing Then

                children = From errorNode As XElement In xmlErrorDoc.Elements("error") Select errorNode

                For Each errorNode As XElement In children
                    If errorNode IsNot Nothing Then
                        ' Assigning an XElement to a String uses its explicit string conversion. A
                        ' missing element gives Nothing, which VB compares equal to an empty
                        ' string, so an error without errnums is skipped.
                        sId = errorNode.Element("transactionid")
                        eErrNumbers = errorNode.Element("errnums")

                        If eErrNumbers <> "" Then

                            ' Entries are separated by semicolons and empty entries are ignored.
                            ' For example, 12;;34; raises warnings 12 and 34.
                            aNumbers = eErrNumbers.Split(";")
                            For x = 0 To aNumbers.Length - 1
                                If (Not aNumbers(x) = "") Then
                                    ' The string is converted implicitly to Integer. A non-numeric
                                    ' entry throws, which the Catch records, and later entries and
                                    ' errors are not processed.
                                    iNumber = aNumbers(x)
                                    oException.SetWarnings(iNumber, "Transaction id = " & sId)
                                End If
                            Next
                        End If
                    End If
                Next
            End If

        Catch oException1 As Exception
            sErrorXml = String.Empty
            oException.CopyError(oException1, True)

        Finally
            mCPEx.CopyError(oException, False)
            mCPEx.WriteLogs(False)
            oException.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns expense categories as a DataSet with columns Id and Name, or Nothing if an exception
    ''' is caught.
    ''' </summary>
    Public Overloads Function GetCategories(Optional ByVal sSearchString As String = "") As DataSet Implements IExpenseBase.GetCategories
        Dim oException As ApiException = mCPEx.Clone()

        oException.SetSource(New StackFrame())
        Dim o As ExpenseCategoryNameValueList
        Dim ds As DataSet = New DataSet()
        Dim nva As Csla.NameValueListBase(Of Guid, String).NameValuePair
        Dim nvl As List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)
        Dim adapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()

        oException.SetLogs(CPLogLevelType.Method, "Get expense category list.", "[GetCategories]")

        Try
            oException.SetLogs(CPLogLevelType.Params, sSearchString, "sSearchString:")
            validateConnection()

            ' The result limit is 5000 when MaxSearchResult is 0, otherwise one less than
            ' MaxSearchResult; for example, 100 gives 99.
            Dim i16 = CType(IIf(mCPCon.MaxSearchResult = 0, 5000, mCPCon.MaxSearchResult - 1), Int16)

            o = ExpenseCategoryNameValueList.GetList(sSearchString, i16, False)

            nvl = New List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)()

            adapter = New Csla.Data.ObjectAdapter()

            ' The name-value pairs are copied into a List so that ObjectAdapter.Fill can build a
            ' table from them.
            For Each nva In o
                nvl.Add(nva)
            Next

            adapter.Fill(ds, nvl)
            ' Only the first two columns the adapter created are renamed; any others keep the
            ' adapter's names.
            ds.Tables(0).Columns(0).ColumnName = "Id"
            ds.Tables(0).Columns(1).ColumnName = "Name"
            ' The Finally block still runs after this Return, so the clone is merged into mCPEx on
            ' success too.
            Return ds

        Catch oException1 As Exception
            GetCategories = Nothing
            oException.CopyError(oException1, True)

        Finally
            mCPEx.CopyError(oException, False)
            ' Unlike the other methods here, this writes the clone's logs and releases it by
            ' setting it to Nothing instead of calling Dispose.
            oException.WriteLogs(False)
            oException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns expense types, optionally limited to one category, as a DataSet whose four columns
    ''' come from the anonymous projection below.
    ''' </summary>
    Public Function GetTypes(Optional ByVal sCategoryId As String = "", Optional ByVal sSearchString As String = "") As DataSet
        Dim oException As ApiException = mCPEx.Clone()

        oException.SetSource(New StackFrame())
        Dim o As ExpenseTypeNameValueList
        Dim ds As DataSet = New DataSet()
        Dim adapter As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()
        Dim filterdata
        Dim i16 As Int16
        oException.SetLogs(CPLogLevelType.Method, "Get expense type list.", "[GetTypes]")

        Try
            oException.SetLogs(CPLogLevelType.Params, sCategoryId, "sCategoryId:")
            oException.SetLogs(CPLogLevelType.Params, sSearchString, "sSearchString:")

            ' The id check applies only when a category id is given, so an empty sCategoryId is
            ' accepted.
            If Not COMUtility.IsValidId(sCategoryId, False) And sCategoryId.Length > 0 Then
                oException.SetError(ApiErrors.InvalidId, "The CategoryId is not valid.", True, "")
            End If

            validateConnection()

            i16 = CType(IIf(mCPCon.MaxSearchResult = 0, 5000, mCPCon.MaxSearchResult - 1), Int16)

            If sCategoryId.Length <> 0 Then
                ' A given category id is parsed into a Guid. An empty one is passed as Guid.Empty,
                ' using the same limit rule as GetCategories.
                o = ExpenseTypeNameValueList.GetExpenseTypeForExpense(New Guid(sCategoryId), sSearchString, i16)
            Else
                o = ExpenseTypeNameValueList.GetExpenseTypeForExpense(Guid.Empty, sSearchString, i16)
            End If

            adapter = New Csla.Data.ObjectAdapter()
            ' The column names ExpenseCategoryId, ExpenseCategoryName, ExpenseTypeId and
            ' Description come from the properties of this projection, so no renaming follows the
            ' Fill.
            filterdata = (From item In o Select ExpenseCategoryId = item.Value.CategoryId, ExpenseCategoryName = item.Value.CategoryName, ExpenseTypeId = item.Value.TypeId, Description = item.Value.TypeName).ToList()
            adapter.Fill(ds, filterdata)
            Return ds

        Catch oException1 As Exception
            GetTypes = Nothing
            oException.CopyError(oException1, True)

        Finally
            mCPEx.CopyError(oException, False)
            oException.WriteLogs(False)
            oException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the work location groups for one project as a DataSet with columns
    ''' WorkLocationGroupId and Name, or Nothing if an exception is caught.
    ''' </summary>
    Public Overloads Function GetWorkLocationGroups(ByVal sProjectId As String, Optional ByVal sSearchString As String = "") As DataSet
        Dim oException As ApiException = mCPEx.Clone()
        oException.SetSource(New StackFrame())
        Dim oWorkLocationGroups As WorkLocationGroupNameValueList
        Dim dso As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()
        Dim ds As DataSet = New DataSet()
        Dim CollectionItem As Csla.NameValueListBase(Of Guid, String).NameValuePair
        Dim CollectionItems As List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)

        oException.SetLogs(CPLogLevelType.Method, "Get work location group list.", "[GetWorkLocationGroups]")

        Try
            oException.SetLogs(CPLogLevelType.Params, sProjectId, "sProjectId: ")

            ' Unlike the category id in GetTypes, the project id is always checked, with no
            ' exemption for an empty value.
            If Not COMUtility.IsValidId(sProjectId, False) Then
                oException.SetError(ApiErrors.InvalidId, "The ProjectId is not valid.", True, "")
            End If

            ' An id that is not a valid Guid makes the Guid constructor throw, and the Catch
            ' handles it.
            oWorkLocationGroups = WorkLocationGroupNameValueList.GetWorkLocationGroupsForExpense(New Guid(sProjectId), sSearchString)

            CollectionItems = New List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)()
            dso = New Csla.Data.ObjectAdapter()
            For Each CollectionItem In oWorkLocationGroups
                CollectionItems.Add(CollectionItem)
            Next
            dso.Fill(ds, CollectionItems)
            ds.Tables(0).Columns(0).ColumnName = "WorkLocationGroupId"
            ds.Tables(0).Columns(1).ColumnName = "Name"
            Return ds

        Catch oException1 As Exception
            GetWorkLocationGroups = Nothing
            oException.CopyError(oException1, True)

        Finally
            mCPEx.CopyError(oException, False)
            mCPEx.WriteLogs(False)
            oException.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the work locations for a project and work location group as a DataSet with columns
    ''' WorkLocationId and Name. Both ids must pass the id check and parse as Guids.
    ''' </summary>
    Public Overloads Function GetWorkLocations(ByVal sProjectId As String, ByVal sWorkLocationGroupId As String, Optional ByVal sSearchString As String = "") As DataSet
        Dim oException As ApiException = mCPEx.Clone()
        oException.SetSource(New StackFrame())
        Dim oWorkLocations As WorkLocationNameValueList
        Dim dso As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()
        Dim ds As DataSet = New DataSet()
        Dim CollectionItem As Csla.NameValueListBase(Of Guid, String).NameValuePair
        Dim CollectionItems As List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)

        oException.SetLogs(CPLogLevelType.Method, "Get work location list.", "[GetWorkLocations]")

        Try
            oException.SetLogs(CPLogLevelType.Params, sProjectId, "sProjectId: ")
            oException.SetLogs(CPLogLevelType.Params, sWorkLocationGroupId, "sWorkLocationGroupId: ")

            If Not COMUtility.IsValidId(sProjectId, False) Then
                oException.SetError(ApiErrors.InvalidId, "The ProjectId is not valid.", True, "")
            End If

            If Not COMUtility.IsValidId(sWorkLocationGroupId, False) Then
                oException.SetError(ApiErrors.InvalidId, "The WorkLocationGroupId is not valid.", True, "")
            End If

            ' The search string is passed through unchanged. No result limit is applied here,
            ' unlike the category and type lookups.
            oWorkLocations = WorkLocationNameValueList.GetWorkLocationForExpense(New Guid(sProjectId), New Guid(sWorkLocationGroupId), sSearchString)

            CollectionItems = New List(Of Csla.NameValueListBase(Of Guid, String).NameValuePair)()
            dso = New Csla.Data.ObjectAdapter()
            For Each CollectionItem In oWorkLocations
                CollectionItems.Add(CollectionItem)
            Next
            dso.Fill(ds, CollectionItems)
            ds.Tables(0).Columns(0).ColumnName = "WorkLocationId"
            ds.Tables(0).Columns(1).ColumnName = "Name"
            Return ds

        Catch oException1 As Exception
            GetWorkLocations = Nothing
            oException.CopyError(oException1, True)

        Finally
            mCPEx.CopyError(oException, False)
            mCPEx.WriteLogs(False)
            oException.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the work code categories for a project as a DataSet with columns WorkCodeCategoryId
    ''' and Name, or Nothing if an exception is caught.
    ''' </summary>
    Public Function GetWorkCodeCategories(ByVal sProjectId As String, Optional ByVal sSearchString As String = "") As System.Data.DataSet
        Dim oException As ApiException = mCPEx.Clone()
        oException.SetSource(New System.Diagnostics.StackFrame())

        Dim oWorkCodeCategories As Albezo.CommonServices.Shared.NameValueLists.WorkCodeCategoriesNameValueList
        ' In this method and in GetWorkCodes, dso is the DataSet and ds is the adapter, the
        ' reverse of the names in the work location methods.
        Dim dso As System.Data.DataSet = New System.Data.DataSet()
        Dim ds As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()
        Dim CollectionItem As Csla.NameValueListBase(Of System.Guid, String).NameValuePair
        Dim CollectionItems As System.Collections.Generic.List(Of Csla.NameValueListBase(Of System.Guid, String).NameValuePair)

        oException.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, "Get work code category list.", "[GetWorkCodeCategories]")

        Try
            oException.SetLogs(CPLogLevelType.Params, sProjectId, "sProjectId: ")

            If Not COMUtility.IsValidId(sProjectId, False) Then
                oException.SetError(CysaLia.ApiErrors.InvalidId, "The ProjectId is not valid.", True, "")
            End If

            ' The project id is parsed into a Guid here, so an invalid value that gets past the
            ' check above throws into the Catch.
            oWorkCodeCategories = WorkCodeCategoriesNameValueList.GetWorkCodeCategoriesForExpense(New System.Guid(sProjectId), sSearchString)

            CollectionItems = New System.Collections.Generic.List(Of Csla.NameValueListBase(Of System.Guid, String).NameValuePair)()
            ds = New Csla.Data.ObjectAdapter()
            For Each CollectionItem In oWorkCodeCategories
                CollectionItems.Add(CollectionItem)
            Next
            ds.Fill(dso, CollectionItems)
            dso.Tables(0).Columns(0).ColumnName = "WorkCodeCategoryId"
            dso.Tables(0).Columns(1).ColumnName = "Name"
            Return dso

        Catch oException1 As Exception
            GetWorkCodeCategories = Nothing
            oException.CopyError(oException1, True)

        Finally
            mCPEx.CopyError(oException, False)
            mCPEx.WriteLogs(False)
            oException.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the work codes for a project and work code category as a DataSet with columns
    ''' WorkCodeId and Name. Both ids must pass the id check and parse as Guids.
    ''' </summary>
    Public Function GetWorkCodes(ByVal sProjectId As String, ByVal sWorkCodeCategoryId As String, Optional ByVal sSearchString As String = "") As System.Data.DataSet
        Dim oException As ApiException = mCPEx.Clone()
        oException.SetSource(New System.Diagnostics.StackFrame())

        Dim oWorkCodes As Albezo.CommonServices.Shared.NameValueLists.WorkCodesNameValueList
        Dim dso As System.Data.DataSet = New System.Data.DataSet()
        Dim ds As Csla.Data.ObjectAdapter = New Csla.Data.ObjectAdapter()
        Dim CollectionItem As Csla.NameValueListBase(Of System.Guid, String).NameValuePair
        Dim CollectionItems As System.Collections.Generic.List(Of Csla.NameValueListBase(Of System.Guid, String).NameValuePair)

        oException.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Method, "Get work code list.", "[GetWorkCodes]")

        Try
            oException.SetLogs(CPLogLevelType.Params, sProjectId, "sProjectId: ")
            oException.SetLogs(CPLogLevelType.Params, sWorkCodeCategoryId, "sWorkCodeCategoryId: ")

            If Not COMUtility.IsValidId(sProjectId, False) Then
                oException.SetError(CysaLia.ApiErrors.InvalidId, "The ProjectId is not valid.", True, "")
            End If

            If Not COMUtility.IsValidId(sWorkCodeCategoryId, False) Then
                oException.SetError(CysaLia.ApiErrors.InvalidId, "The WorkCodeCategoryId is not valid.", True, "")
            End If

            ' The category Guid limits the result to one work code category, and the search string
            ' is passed through unchanged.
            oWorkCodes = WorkCodesNameValueList.GetWorkCodesForExpense(New System.Guid(sProjectId), New Guid(sWorkCodeCategoryId), sSearchString)

            CollectionItems = New System.Collections.Generic.List(Of Csla.NameValueListBase(Of System.Guid, String).NameValuePair)()
            ds = New Csla.Data.ObjectAdapter()
            For Each CollectionItem In oWorkCodes
                CollectionItems.Add(CollectionItem)
            Next
            ' The adapter fills the DataSet from the copied pairs, and the first two columns are
            ' then renamed for callers.
            ds.Fill(dso, CollectionItems)
            dso.Tables(0).Columns(0).ColumnName = "WorkCodeId"
            dso.Tables(0).Columns(1).ColumnName = "Name"
            Return dso

        Catch oException1 As Exception
            GetWorkCodes = Nothing
            oException.CopyError(oException1, True)

        Finally
            mCPEx.CopyError(oException, False)
            mCPEx.WriteLogs(False)
            oException.Dispose()
        End Try
    End Function

End Class
