' Loads one expense record by ID into this API object and exposes an empty XML template of the
' expense shape. GetById settles on an ID, falling back to the current ExpenseId when none is
' passed, and checks it. It then fetches the business entity and copies each field either into a
' typed property or into an mCPVars entry, and finally reads user-defined fields as XML. Errors
' collect on a clone of mCPEx and are merged back in the Finally block, so callers read the
' outcome from both the return code and mCPEx.
Imports System.Data
Imports Albezo.BusinessServices
Partial Public Class ApiExpense
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IExpenseBase

    ''' <summary>
    ''' Runs initial() on construction, so it happens before any interface member such as GetById
    ''' can be called.
    ''' </summary>
    Public Sub New()
        initial()
    End Sub

#Region " IExpenseBase "

    ''' <summary>
    ''' Fills expense information for the provided ID.
    ''' </summary> 
    ''' <param name="sId">The ID of the Expense to fill.</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer Implements Albezo.Base.BusinessBase.IExpenseBase.GetById
        ' Stays at its default of 0 unless an error path assigns it; the Finally block compares it
        ' with cpErr_Success to decide whether mCPEx gets a general error entry.
        Dim rst As Integer
        Dim oSF = New Diagnostics.StackFrame
        ' Errors and logs for this call gather on a separate clone, which is merged into mCPEx and
        ' written out in the Finally block.
        Dim cpExp As ApiException = mCPEx.Clone
        cpExp.SetSource(New Diagnostics.StackFrame)

        Dim sError = String.Empty

        Try
            ' Runs inside the Try, so a failure here is caught and reported as cpErr_Unknown_Err.
            Call InitializeGlobalContext()

            cpExp.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sId, "[sId]:")
            ' A blank argument reloads the expense already held by this object, when one is set.
            If sId = String.Empty AndAlso Not ExpenseId Is Nothing Then sId = ExpenseId

            If COMUtility.IsValidId(sId, True) Then
                ' A missing record sets rst to NotExisted and records it on mCPEx, yet the fetch
                ' below still runs; a RecordNotFoundException it raises is handled by the first
                ' Catch.
                If Not Exists(sId) Then
                    rst = cpExpenseErr.cpApiErr_Expense_NotExisted
                    mCPEx.SetError(rst, "Expense: " & sId & " does not exist", True, "")
                End If

                ' Checks the connection before the data portal fetch, the first call here that
                ' needs it.
                validateConnection()

                ' New Guid throws FormatException for text that is not a GUID; the general Catch
                ' reports that as cpErr_Unknown_Err.
                _oExpense = BusinessServices.Expense.ExpenseEntity.GetExpense(New Guid(sId))


                ' Takes the ID back from the loaded entity, so ExpenseId holds the entity's GUID
                ' text rather than the caller's string.
                ExpenseId = _oExpense.ExpenseId.ToString()
                ' Customer and Engagement go into the mCPVars store as id and name pairs instead
                ' of typed properties.
                mCPVars.SetProperty("Customer", New Albezo.CommonServices.DataTypes.Identity(_oExpense.CustomerId.ToString(), _oExpense.CustomerId.Name), "", "")
                mCPVars.SetProperty("Engagement", New Albezo.CommonServices.DataTypes.Identity(_oExpense.EngagementId.ToString(), _oExpense.EngagementId.Name), "", "")

                Project = New Albezo.CommonServices.DataTypes.Identity(_oExpense.ProjectId.ToString(), _oExpense.ProjectId.Name)
                Resource = New Albezo.CommonServices.DataTypes.Identity(_oExpense.ResourceId.ToString(), _oExpense.ResourceId.Name)
                AssociatedTask = New Albezo.CommonServices.DataTypes.Identity(_oExpense.AssociatedTaskId.ToString(), _oExpense.AssociatedTaskId.Name)

                Billable = _oExpense.Billable
                Category = New Albezo.CommonServices.DataTypes.Identity(_oExpense.CategoryId.ToString(), _oExpense.CategoryId.Name)
                Currency = New Albezo.CommonServices.DataTypes.Identity(_oExpense.CurrencyCode.Id.ToString, _oExpense.CurrencyCode.Name)
                Description = _oExpense.Description
                ' Boolean fields go into mCPVars as text tagged DbType.Boolean.
                mCPVars.SetProperty("Editable", DbType.Boolean, _oExpense.Editable.ToString(), "", "", False)

                ExchangeRate = _oExpense.ExchangeRate
                ExpenseDate = _oExpense.ExpenseDate
                ExpenseType = New Albezo.CommonServices.DataTypes.Identity(_oExpense.ExpenseType.Id.ToString(), _oExpense.ExpenseType.Name)
                ' In the fixed-fee name, each "|" becomes ";" before storing.
                FixedFee = New Albezo.CommonServices.DataTypes.Identity(_oExpense.FixedFeeId.ToString(), _oExpense.FixedFeeId.Name.Replace("|", ";"))
                Quantity = _oExpense.Quantity

                ' RecoverableTax is written only when the entity has a tax ID; otherwise the
                ' existing mCPVars entry is left as it was.
                If COMUtility.DBNull2Nothing(_oExpense.RecoverableTaxId) IsNot Nothing Then
                    mCPVars.SetProperty("RecoverableTax", New Albezo.CommonServices.DataTypes.Identity(_oExpense.RecoverableTaxId.ToString(), _oExpense.TaxDescription), "", "")
                End If
                mCPVars.SetProperty("SubmittedForApproval", DbType.Boolean, _oExpense.SubmittedForApproval.ToString(), "", "", False)
                TaxAmount = _oExpense.TaxAmount
                UnitPrice = _oExpense.UnitPrice
                WorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity(_oExpense.WorkCodeCategoryID.ToString(), _oExpense.WorkCodeCategoryID.Name)
                WorkCode = New Albezo.CommonServices.DataTypes.Identity(_oExpense.WorkCodeId.ToString(), _oExpense.WorkCodeId.Name)
                WorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(_oExpense.WorkLocationGroupId.ToString(), _oExpense.WorkLocationGroupId.Name)
                WorkLocation = New Albezo.CommonServices.DataTypes.Identity(_oExpense.WorkLocationId.ToString(), _oExpense.WorkLocationId.Name)
                mCPVars.SetProperty("FedAudit", DbType.Boolean, _oExpense.FedAudit.ToString(), "", "", False)

                ' CreatedBy and UpdatedBy are set only when the entity carries a signature ID;
                ' otherwise they keep their earlier values.
                If COMUtility.DBNull2Nothing(_oExpense.CreatedBy.Id) IsNot Nothing Then
                    CreatedBy = New Albezo.CommonServices.DataTypes.Signature(_oExpense.CreatedBy.Id.ToString())
                End If
                If COMUtility.DBNull2Nothing(_oExpense.UpdatedBy.Id) IsNot Nothing Then
                    UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(_oExpense.UpdatedBy.Id.ToString())
                End If
                mCPVars.SetProperty("ReimbursableExpense", DbType.Boolean, _oExpense.ReimbursableExpense.ToString(), "", "", False)

                'Get UDF
                sxmlUDF = GetUDF(Albezo.Base.UIBase.CPUDFReturnType.CPUDFReturnType_XML, "")

            Else
                ' An ID that fails IsValidId ends here without touching the database.
                rst = cpExpenseErr.cpApiErr_Expense_Id_Empty
                mCPEx.SetError(rst, "", False, "")
            End If
        Catch tExp As Csla.DataPortalException When TypeOf tExp.BusinessException Is CommonServices.BO.RecordNotFoundException
            rst = cpExpenseErr.cpApiErr_Expense_NotExisted
            cpExp.SetError(cpExpenseErr.cpApiErr_Expense_NotExisted, tExp.BusinessException.Message, False, "")

        Catch tExp As Csla.DataPortalException
            rst = cpExpenseErr.cpErr_Unknown_Err
            cpExp.CopyError(tExp, False)
        Catch tExp As Exception
            rst = cpExpenseErr.cpErr_Unknown_Err
            cpExp.CopyError(tExp, True)
        Finally
            ' Runs on both success and failure; a non-success code gets a general entry on mCPEx
            ' before the clone's detailed errors are copied over.
            If rst <> cpErr_Success Then
                mCPEx.SetError(rst, "", False, "")
            End If

            mCPEx.CopyError(cpExp, False)
            ' Logs are written once, after the errors are merged, and then the clone is released.
            cpExp.WriteLogs(False)
            cpExp = Nothing
        End Try

        Return rst
    End Function

