' Creates, updates (directly or from XML), checks the existence of, and lists expense records
' through this API object. Each public method clones the shared error and log holder mCPEx into a
' local one, records errors and logs there, and in Finally merges it back into mCPEx and writes
' the logs, so callers read status from the return code and from mCPEx. Add and Update copy this
' object's properties onto a business-layer ExpenseEntity and save it when it is savable. They
' save user-defined field data through interSaveUDF only after the entity save succeeds.
' UpdateByXML finds the target id, loads a separate ApiExpense, applies the XML to it and calls
' its Update.
Option Strict On
Option Explicit On
Imports Csla
Imports System.Configuration.ConfigurationManager
Imports System.EnterpriseServices
Imports System.Data
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.Text
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.Base.CommonServices

Imports Albezo.CommonServices.CPException

Partial Public Class ApiExpense
    Inherits APIEntityBase
    Implements IExpenseBase

#Region " Class Defines "

#Region " Member Variables "
    'Signature for created 
    'Signature for updated
#End Region
#End Region

#Region " Friend Functions for Child Objects "

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Function creates an new expense
    ''' </summary>
    ''' <param name="sId">expense id (optional)</param>
    ''' <returns>status and expense id (output parameter)</returns>
    ''' <remarks></remarks>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer

        ' The business-layer entity that is actually saved; this API object only supplies the
        ' values copied onto it.
        Dim oExpense As Albezo.BusinessServices.Expense.ExpenseEntity
        Dim s As String = String.Empty
        Dim sPerson As String = String.Empty
        Dim sXMLResources As String = String.Empty
        Dim lActionResult As Integer
        Dim sAuthor As String = String.Empty
        Dim sReason As String = String.Empty
        Dim sXMLCompare As String = String.Empty
        ' Starts at -9, so an exception raised before a save result is assigned makes Add return
        ' -9 through the Catch.
        Dim lRetVal As Integer = -9
        Dim sQuery As String = String.Empty
        ' A clone, so errors and logs from this call collect locally and reach mCPEx only in the
        ' Finally block.
        Dim cx As ApiException = mCPEx.Clone()

        cx.SetSource(New StackFrame())
        cx.SetLogs(CPLogLevelType.Call_Parameter, sId, "[sId]:")

        mAction = CPObjectAction.Add

        lActionResult = -9

        Try

            'Initialize variables
            InitializeGlobalContext()

            ' This is the only method here that acts on validateConnection's result; a false
            ' result sets both lRetVal and the error to CPERR_CONNECTION_NOT_VALID.
            If validateConnection() = False Then lRetVal = CPERR_CONNECTION_NOT_VALID : cx.SetError(lRetVal, "", True, "")

            ' validate input
            If Len(sId) > 0 Then
                ' A supplied id is checked with IsValidId's second argument False, while Exists
                ' checks with True.
                If COMUtility.IsValidId(sId, False) = False Then
                    cx.SetError(-7, "[sId]", True, "")
                End If
                ' The id is stored before Exists() is called because Exists with no argument falls
                ' back to ExpenseId.
                Me.ExpenseId = sId
                If Me.Exists() Then cx.SetError(-7, "The ExpenseId already exists.", True, "")
            Else
                ' With no id supplied, a new Guid is generated; the Finally block copies it back
                ' to the caller through sId.
                Me.ExpenseId = COMUtility.Guid2String(Guid.NewGuid())
            End If

            'Set the submit info
            If _CreatedBy Is Nothing OrElse Not COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) Then
                ' A missing creator, or one whose person id fails IsValidId, is replaced by the
                ' connection's user.
                _CreatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            ' ActionDate is overwritten with Today even when the caller supplied a signature.
            _CreatedBy.ActionDate = Today

            ' The resource defaults to the connection's user when its id is empty or whitespace
            ' only.
            If Trim(Resource.Id).Length = 0 Then
                Resource.Id = mCPCon.AlbezoUserId
            End If

            'Attach the action result to each UDF item
            If sxmlUDF <> "" Then
                sxmlUDF = COMUtility.AddActionForUDF(sxmlUDF, mCPEx)

            End If

            ' Call BO
            _Action = CPObjectAction.Add

            ' Nothing is passed because a new record has no stored original to compare against,
            ' unlike Update, which passes the loaded record.
            If Me.ValidateMe(Nothing) = False Then cx.SetError(-9, "Validation failed.", True, "")

            ' ExpenseId and Project.Id must both be Guid strings here; New Guid throws on anything
            ' else, and the outer Catch handles that.
            oExpense = Albezo.BusinessServices.Expense.ExpenseEntity.NewExpenseForProject(New Guid(ExpenseId), New Guid(Project.Id))
            With oExpense
                .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)
                .ExternalClient = True

                .ProjectId = New IdentityField(Of Guid)(New Guid(Project.Id))
                .ResourceId = New IdentityField(Of Guid)(New Guid(Resource.Id))
                ' The booking resource is always the connection's user, while ResourceId may name
                ' a different resource.
                .BookedByResourceId = New IdentityField(Of Guid)(New Guid(mCPCon.AlbezoUserId))
                .CreatedBy = New IdentityField(Of Guid)(New Guid(_CreatedBy.ActionPerson.Id))
                ' An empty Category.Id is replaced with _NULLGUID before Empty2IdentityField. IIf
                ' evaluates both branches, which has no side effect here because both are plain
                ' strings.
                .CategoryId = CType(COMUtility.Empty2IdentityField(CStr(IIf(Category.Id = "", _NULLGUID, Category.Id))), IdentityField(Of Guid))
                .Description = CType(COMUtility.Empty2Nothing(Description, DbType.String, COMUtility.CPRetType.ReturnNothing, ""), String)
                .Billable = Billable
                .ExpenseDate = CType(ExpenseDate, Csla.SmartDate)
                .ExpenseType = CType(COMUtility.Empty2IdentityField(CStr(IIf(ExpenseType.Id = "", _NULLGUID, ExpenseType.Id))), IdentityField(Of Guid))
                .Quantity = CDec(Quantity)
                .UnitPrice = CDec(UnitPrice)
                ' BUG 11851 - TaxAmount
                If Not String.IsNullOrEmpty(Me.RecoverableTax.Id) Then
                    .RecoverableTaxId = New Guid(Me.RecoverableTax.Id)
                End If
                .TaxAmount = CDec(Me.TaxAmount)
                .CurrencyCode = CType(COMUtility.Empty2CodeField(Currency.Id), IdentityField(Of String))
                .ExchangeRate = ExchangeRate
                .Editable = True
                .SubmittedForApproval = False
                .WorkLocationGroupId = CType(COMUtility.Empty2IdentityField(CStr(IIf(WorkLocationGroup.Id = "", _NULLGUID, WorkLocationGroup.Id))), IdentityField(Of Guid))
                .WorkLocationId = CType(COMUtility.Empty2IdentityField(CStr(IIf(WorkLocation.Id = "", _NULLGUID, WorkLocation.Id))), IdentityField(Of Guid))
                ' These four nullable references go straight to Empty2IdentityFieldNullable,
                ' without the _NULLGUID substitution used for category, expense type and work
                ' location.
                .WorkCodeCategoryID = CType(COMUtility.Empty2IdentityFieldNullable(WorkCodeCategory.Id), IdentityField(Of Guid?))
                .WorkCodeId = CType(COMUtility.Empty2IdentityFieldNullable(WorkCode.Id), IdentityField(Of Guid?))
                .AssociatedTaskId = CType(COMUtility.Empty2IdentityFieldNullable(AssociatedTask.Id), IdentityField(Of Guid?))
                .FixedFeeId = CType(COMUtility.Empty2IdentityFieldNullable(FixedFee.Id), IdentityField(Of Guid?))

                .FedAudit = Me._bFedAudit

                ' Audit text is built only when the fed-audit flag is on. BuildAuditHistory gets
                ' True here and False in Update, and sAuthor and sReason become History and
                ' Reason.
                If .FedAudit Then
                    BuildAuditHistory(True, sAuthor, sReason)
                    .History = sAuthor
                    .Reason = sReason
                End If

            End With
            ' In CSLA, IsSavable requires the object to be valid and dirty; if it is not, the
            ' broken rules are reported instead of saving.
            If oExpense.IsSavable Then
                Try
                    Call oExpense.Save()
                    lRetVal = CPERR_SUCCESS
                    mCPEx.SetLogs(CPLogLevelType.Information_Flow, "Successfully saved new expense.", "")
                Catch ex As Exception
                    ' lRetVal is still -9 at this point, so Add returns -9, and clearing ExpenseId
                    ' makes the Finally block empty sId.
                    lActionResult = lRetVal
                    ExpenseId = ""
                    cx.CopyError(ex, True)
                End Try
            Else
                sId = ""
                ExpenseId = ""
                ' Broken rules give -1500 in Add; Update uses -1523 for the same case.
                lRetVal = -1500
                Dim errMessage As New StringBuilder
                For Each ruleBroke As Csla.Rules.BrokenRule In oExpense.GetAllBrokenRules()
                    ' Each broken rule adds one line, for example "RuleName: R1 Description: D1".
                    errMessage.AppendFormat("RuleName: {0} Description: {1}", ruleBroke.RuleName, ruleBroke.Description)
                    errMessage.AppendLine()
                Next
                cx.SetError(lRetVal, errMessage.ToString, False, "")
            End If

            ' UDF data is saved only after the expense save succeeds. If the UDF save fails, Add
            ' returns interSaveUDF's code even though the expense row has already been inserted.
            If lRetVal = CPERR_SUCCESS Then
                lRetVal = interSaveUDF("", False)
                If lRetVal = CPERR_SUCCESS Then
                    cx.SetLogs(CPLogLevelType.Information_Flow, "Successfully saved UDF data for expense", "SaveUDF")
                Else
                    cx.SetError(-1, "Save UDF failed.", False, "")
                    cx.SetLogs(CPLogLevelType.Error_Message, "Expense has been inserted, but save UDF failed.", "")
                End If
            End If

            oExpense = Nothing

            Add = lRetVal

        Catch ex As Exception
            ' Returns whatever lRetVal had reached, which is -9 when the exception came before the
            ' save.
            Add = lRetVal
            ExpenseId = ""
            sId = ""

            cx.CopyError(ex, True)
        Finally
            ' Runs on every path, so sId always ends up equal to ExpenseId: empty after an
            ' exception or a failed save, otherwise the given or generated id.
            sId = ExpenseId
            ' The local errors are merged into mCPEx before the local logs are written.
            mCPEx.CopyError(cx, False)
            cx.WriteLogs(False)
            cx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Function updates an expense
    ''' </summary>
    ''' <returns>status</returns>
    ''' <remarks></remarks>
    Public Overrides Function Update() As Integer

        Dim lRetVal As Integer
        Dim oExpense As Albezo.BusinessServices.Expense.ExpenseEntity
        Dim sXMLCompare As String = String.Empty
        Dim oExpenseOriginal As ApiExpense
        Dim sHistory As String = String.Empty
        Dim sReason As String = String.Empty
        ' Same clone-then-merge pattern as Add, so each call's errors stay separate until the
        ' Finally block.
        Dim cx As ApiException = Me.mCPEx.Clone()

        cx.SetSource(New StackFrame())
        cx.SetLogs(CPLogLevelType.Call_Parameter, ExpenseId, "ExpenseId:")

        mAction = CPObjectAction.Update

        Try

            ' Initialize
            InitializeGlobalContext()

            ' validate input
            Update = -1
            ' Update is preset to -1 above, and the Catch does not reassign it, so any exception
            ' raised before the final assignment returns -1.
            If COMUtility.IsValidId(ExpenseId, False) = False Then cx.SetError(-7, "[ExpenseId]", True, "")
            ' The result is ignored here, unlike in Add.
            validateConnection()

            ' A second ApiExpense, sharing this connection and culture, loads the stored record to
            ' serve as the original for validation and trace comparison.
            oExpenseOriginal = New ApiExpense()
            oExpenseOriginal.CPConnection = mCPCon
            oExpenseOriginal.CPClientCulture = Me.mClientCulture

            lRetVal = oExpenseOriginal.GetById(ExpenseId)

            ' A failed load reports GetById's own return code.
            If lRetVal <> CPERR_SUCCESS Then cx.SetError(lRetVal, "Retrieve existing object failed.", True, "")

            'Check if the record is editable
            mCPVars.SetProperty("Editable", DbType.Boolean, oExpenseOriginal.Editable.ToString(), "", "", False)

            ' Set the submit info
            If _UpdatedBy Is Nothing OrElse Not COMUtility.IsValidId(_UpdatedBy.ActionPerson.Id, False) Then
                ' Same default as in Add: the connection's user becomes the updater when none is
                ' valid, and the date is always reset to Today.
                _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            _UpdatedBy.ActionDate = Today

            ' Call BO
            _Action = CPObjectAction.Update

            ' Validation receives the stored original so it can compare old and new values; a
            ' failure is reported as -14.
            If Me.ValidateMe(oExpenseOriginal) = False Then cx.SetError(-14, "Validation failed.", True, "")

            ' Both trace tables are replaced on each call and stored in fields: one is filled from
            ' the stored record and the other from this object's current values.
            _ohtOrgTrace = New Hashtable()
            _ohtNewTrace = New Hashtable()
            oExpenseOriginal.SetTraceInfo(_ohtOrgTrace)
            SetTraceInfo(_ohtNewTrace)

            ' The entity is loaded fresh by id, and only the fields set below change. Project,
            ' resource, booked-by and created-by keep their stored values on update.
            oExpense = Albezo.BusinessServices.Expense.ExpenseEntity.GetExpense(New Guid(ExpenseId))

            With oExpense
                .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)
                .ExternalClient = True

                .CategoryId = CType(COMUtility.Empty2IdentityField(CStr(IIf(Category.Id = "", _NULLGUID, Category.Id))), IdentityField(Of Guid))
                .Description = CType(COMUtility.Empty2Nothing(Description, DbType.String, COMUtility.CPRetType.ReturnNothing, ""), String)
                .Billable = Billable
                .ExpenseDate = CType(ExpenseDate, Csla.SmartDate)
                .ExpenseType = CType(COMUtility.Empty2IdentityField(CStr(IIf(ExpenseType.Id = "", _NULLGUID, ExpenseType.Id))), IdentityField(Of Guid))
                .Quantity = CDec(Quantity)
                .UnitPrice = CDec(UnitPrice)
                ' BUG 11851 - TaxAmount
                If Not String.IsNullOrEmpty(Me.RecoverableTax.Id) Then
                    .RecoverableTaxId = New Guid(Me.RecoverableTax.Id)
                End If
                .TaxAmount = CDec(Me.TaxAmount)
                .CurrencyCode = CType(COMUtility.Empty2CodeField(Currency.Id), IdentityField(Of String))
                .ExchangeRate = ExchangeRate
                ' Editable is forced to True and SubmittedForApproval to False on every update, as
                ' in Add.
                .Editable = True
                .SubmittedForApproval = False
                .WorkLocationGroupId = CType(COMUtility.Empty2IdentityField(CStr(IIf(WorkLocationGroup.Id = "", _NULLGUID, WorkLocationGroup.Id))), IdentityField(Of Guid))
                .WorkLocationId = CType(COMUtility.Empty2IdentityField(CStr(IIf(WorkLocation.Id = "", _NULLGUID, WorkLocation.Id))), IdentityField(Of Guid))
                .WorkCodeCategoryID = CType(COMUtility.Empty2IdentityFieldNullable(WorkCodeCategory.Id), IdentityField(Of Guid?))
                .WorkCodeId = CType(COMUtility.Empty2IdentityFieldNullable(WorkCode.Id), IdentityField(Of Guid?))
                .AssociatedTaskId = CType(COMUtility.Empty2IdentityFieldNullable(AssociatedTask.Id), IdentityField(Of Guid?))
                .FixedFeeId = CType(COMUtility.Empty2IdentityFieldNullable(FixedFee.Id), IdentityField(Of Guid?))
                .FedAudit = Me._bFedAudit

                If .FedAudit Then
                    BuildAuditHistory(False, sHistory, sReason)
                    .History = sHistory
                    .Reason = sReason
                End If


            End With
            If oExpense.IsSavable Then
                Try
                    Call oExpense.Save()
                    lRetVal = CPERR_SUCCESS
                    mCPEx.SetLogs(CPLogLevelType.Information_Flow, "Successfully saved existing expense.", "")
                Catch ex As Exception
                    ' A save exception sets both lRetVal and the function result to -1.
                    lRetVal = -1
                    Update = lRetVal
                    cx.CopyError(ex, True)
                End Try
            Else
                ' Broken rules on update are reported as -1523 with the same one-line-per-rule
                ' message.
                lRetVal = -1523
                Dim errMessage As New StringBuilder
                For Each ruleBroke As Csla.Rules.BrokenRule In oExpense.GetAllBrokenRules()
                    errMessage.AppendFormat("RuleName: {0} Description: {1}", ruleBroke.RuleName, ruleBroke.Description)
                    errMessage.AppendLine()
                Next
                cx.SetError(lRetVal, errMessage.ToString, True, "")
            End If

            ' As in Add, UDF data is saved only after a successful entity save, and a UDF failure
            ' returns interSaveUDF's code.
            If lRetVal = CPERR_SUCCESS Then
                lRetVal = interSaveUDF("", False)
                If lRetVal = CPERR_SUCCESS Then
                    cx.SetLogs(CPLogLevelType.Information_Flow, "Successfully saved UDF data for expense", "SaveUDF")
                Else
                    cx.SetError(-1, "Save UDF failed.", False, "")
                    cx.SetLogs(CPLogLevelType.Error_Message, "Expense has been updated, but save UDF failed.", "")
                End If
            End If

            ' Clean up
            oExpense = Nothing
            ' The result is CPERR_SUCCESS, a UDF error code, -1 or -1523.
            Update = lRetVal

        Catch ex As Exception
            cx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(cx, False)
            cx.WriteLogs(False)
            cx = Nothing
            oExpenseOriginal = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Function updates an expense using xml
    ''' </summary>
    ''' <param name="sXML">information for updating</param>
    ''' <param name="sExpenseId">expense id (optional)</param>
    ''' <returns>status</returns>
    ''' <remarks></remarks>
    Public Function UpdateByXML(ByVal sXML As String, Optional ByVal sExpenseId As String = "") As Integer

        ' Returned unchanged when no later step assigns a code, for example when an early
        ' exception occurs.
        Dim lRetVal As Integer = -9
        Dim sActivityId As String = String.Empty
        Dim _xEXpense As XElement
        Dim oExpense As ApiExpense
        Dim sExpenseName As String = String.Empty
        Dim oExpenseItem As XElement
        Dim oUDFExpenseItem As XElement
        Dim sExpenseNameValue As String = String.Empty

        Dim ex As Exception
        Dim s As New StackFrame()
        Dim cx As ApiException = mCPEx.Clone()

        ' A fresh instance is loaded and updated; this instance supplies only the connection, the
        ' culture and a fallback ExpenseId.
        oExpense = New ApiExpense

        Try

            cx.SetSource(s)
            s = Nothing

            ' Update sets _Action again on that object when it runs.
            oExpense._Action = CPObjectAction.Update
            cx.SetLogs(CPLogLevelType.Call_Parameter, sXML, "sXML:")
            cx.SetLogs(CPLogLevelType.Call_Parameter, sExpenseId, "sExpenseId:")
            cx.SetLogs(CPLogLevelType.Information_Flow, "Begin ApiExpense.UpdateByXML", "UpdateByXML")

            ' during integration, this xml might come with including the root node...
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            ' load xml
            _xEXpense = XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' Id precedence: the argument first, then the expenseid child element, then this
            ' object's ExpenseId.
            If sExpenseId = String.Empty Then
                If _xEXpense.Element("expenseid") IsNot Nothing Then
                    sActivityId = _xEXpense.Element("expenseid").Value
                End If
            Else
                sActivityId = sExpenseId
            End If

            If sActivityId.Length = 0 AndAlso ExpenseId IsNot Nothing AndAlso ExpenseId.Length <> 0 Then
                sActivityId = ExpenseId
            End If

            If sActivityId.Length > 0 Then
                ' Unlike Add, this check passes True as IsValidId's second argument; a failure
                ' gives -7.
                If Not COMUtility.IsValidId(sActivityId, True) Then
                    lRetVal = -7
                    cx.SetError(lRetVal, "The expense id is missing or not correct", True, "")
                End If
            Else
                '   the input xxml must include the pk
                If _xEXpense.Element("additionalinfo") IsNot Nothing _
                AndAlso _xEXpense.Element("additionalinfo").Element("pkfields") IsNot Nothing _
                AndAlso _xEXpense.Element("additionalinfo").Element("pkfields").Element("entity") IsNot Nothing Then
                    ' With no id available, the record is located by the field name given in
                    ' additionalinfo/pkfields/entity.
                    sExpenseName = _xEXpense.Element("additionalinfo").Element("pkfields").Element("entity").Value
                End If

                If Len(sExpenseName) > 0 Then

                    ' The name is normalised to an initial capital with the rest in lower case,
                    ' for example "cODE" becomes "Code", which is the form matched against the
                    ' cptext name attribute.
                    sExpenseName = sExpenseName.ToLower
                    sExpenseName = sExpenseName.Substring(0, 1).ToUpper + sExpenseName.Substring(1)

                    ' sometimes the crafted xml doesn't have the same structure. 
                    ' so the verison might includes idelements, etc. custom one might be with udf...
                    oUDFExpenseItem = _xEXpense.XPathSelectElement("//udf/fields/fielditem/cptext[@name='" & sExpenseName & "']")
                    ' The XPath searches the whole document for a UDF cptext with that name and
                    ' takes its value attribute.
                    If oUDFExpenseItem IsNot Nothing Then
                        sExpenseNameValue = oUDFExpenseItem.Attribute("value").Value
                    End If

                End If

                If Len(sExpenseName) > 0 Then

                    ' A direct child named "expense" plus the lower-cased name, for example
                    ' "expensecode", runs second and so overrides the UDF value when present.
                    oExpenseItem = _xEXpense.Element("expense" + Trim(sExpenseName).ToLower)
                    If oExpenseItem IsNot Nothing Then
                        sExpenseNameValue = oExpenseItem.Value
                    End If

                    sActivityId = GetExpenseId(sExpenseName, sExpenseNameValue)

                    ' Stops only when mCPEx holds an error and no id came back, returning mCPEx's
                    ' error number.
                    If (mCPEx.HasError() And Len(sActivityId) = 0) Then
                        lRetVal = mCPEx.Number
                        cx.CopyError(mCPEx, True)
                        Exit Try
                    End If
                Else
                    ' Reports -10 when there is neither an id nor an entity name to search by.
                    lRetVal = -10
                    cx.SetError(lRetVal, "The expense cannot be found.", True, "")
                End If

            End If

            ' initialize
            oExpense.CPConnection = mCPCon
            oExpense.CPClientCulture = Me.mClientCulture
            ' Loads the stored record into the fresh instance, so properties missing from the XML
            ' keep their stored values.
            lRetVal = oExpense.GetById(sActivityId)

            If lRetVal = CPERR_SUCCESS Then
                If (_xEXpense IsNot Nothing) And (_xEXpense.HasElements) Then

                    ' The resource element is removed before the XML is applied, so this path
                    ' cannot change the expense's resource.
                    Dim _xUpdateResource As XElement = _xEXpense.Element("resource")
                    If _xUpdateResource IsNot Nothing Then
                        _xUpdateResource.Remove()
                    End If
                    lRetVal = oExpense.SetPropertiesByXML(_xEXpense.ToString, True)

                    If lRetVal = CPERR_SUCCESS Then
                        ' The resolved id is set again because Update validates ExpenseId and
                        ' reloads the record by it.
                        oExpense.ExpenseId = sActivityId
                        lRetVal = oExpense.Update()
                    Else
                        cx.SetError(lRetVal, "Error in call to SetPropertiesByXML.", True, "")
                    End If

                    ' Runs after both branches, so a SetPropertiesByXML failure is also reported
                    ' here with the expense description.
                    If lRetVal <> CPERR_SUCCESS Then
                        cx.SetError(lRetVal, "Error updating expense: " + oExpense.Description, True, "")
                    Else
                        cx.SetLogs(CPLogLevelType.Information_Flow, "Successful updating expense: " + oExpense.Description, "Update Expense")
                    End If

                End If
            Else
                cx.SetError(lRetVal, "GetById: Error retrieving expense data.", True, "")
            End If


        Catch ex
            cx.CopyError(ex, True)
        Finally
            ' Merges the inner object's errors first, then the local ones, and writes mCPEx's
            ' logs, where the other methods write the clone's logs.
            mCPEx.CopyError(oExpense.mCPEx, False)
            mCPEx.CopyError(cx, False)
            mCPEx.WriteLogs(False)
            cx.Dispose()
            _xEXpense = Nothing
            oExpense = Nothing
        End Try

        ' Returned after the Finally block, so the code reflects the last step reached.
        Return lRetVal

    End Function

    ''' <summary>
    ''' function check if expense exists
    ''' </summary>
    ''' <param name="sId">expense id</param>
    ''' <returns>is exist</returns>
    ''' <remarks></remarks>
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean

        Dim sSQL As String = String.Empty
        Dim params As ArrayList

        ' initialize
        Dim c As ApiException = Me.mCPEx.Clone()

        c.SetSource(New StackFrame())

        Try

            ' An empty argument falls back to ExpenseId; Add relies on this after storing a
            ' supplied id.
            If Len(sId) = 0 Then sId = ExpenseId

            c.SetLogs(CPLogLevelType.Call_Parameter, sId, "[sId]:")

            ' validate
            If COMUtility.IsValidId(sId, True) = False Then c.SetError(-7, "[sId]", True, "")

            validateConnection()
            ' The "?" placeholder is bound to the single @ExpenseId parameter; the SQL Server
            ' NOLOCK hint reads without taking shared locks.
            sSQL = "SELECT 1 FROM Expense WITH (NOLOCK) WHERE ExpenseId=?"

            params = New ArrayList
            ' The id string is converted to a Guid with String2Guid's second argument False.
            params.Add(New CPDBParameter("@ExpenseId", DbType.Guid, COMUtility.String2Guid(sId, False)))
            Dim lookup As New ApiLookup
            lookup.CPConnection = mCPCon
            Exists = lookup.exists(sSQL, params)
            c.SetLogs(CPLogLevelType.Return_Value, CStr(Exists), "")
            params = Nothing
        Catch ex As Exception
            ' Any exception returns False, so a caller can tell a missing row from a failed query
            ' only through mCPEx.
            Exists = False
            c.CopyError(ex, True)
        Finally
            mCPEx.CopyError(c, False)
            c.WriteLogs(False)
            c = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Function collects the expenses list of logged in resource
    ''' </summary>
    ''' <param name="iRetRows">numbers of returns</param>
    ''' <returns>list of expenses</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet

        Dim ds As New DataSet
        Dim adp As New Csla.Data.ObjectAdapter
        Dim objectList As Object
        Dim x As ApiException = mCPEx.Clone()

        x.SetSource(New StackFrame())
        x.SetLogs(CPLogLevelType.Call_Parameter, CStr(iRetRows), "iRetRows:")

        ' Both start as Nothing, so an exception returns Nothing.
        objectList = Nothing
        GetList = Nothing

        Try

            validateConnection()

            ' Only the logged-in user's id is a real filter; the three other Guid arguments are
            ' built from empty strings, and iRetRows is passed through unchanged.
            Dim expenseList As Albezo.CommonServices.Shared.NameValueLists.ExpenseReportListNameValueList = _
                                             Albezo.CommonServices.Shared.NameValueLists.ExpenseReportListNameValueList.GetExpenseListByOptionalParams( _
                                             iRetRows, CType(COMUtility.String2Guid(String.Empty, False), Guid), CType(COMUtility.String2Guid(String.Empty, False), Guid), CType(COMUtility.String2Guid(String.Empty, False), Guid), CType(COMUtility.String2Guid(mCPCon.LoginUser.UserId, False), Guid), Nothing)

            ' The projection renames ExpenseTypeId to ExpenseType and ExpenseDescription to
            ' Description, so those are the column names in the returned DataSet.
            objectList = (From item In expenseList _
                Select item.Value.ExpenseId, item.Value.CustomerId, item.Value.EngagementId, _
                item.Value.ProjectId, item.Value.ResourceId, item.Value.CategoryId, _
                ExpenseType = item.Value.ExpenseTypeId, item.Value.ExpenseDate, Description = item.Value.ExpenseDescription, _
                item.Value.Billable, item.Value.Quantity, item.Value.UnitPrice, _
                item.Value.TaxAmount, item.Value.CurrencyCode, item.Value.ExchangeRate, _
                item.Value.Editable, item.Value.SubmittedForApproval, _
                item.Value.ExpenseReportId, item.Value.ReimburableExpense).ToList

            ' CSLA's ObjectAdapter builds a table in ds from the properties of the projected
            ' items.
            adp.Fill(ds, objectList)
            GetList = ds

        Catch ex As Exception
            GetList = Nothing
            x.CopyError(ex, True)
        Finally
            mCPEx.CopyError(x, False)
            x.WriteLogs(False)
            x = Nothing
        End Try

    End Function

#End Region

#Region " Friend Functions for Misc use "


#End Region

End Class
