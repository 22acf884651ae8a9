' Exposes expense operations that take XML or ids, map them onto expense entities and return
' numeric result codes, DataSets or XML strings. CreateByXML builds a fresh ApiExpense, feeds the
' XML through SetPropertiesByXML and then Add, and SetPropertiesByXML splits out UDF and bypass
' flags before mapping the rest. GetUDFCodeOptions reads the current UDF XML (sxmlUDF) and the
' field values in mCPVars, so what it returns depends on what was loaded or set before it is
' called. Every public method works on a clone of mCPEx and merges the clone back in its Finally
' block, so errors and logs collect on the instance even when the call fails.
Imports System.Linq
Imports System.Text
Imports System.Xml.Linq
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.[Shared].NameValueLists
Imports System.Data.SqlClient

Partial Public Class ApiExpense
    Inherits APIEntityBase
    Implements Base.BusinessBase.IExpenseBase




    ''' <summary>
    ''' Loads a dataset with all the Expense in the database or does a query to load just a subset.
    ''' </summary>
    ''' <returns>A DataSet object containing the expenses.</returns>
    Public Function GetExpenseList(Optional iRetRows As Short = -1, Optional sCustomerId As String = "",
    Optional sEngagementId As String = "",
    Optional sProjectId As String = "",
    Optional sResourceId As String = ""
    ) As DataSet
        ' The stack frame tags the cloned exception with this method as the source of its log and
        ' error entries.
        Dim sf As New StackFrame()
        Dim cpex = mCPEx.Clone
        cpex.SetSource(sf)

        cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(iRetRows), "iRetRows:")

        'Make sure that we return at least an empty dataset
        Dim ds As New System.Data.DataSet
        Dim da As New Csla.Data.ObjectAdapter()

        Dim dt As Object = Nothing

        ' The result starts as Nothing so that every path that does not reach the assignment after
        ' Fill returns Nothing.
        GetExpenseList = Nothing

        Try
            validateConnection()

            ' Each optional id string is turned into a Guid filter before the query; iRetRows of
            ' -1 is the default passed through unchanged.
            Dim nameValueList As ExpenseReportListNameValueList = Albezo.CommonServices.[Shared].NameValueLists.ExpenseReportListNameValueList.GetExpenseListByOptionalParams(iRetRows, COMUtility.String2Guid(sCustomerId, False), COMUtility.String2Guid(sEngagementId, False), COMUtility.String2Guid(sProjectId, False), COMUtility.String2Guid(sResourceId, False), Nothing)
            ' The anonymous type's property names become the DataTable column names, so
            ' ExpenseTypeId is exposed as ExpenseType and ExpenseDescription as Description;
            ' renaming a member here renames the column callers read.
            dt = (From item In nameValueList Select item.Value.ExpenseId, item.Value.CustomerId, item.Value.EngagementId, item.Value.ProjectId, item.Value.ResourceId, item.Value.CategoryId, ExpenseType = item.Value.ExpenseTypeId, item.Value.ExpenseDate, Description = item.Value.ExpenseDescription, item.Value.Billable, item.Value.Quantity, item.Value.UnitPrice, item.Value.TaxAmount, item.Value.CurrencyCode, item.Value.ExchangeRate, item.Value.Editable, item.Value.SubmittedForApproval, item.Value.ExpenseReportId, item.Value.ReimburableExpense).ToList()
            ' The CSLA ObjectAdapter builds a table in ds from the public properties of the
            ' projected items.
            da.Fill(ds, dt)

            GetExpenseList = ds
        Catch ex As Exception
            GetExpenseList = Nothing
            cpex.CopyError(ex, True)
        Finally
            ' Errors gathered on the clone are merged into the instance's mCPEx, so callers see
            ' them even though the function returned Nothing.
            mCPEx.CopyError(cpex, False)
            cpex.WriteLogs(False)
            cpex = Nothing
        End Try
    End Function

    ''' <summary>
    '''Creates the pmexpense record with XML data.
    ''' </summary>
    ''' <param name="sXML"> A string containing a properly formed xml which specify the expense values.
    ''' </param>
    ''' <param name="sId">By reference, on return contains the new expenseid.
    ''' </param>
    ''' <returns>0 if successful
    ''' Otherwise: a negative value, or a positive value > 2000 (warning)  </returns>
    Public Function CreateByXML(ByVal sXML As String, Optional ByRef sId As String = "") As Integer Implements Base.BusinessBase.IExpenseBase.CreateByXML
        Dim expx As ApiException = mCPEx.Clone
        Dim sf As New StackFrame()
        Dim xDoc As XElement
        ' A separate ApiExpense receives the values, so a failed create leaves this instance's own
        ' properties untouched.
        Dim exp As New ApiExpense
        Dim sExpenseId As String = String.Empty
        ' -9 is the result when the XML has no child elements or an exception is thrown before a
        ' code is assigned.
        Dim iRet As Integer = -9

        Try
            expx.SetSource(sf)
            sf = Nothing

            ' Marking the new object as Create keeps SetPropertiesByXML from running its
            ' Modify-only lookup of an existing expenseid.
            exp._Action = CPObjectAction.Create
            expx.SetLogs(CPLogLevelType.Parameter, "sXML", "")
            expx.SetLogs(CPLogLevelType.Entry, "Begin ApiExpense.CreateByXML", "CreateByXML")

            ' XElement.Parse never returns Nothing: it either yields the root element or throws,
            ' and a throw is caught below with the result left at -9.
            xDoc = XElement.Parse(COMUtility.CleanXMLString(sXML))
            ' The child object shares this instance's connection and client culture, which Add and
            ' the UDF lookups depend on.
            exp.CPConnection = mCPCon
            exp.CPClientCulture = mClientCulture

            If Not xDoc Is Nothing And xDoc.HasElements Then
                ' Passing True as bNotInitialize skips initial(), so the freshly constructed
                ' object's defaults are kept and then overwritten by the XML values.
                iRet = exp.SetPropertiesByXML(xDoc.ToString, True)
                ' Add runs only when the properties were set without error, and it returns the new
                ' id through the ByRef sId.
                If iRet = 0 Then iRet = exp.Add(sId) Else expx.SetError(iRet, "Error in CreateByXML.", True, "")

                If iRet <> 0 Then
                    expx.SetError(iRet, "Error in CreateByXML", True, "")
                Else
                    expx.SetLogs(CPLogLevelType.Entry, "Successful creating expense: " & exp.Description, "Create Expense")
                End If
            End If
        Catch ex As Exception
            expx.CopyError(ex, True)
        Finally
            ' Assigning the result inside Finally makes the method return iRet on every path,
            ' including the -9 left by an exception.
            CreateByXML = iRet
            ' The child object's errors are merged before the clone's, so both the entity-level
            ' and the method-level messages reach the caller's mCPEx.
            mCPEx.CopyError(exp.mCPEx, False)
            mCPEx.CopyError(expx, False)
            mCPEx.WriteLogs(False)
            expx.Dispose()

            xDoc = Nothing
            exp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Translates an Xml to populate a PMExpense Entity
    ''' </summary>
    ''' <param name="sXML"></param>
    ''' <param name="bNotInitialize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SetPropertiesByXML(sXML As String, Optional bNotInitialize As Boolean = True) As Integer
        Dim ex As ApiException = mCPEx.Clone
        Dim sf As New StackFrame()
        Dim xDoc As XElement
        Dim sTemp As String = String.Empty

        Dim iRet As Integer = -9
        Dim dsIds As DataSet = Nothing

        Try
            ex.SetSource(sf)
            sf = Nothing

            ' A wrapping root element is stripped: "<root><expense>…</expense></root>" becomes
            ' "<expense>…</expense>". If the wrapper held more than one child element, the
            ' remaining text has several top-level elements, Parse throws, and -9 is returned.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            xDoc = XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' The internal ids are read from the unwrapped text now, but SetInternalIds applies
            ' them only after xmlNodeToEntity has mapped the plain values.
            dsIds = GetInternalIds(sXML)

            ' With the default of True, existing property values are kept and only the elements
            ' present in the XML change them.
            If Not bNotInitialize Then
                initial()
            End If

            ' In Modify mode, the id comes from an expenseid element, or from the current
            ' ExpenseId when that element is missing or blank.
            If Not xDoc Is Nothing AndAlso _Action = CPObjectAction.Modify Then
                If Not xDoc.Element("expenseid") Is Nothing Then
                    sTemp = xDoc.Element("expenseid").Value
                End If

                If Trim(sTemp).Length = 0 Then sTemp = ExpenseId

                If sTemp.Length > 0 Then
                    If COMUtility.IsValidId(sTemp, False) Then
                        ' An id that is well formed but not found in the database records -10 on
                        ' the clone and is still assigned, so the remaining elements are mapped
                        ' anyway.
                        If Not Exists(sTemp) Then
                            iRet = -10
                            ex.SetError(iRet, "The expense cannot be found.", True, "")
                        End If
                        Me.ExpenseId = sTemp
                    Else
                        iRet = -7
                        ex.SetError(iRet, "Invalid ExpenseId.", True, "")
                    End If
                End If
            End If

            Dim oDoc As New Xml.XmlDocument
            ' The LINQ element is converted to an XmlNode because xmlNodeToEntity works on the
            ' System.Xml DOM.
            xmlNodeToEntity(oDoc.ReadNode(xDoc.CreateReader()), False)

            ' Each of these flags is set only when the element exists and has text:
            ' <exchangerate>1.2</exchangerate> sets it, but <exchangerate/> leaves it as it was.
            If Not xDoc.Element("exchangerate") Is Nothing Then
                If xDoc.Element("exchangerate").Value.Length > 0 Then
                    _bExchangeRateUserInput = True
                End If
            End If

            If Not xDoc.Element("billable") Is Nothing Then
                If xDoc.Element("billable").Value.Length > 0 Then
                    _bBillableInput = True
                End If
            End If

            If Not xDoc.Element("quantity") Is Nothing Then
                If xDoc.Element("quantity").Value.Length > 0 Then
                    _bQuantityInput = True
                End If
            End If

            If Not xDoc.Element("unitprice") Is Nothing Then
                If xDoc.Element("unitprice").Value.Length > 0 Then
                    _bUnitPriceInput = True
                End If
            End If

            If Not xDoc.Element("taxamount") Is Nothing Then
                If xDoc.Element("taxamount").Value.Length > 0 Then
                    _bTaxAmountInput = True
                End If
            End If

            Dim xmlTemp As XElement
            Dim xmlDoc As System.Xml.XmlNode
            Dim xmlAdditional As System.Xml.XmlNode
            Dim objAPILksp As ApiLookup

            ' A non-numeric bypassmetadatacheck value is passed on with bIsValid False, and the
            ' element is then removed so the UDF steps below no longer see it.
            If Not xDoc.Element("bypassmetadatacheck") Is Nothing Then
                Dim sCheck As String = String.Empty
                Dim bIsValid As Boolean = True

                sCheck = xDoc.Element("bypassmetadatacheck").Value

                If Not IsNumeric(sCheck) Then
                    bIsValid = False
                End If

                Me.BypassMetadataCheck = BypassMetadataCheckConvert(sCheck, bIsValid)
                xDoc.Element("bypassmetadatacheck").Remove()
            Else
                ' Without the element the check is reset to None, so a bypass set on an earlier
                ' call does not carry over.
                Me.BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.None
            End If

            ' Applied after the generic mapping, so the values resolved by GetInternalIds are the
            ' last ones written by this step.
            SetInternalIds(dsIds)

            xmlAdditional = Nothing
            objAPILksp = New ApiLookup

            ' The udf element is passed to GetUDFCodeByDescription as a DOM node, together with
            ' additionalinfo when present, and the node is read back afterwards; whatever it then
            ' holds replaces the original udf element in xDoc.
            If Not xDoc.Element("udf") Is Nothing Then

                If Not xDoc.Element("additionalinfo") Is Nothing Then
                    xmlAdditional = New Xml.XmlDocument().ReadNode(xDoc.Element("additionalinfo").CreateReader)
                End If

                objAPILksp.CPConnection = mCPCon

                xmlDoc = New Xml.XmlDocument().ReadNode(xDoc.Element("udf").CreateReader)
                objAPILksp.GetUDFCodeByDescription(xmlDoc, xmlAdditional)
                xmlTemp = XElement.Parse(xmlDoc.OuterXml.ToString)
                xDoc.Element("udf").ReplaceWith(xmlTemp)
            End If

            xmlTemp = Nothing
            xmlDoc = Nothing
            xmlAdditional = Nothing
            objAPILksp = Nothing

            ' The first UDF block is stored as it is in sxmlUDF. Later blocks are merged into the
            ' stored XML with TransformUDFXml, and the element is then removed from xDoc.
            If Not xDoc.Element("udf") Is Nothing Then
                Dim xeUDF As XElement = xDoc.Element("udf")

                If sxmlUDF = "" Then
                    sxmlUDF = xDoc.Element("udf").ToString
                Else
                    sxmlUDF = COMUtility.TransformUDFXml(xDoc.Element("udf").ToString, sxmlUDF, mCPEx)
                End If
                xeUDF.Remove()
            End If

            ' Restores the id found earlier if nothing during mapping left ExpenseId set, so a
            ' following Modify still targets the same expense.
            If _Action = CPObjectAction.Modify AndAlso Len(ExpenseId) = 0 Then ExpenseId = sTemp

            iRet = 0
        Catch e As Exception
            ex.CopyError(e, True)
        Finally
            mCPEx.CopyError(ex, False)
            mCPEx.WriteLogs(False)
            ex.Dispose()

            xDoc = Nothing
        End Try

        Return iRet
    End Function

    ''' <summary> 
    ''' Get Expense by UDF Value. Currently supporting UDF of type 20, 24, 34 and 47.
    ''' </summary>
    ''' <param name="sUDFField">The specified UDF column name</param>
    ''' <param name="sUDFValue">The specified UDF Value. If the UDF value is BOOL or LIST, please use the API value not the formatted value;
    ''' for examples: cpbool_0/false, cpbool_1/true, clv_UOf4V8pupQcr9H007nciep4l7HDEvN+n4uC+2c2wP4U=/High. For other type of UDF, value will be the 
    ''' same as entered at Albezo ui</param> 
    ''' <returns>the id of the matching Expense.</returns>
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim sf As New StackFrame()
        Dim cpex = mCPEx.Clone()
        Dim objCPDS As New DataSet
        Dim objLookup As ApiLookup = New ApiLookup
        Dim sId As String = String.Empty

        Try
            cpex.SetSource(sf)
            sf = Nothing

            cpex.SetLogs(CPLogLevelType.Parameter, sUDFField, "sUDFField: ")
            cpex.SetLogs(CPLogLevelType.Parameter, sUDFValue, "sUDFValue: ")

            ' An empty field name or value records error -7. Because Or evaluates both sides, both
            ' lengths are checked every time.
            If Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then
                cpex.SetError(-7, "", True, "")
            End If

            objLookup.CPConnection = mCPCon
            sId = objLookup.GetIdByUDFText(CPEntity.Expense, sUDFField, sUDFValue)
            ' A lookup failure is copied into the clone and the id is cleared, so the caller gets
            ' an empty string and not a partial result.
            If objLookup.CPException.HasError Then
                cpex.CopyError(objLookup.CPException, False)
                sId = ""
            End If

        Catch ex As Exception
            ' Any unexpected exception also yields an empty string, so callers test for "" and
            ' then read mCPEx for the reason.
            sId = ""
            cpex.CopyError(ex, True)
        Finally
            mCPEx.CopyError(cpex, False)
            mCPEx.WriteLogs(False)
            cpex.Dispose()

            objLookup = Nothing
        End Try

        Return sId
    End Function

    ''' <summary>
    '''   You can use this method to delete an expense.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer
        Dim iRet As Integer
        Dim sf As New StackFrame
        Dim cpex = mCPEx.Clone()
        Dim expense As BusinessServices.Expense.ExpenseEntity

        cpex.SetSource(sf)
        ' The action is set before the Try block, so the object reports Delete even when the call
        ' fails right away.
        mAction = CPObjectAction.Delete

        Try
            InitializeGlobalContext()

            ' -1 is the default failure code for every branch that does not set a more specific
            ' one.
            iRet = -1
            ' A passed id replaces the current ExpenseId; with no argument, the expense already
            ' loaded on this instance is deleted.
            If Len(sId) > 0 Then Me.ExpenseId = sId
            cpex.SetLogs(CPLogLevelType.Parameter, Me.ExpenseId, "ExpenseId:")

            ' An invalid id records -7, but execution goes on: if the string is not a Guid, New
            ' Guid throws FormatException, the general handler below catches it, and the result
            ' becomes -1.
            If COMUtility.IsValidId(Me.ExpenseId, False) = False Then
                iRet = -7
                cpex.SetError(-7, "[ExpenseId]:" & Me.ExpenseId, True, "")
            End If

            validateConnection()

            expense = Albezo.BusinessServices.Expense.ExpenseEntity.GetExpense(New Guid(Me.ExpenseId))
            ' The CSLA Delete call only marks the entity, and nothing is removed from the database
            ' until Save runs.
            expense.Delete()

            ' IsDeleted is false when the entity refused the deletion, and its broken rules are
            ' then reported as the error text.
            If expense.IsDeleted Then
                Try

                    expense.Save()

                    iRet = 0
                    cpex.SetLogs(CPLogLevelType.Exit, CStr(iRet), "Delete Expense successfully:")
                Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is CommonServices.BO.RecordNotDeletedWarning
                    iRet = -1
                    cpex.SetError(-1538, "Delete expense failed", False, "")
                End Try
            Else

                Dim cResults As New System.Text.StringBuilder
                For Each br As Csla.Rules.BrokenRule In expense.GetAllBrokenRules
                    ' Each broken rule adds one line, for example "RuleName: X Description: Y", so
                    ' the error message lists every rule that failed.
                    cResults.AppendFormat("RuleName: {0} Description: {1}", br.RuleName, br.Description)
                    cResults.AppendLine()
                Next
                iRet = -1
                cpex.SetError(iRet, cResults.ToString, False, "")

            End If

        Catch cex As Csla.DataPortalException When TypeOf cex.BusinessException Is CommonServices.BO.RecordNotFoundException
            iRet = -1538
            cpex.SetError(iRet, "Delete expense failed", True, "")
        Catch ex As Csla.DataPortalException
            cpex.CopyError(ex, False)
            iRet = -1
        Catch ex As Exception
            iRet = -1
            cpex.CopyError(ex, True)
        Finally
            ' The return value is set in Finally, so each Catch branch only has to set iRet.
            Delete = iRet

            mCPEx.CopyError(cpex, False)
            cpex.WriteLogs(False)
            cpex.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Get selected expense udf values.
    ''' </summary>
    ''' <param name="retOption">Optional, Specify what format of the returned data, either "Formatted" (by default) or "XML".  If "formatted", return type will be flattern. Both field label and the corresponding value will be return.
    ''' If "XML", then return type will be in the format of CPUDF fields.</param>
    '''  <returns>Based on retOption: return either formatted or XML (CPUDF) string from standard database fields cpudf1 thru cpudf100</returns>
    ''' <remarks>To use this method, can pass only retOption.  If it is xml, return type will be in this format, Otherwise (formatted), only label and the corresponding values will be return.
    ''' Example of formatted UDF: 
    '''<root>
    '''  <Field1_Label>Value1</Field1_Label>
    '''  <Field2_Label>Value2</Field2_Label>
    '''  ....
    '''</root>
    ''' </remarks>
    Public Function GetUDF(Optional retOption As CPUDFReturnType = CPUDFReturnType.Formatted, Optional actionResourceId As String = "") As String Implements Albezo.Base.BusinessBase.IExpenseBase.GetUDF
        Dim sf As New StackFrame

        Dim cpex = mCPEx.Clone
        cpex.SetSource(sf)

        Dim sXML As String = ""

        Try
            ' The enum is logged as its numeric value through CByte.
            cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, CStr(CByte(retOption)), "[retOption]:")
            Dim udf As ApiUDF2 = New ApiUDF2()
            udf.Entity = CPEntity.Expense
            ' EntityId is set only when an expense id exists, so an expense that has not been
            ' loaded is queried with the ApiUDF2 default.
            If Len(ExpenseId) > 0 Then udf.EntityId = ExpenseId
            cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, udf.EntityId, "[EntityId]:")

            cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, actionResourceId, "[actionResourceId]:")
            udf.ResourceId = actionResourceId

            validateConnection()

            udf.CPConnection = mCPCon
            udf.CPClientCulture = Me.mClientCulture

            ' The current action is passed on, so the UDF reader knows whether this expense is
            ' being created or modified.
            udf._Action = _Action

            sXML = udf.GetUDF(retOption)
            ' The returned XML is cached on the instance, where GetUDFCodeOptions and the UDF save
            ' path can pick it up.
            Me._sxmlUDF = sXML
            udf = Nothing
        Catch ex As Exception
            sXML = ""
            cpex.CopyError(ex, True)
        Finally
            mCPEx.CopyError(cpex, False)
            cpex.WriteLogs(False)
            cpex = Nothing
        End Try

        GetUDF = sXML
    End Function

    ''' <summary>
    ''' Returns the list of options for a selected code. 
    ''' </summary> 
    ''' <param name="sCodeName">user defined column name</param>
    ''' <param name="sSearchString">optional,default is Nothing, to search for codes that match the first characters in a search string. 
    ''' &lt;br> Allow wildcard characters like % or _, to denote a wildcard characters. Other wildcard characters that are not used to 
    ''' denote a wildcard must be escaped with a preceding \ (backslash). Also, in cases where Albezo data entry format has 
    ''' automatic preceding % applied (such as Customer Code, then the % must be added. In this case, the xsd:string type must be used.
    ''' </param> 
    '''<returns> A string contains a xml of code option values, if user defined column with code name sCodeName does not exist, empty xml will be reutrn </returns>
    Public Function GetUDFCodeOptions(ByVal sCodeName As String, Optional ByVal sSearchString As String = "") As String Implements Albezo.Base.BusinessBase.IExpenseBase.GetUDFCodeOptions
        Dim sXML As String

        Dim sf As New StackFrame
        Dim cpex As ApiException = Me.mCPEx.Clone()

        Dim bRet As Boolean

        cpex.SetSource(sf)
        sXML = String.Empty

        Try
            cpex.SetLogs(CPLogLevelType.Parameter, sCodeName, "codeName:")
            cpex.SetLogs(CPLogLevelType.Parameter, sSearchString, "searchString:")

            ' A whitespace-only id is treated as empty, so it skips the format check below instead
            ' of being rejected as invalid.
            If Trim(ExpenseId).Length = 0 Then ExpenseId = ""
            bRet = ExpenseId.Length > 0
            ' bRet ends up True only for a non-empty id that is not a valid Guid, which is
            ' reported as -9.
            bRet = bRet And COMUtility.IsValidId(ExpenseId, False) = False

            If bRet Then
                cpex.SetError(-9, "Incorrect or invalid ExpenseId specified.", True, "")
            End If

            ' The null Guid means no expense has been loaded, and that case is reported separately
            ' as -12.
            If ExpenseId = _NULLGUID Then
                cpex.SetError(-12, "You must load Expense before this function can been called.", True, "")
            End If

            'correct sXml to get lazy filter option
            Dim udf As ApiUDF2 = New ApiUDF2
            udf.Entity = CPEntity.Expense
            udf.EntityId = Me.ExpenseId
            udf._Action = Me._Action
            udf.CPConnection = Me.mCPCon

            ' UDF XML that is cached but not yet saved is passed along, so filter values follow
            ' pending edits.
            If Len(sxmlUDF) > 0 Then
                udf.sxmlUDF = sxmlUDF
            End If

            sXML = udf.GetFilterFields(sCodeName)

            ' "<root/>" means the code has no filter fields, so the options are fetched without a
            ' filter document.
            If sXML = "<root/>" Then
                sXML = udf.GetCodeOptions(sCodeName, String.Empty, sSearchString, "")
            Else
                Dim docUDFXml As New Xml.XmlDocument
                Dim lksp As ApiLookup
                Dim iLoop As Integer
                Dim sMetadata As String
                Dim sReadValue As String
                Dim sDesValue As String
                Dim objEntry As DictionaryEntry
                Dim objValue As CPStructure

                docUDFXml.LoadXml(sXML)

                Dim docIdXml As System.Xml.XmlNode = Nothing
                docIdXml = docUDFXml.SelectSingleNode("root/entity/id")
                If Not docIdXml Is Nothing Then
                    ' The id placeholder in the filter document is filled with this expense's id
                    ' before the options are requested.
                    docIdXml.InnerText = Me.ExpenseId
                End If

                Dim docFieldXml As Xml.XmlNodeList
                docFieldXml = docUDFXml.SelectNodes("root/entity/field")

                If Not (docFieldXml Is Nothing) AndAlso (docFieldXml.Count > 0) Then
                    lksp = New ApiLookup
                    lksp.CPConnection = Me.mCPCon

                    For iLoop = 0 To docFieldXml.Count - 1
                        sReadValue = String.Empty
                        sDesValue = String.Empty
                        ' Only field nodes with exactly six children are filled in. The first
                        ' child names the metadata column, the second receives the raw value and
                        ' the third the looked-up description.
                        If docFieldXml(iLoop).HasChildNodes AndAlso docFieldXml(iLoop).ChildNodes.Count = 6 Then
                            sMetadata = docFieldXml(iLoop).FirstChild.InnerText
                            If Len(sMetadata) > 0 Then
                                ' The first variable whose metadata column matches supplies the
                                ' value. For a Guid column with an invalid value, the loop exits
                                ' with sReadValue still empty, so that field keeps its original
                                ' content.
                                For Each objEntry In mCPVars
                                    objValue = CType(objEntry.Value, CPStructure)
                                    If objValue.cpMetadataColumn = sMetadata Then
                                        If objValue.cpDataType = DbType.Guid Then
                                            If COMUtility.IsValidId(objValue.cpValue, False) Then
                                                ' Guid values are normalized through String2Guid, so
                                                ' the string passed to the lookup is always in the
                                                ' standard Guid format.
                                                sReadValue = COMUtility.String2Guid(CStr(objValue.cpValue), False).ToString
                                            Else
                                                Exit For
                                            End If
                                        Else
                                            sReadValue = objValue.cpValue.ToString
                                        End If
                                        Exit For
                                    End If
                                Next

                                If Len(sReadValue) > 0 Then
                                    docFieldXml(iLoop).ChildNodes(1).InnerText = sReadValue
                                    ' The raw value is written even when the lookup finds no
                                    ' description; child 2 changes only when a description comes
                                    ' back.
                                    sDesValue = lksp.LookupFilterFieldsValue(CPEntity.Expense, sMetadata, sReadValue)
                                    If Len(sDesValue) > 0 Then
                                        docFieldXml(iLoop).ChildNodes(2).InnerText = sDesValue
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' The lookup object is created once for all fields and disposed after the
                    ' loop.
                    lksp.Dispose()
                End If
                sXML = docUDFXml.InnerXml
                If Len(sXML) > 0 Then
                    ' The completed filter document goes back to GetCodeOptions, so the options
                    ' returned are limited by the expense's current field values.
                    sXML = udf.GetCodeOptions(sCodeName, sXML, sSearchString, "")
                End If

            End If

            udf.Dispose()
        Catch ex As Exception
            ' On any exception the caller gets an empty string and not a partly built XML
            ' document.
            sXML = String.Empty
            cpex.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(cpex, False)

            cpex.WriteLogs(False)
            cpex.Dispose()
        End Try

        GetUDFCodeOptions = sXML
    End Function
    ''' <summary>
    ''' Save UDF
    ''' </summary>
    ''' <param name="sUDF">pass "Write" the UDF to make the modifications permanent in the backend database.</param>
    ''' <returns>0 if successful.</returns>
    ''' <remarks></remarks>
    Public Function SaveUDF(Optional ByVal sUDF As String = "") As Integer Implements Albezo.Base.BusinessBase.IExpenseBase.SaveUDF
        Dim sf As New StackFrame
        Dim cpex = mCPEx.Clone()
        cpex.SetSource(sf)

        Try
            cpex.SetLogs(CPLogLevelType.Parameter, sUDF, "[sUDF]:")
            cpex.SetLogs(CPLogLevelType.Parameter, Me.ExpenseId, "[EntityId]:")

            validateConnection()

            ' The whole save is done by interSaveUDF. Returning from inside Try still runs
            ' Finally, so the clone's errors and logs are merged either way.
            Return interSaveUDF(sUDF, True)

        Catch ex As Exception
            cpex.CopyError(ex, False)
            ' -1 is returned only when an exception escapes validateConnection or interSaveUDF.
            Return -1
        Finally
            mCPEx.CopyError(cpex, False)
            cpex.WriteLogs(False)
            cpex = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads credit card transactions from XML into the expense credit card feed. Ids are resolved
    ''' first; a non-zero result from that step gives -1 and stops before the command runs. When the
    ''' command reports per-transaction failures, they are returned in sErrorXml while the method
    ''' still returns 0.
    ''' </summary>
    Public Function PopulateCreditCardTable(ByVal CreditCardTransactions As String,
                             ByRef sErrorXml As String) As Integer
        Dim sm As New StackFrame
        Dim cpex As ApiException = mCPEx.Clone

        Dim iRet As Integer = 0
        Dim sXML As String = String.Empty
        Dim xDoc As XElement
        Dim objErrorInfo As XElement = Nothing

        Try
            cpex.SetSource(sm)
            sm = Nothing
            cpex.SetLogs(CPLogLevelType.Parameter, CreditCardTransactions, "xml string of the CreditCardTransactions")
            cpex.SetLogs(CPLogLevelType.Entry, "Begin ApiExpense.PopulateCreditCardTable", "PopulateCreditCardTable")

            xDoc = XElement.Parse(COMUtility.CleanXMLString(CreditCardTransactions))

            ' The global context is initialized before resolving ids and running the command,
            ' because both of those use it.
            InitializeGlobalContext()

            ' A document without child elements does nothing: the method returns 0 and leaves
            ' sErrorXml unchanged.
            If Not xDoc Is Nothing And xDoc.HasElements Then
                ' The transactions are resolved to internal ids in place before the XML is passed
                ' to the command, and any resolution problems are collected in objErrorInfo.
                iRet = GetInternalIdsForCreditCard(xDoc, objErrorInfo)
                If iRet = 0 Then

                    ' The command receives the updated XML and the current user's id, and an empty
                    ' sReturn means every transaction was stored.
                    sErrorXml = BusinessServices.Expense.ExpenseReportCommand.PopulateCreditCardTable(xDoc.ToString, mCPCon.AlbezoUserId).sReturn
                    If sErrorXml = "" Then
                        cpex.SetLogs(CPLogLevelType.Entry, "Successful populating ExpenseCreditCardFeed table", "")
                    Else
                        ' Partial failures are logged as warnings and not as errors, so iRet stays
                        ' 0 and the caller has to check sErrorXml.
                        cpex.SetWarnings("Some of the transactions are not created/updated: " & sErrorXml)
                        WriteErrorLogs(sErrorXml)
                    End If
                Else
                    iRet = -1
                    cpex.SetError(iRet, "Failed in GetInternalIdsForCreditCard.", True, "")
                End If
            End If

        Catch ex As Exception
            Dim sHoldErr = CStr(-1)
            iRet = -1
            cpex.CopyError(ex, True)
        Finally
            mCPEx.CopyError(cpex, False)
            ' The instance's logs are written here after the clone's errors and warnings have been
            ' merged into them.
            mCPEx.WriteLogs(False)
            cpex.Dispose()

            xDoc = Nothing
        End Try

        Return iRet
    End Function
End Class