#End Region

    ''' <summary>
    ''' Returns the empty template below, not this object's loaded values.
    ''' </summary>
    Public Function GetXMLStructure() As String
        Return _ExpenseXMLTemplate
    End Function

#Region "Private Members"

    Private bAllowExpenseLocOverride As Boolean = False
    Private sWorkLocationGroupId As String = String.Empty
    Private sWorkLocationId As String = String.Empty


    Private _bExchangeRateUserInput As Boolean = False

    Private _bBillableInput As Boolean = False
    Private _bQuantityInput As Boolean = False
    Private _bTaxAmountInput As Boolean = False
    Private _bUnitPriceInput As Boolean = False
    Private _bUseExchangeRate As Boolean = False
    Private _sBaseCurrency As String = String.Empty
    Private _bFedAudit As Boolean = False
    ''' <summary>
    ''' Holds the element layout for one expense; the boolean elements default to false, except
    ''' editable, which defaults to true.
    ''' </summary>
    Private _ExpenseXMLTemplate As String = "<root><expense>" &
            "<bypassmetadatacheck />" &
            "<createdbyid />" &
            "<updatedbyid />" &
            "<expenseid />" &
            "<customer><id /><name /><alternatename /><userdefinedid /></customer>" &
            "<engagement><id /><name /><alternatename /><userdefinedid /></engagement>" &
            "<project><id /><name /><alternatename /><userdefinedid /></project>" &
            "<description />" &
            "<resource><id /><name /><alternatename /><firstname /><lastname /><userdefinedid /></resource>" &
            "<category><id /><name /><alternatename /></category>" &
            "<billable>false</billable>" &
            "<expensedate />" &
            "<expensetype><id /><name /><alternatename /></expensetype>" &
            "<quantity />" &
            "<unitprice />" &
            "<recoverabletax><id /><name /><alternatename /></recoverabletax>" &
            "<taxamount />" &
            "<currency><id /><name /><alternatename /></currency>" &
            "<exchangerate />" &
            "<editable>true</editable>" &
            "<submittedforapproval>false</submittedforapproval>" &
            "<worklocationgroup><id /><name /><alternatename /><userdefinedid /></worklocationgroup>" &
            "<worklocation><id /><name /><alternatename /><userdefinedid /></worklocation>" &
            "<workcodecategory><id /><name /><alternatename /><userdefinedid /></workcodecategory>" &
            "<workcode><id /><name /><alternatename /><userdefinedid /></workcode>" &
            "<associatedtask><id /><name /><alternatename /></associatedtask>" &
            "<fixedfee><id /><name /><alternatename /></fixedfee>" &
            "<fedaudit>false</fedaudit>" &
            "<changereason />" &
            "<reimbursableexpense>false</reimbursableexpense>" &
            "<udf />" &
        "</expense></root>"
#End Region

End Class
