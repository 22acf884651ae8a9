' Updates an engagement record and returns engagement and billing-office lists as DataSets. Update
' checks the input and loads the stored engagement. It then adjusts revenue-recognition flags and
' defaults, locks the record, and copies this object's values into the business entity and its
' child lists. After that it saves the engagement, then billing rates, products and fixed fees,
' then user-defined fields, and finally releases the lock. Every method clones the shared mCPEx
' into a local ApiException, records logs and errors there, and in Finally copies it back to mCPEx
' and writes the logs, so callers read failures from mCPEx. The list methods fetch a name-value
' list, project chosen fields with LINQ and fill a DataSet through the CSLA ObjectAdapter,
' returning Nothing when anything throws.
Imports Albezo.BusinessServices.Engagement
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.Shared.NameValueLists

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Base.BusinessBase.IEngagementBase
    ''Property Variables

    Public Overrides Function Update() As Integer
        Dim tResult As Integer
        Dim ex As ApiException
        Dim eng As EngagementEntity
        Dim s As String = ""
        Dim bValid As Boolean = True
        ' Errors and logs collect in this clone while the method runs and are merged back into
        ' mCPEx only in Finally.
        ex = mCPEx.Clone()
        ex.SetSource(New StackFrame)      ' Set Stack to current method
        ex.SetLogs(3, EngagementId, "EngagementId:")

        mAction = Base.BusinessBase.CPObjectAction.Update
        Dim fixedFees As FixedFeeEntityList = Nothing
        Dim products As ProductEntityList = Nothing
        Dim billingrates As BillingRateEntityList = Nothing
        Dim sMessage As String = String.Empty
        Dim iappID As Integer
        Try
            InitializeGlobalContext()
            ' The return value starts at -1 and changes only at the failure branch, the
            ' save-failure branches and after the lock is released.
            Update = -1


            '' ***** do data validation first
            ' Description: Required - EngagementId must be populated
            ' Handling: return message "<name of parameter> is not defined or is invalid."
            If Not COMUtility.IsValidId(EngagementId, False) Then
                ex.SetError(ApiError.RequiredParameterNotDefinedOrInvalid, "[EngagementId]", True, "")
            End If

            ' validate connection status
            validateConnection()

            ''retrieve the existing object
            objOriginal = New ApiEngagement
            ' The reference object shares this connection, so GetById reads with the same user
            ' context; its EngRevRec flags seed the revenue-recognition checks below.
            objOriginal.CPConnection = Me.mCPCon
            tResult = objOriginal.GetById(EngagementId)

            If tResult <> ApiError.NoError Then
                ex.SetError(tResult, "Retrieve existing object failed.", True, "")
            End If

            ' add Updatedby/date
            If Not COMUtility.IsValidId(_UpdatedBy.ActionPerson.Id, False) Then
                ' When no valid updater id was given, the signature falls back to the connection's
                ' user; the action date is stamped with today either way.
                _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _UpdatedBy.ActionDate = Today

            ' AndAlso binds tighter than Or, so this reads (bUpdateEng AndAlso _bUpdateFromXML) Or
            ' Not _bUpdateFromXML. It is true for every non-XML update, and for XML updates only
            ' when bUpdateEng is set. The same test gates population at 143, the engagement save
            ' at 175 and the UDF save at 264.
            If bUpdateEng AndAlso _bUpdateFromXML Or Not _bUpdateFromXML Then

                If Not validateMe() Then
                    ex.SetError(ApiError.ValidationFailed, "Validation failed.", True, "")
                End If


                '' check conditions
                _RRChg = objOriginal.EngRevRec.RRChg
                _RRExpChg = objOriginal.EngRevRec.RRExpChg
                _RRTimeChg = objOriginal.EngRevRec.RRTimeChg

                ' With fixed-fee billing type "F", a set RRChg moves to RRExpChg. Otherwise a set
                ' RRTimeChg is cleared.
                If BillingType = "F" Then
                    If _RRChg Then
                        _RRChg = False
                        _RRExpChg = True
                    ElseIf _RRTimeChg Then
                        _RRTimeChg = False
                    End If
                End If

                ' For ExpenseBillingType "N", a set RRChg moves to RRTimeChg; otherwise RRExpChg
                ' is cleared. Example with stored RRChg True, BillingType "F" and
                ' ExpenseBillingType "N": the first block gives RRChg False and RRExpChg True.
                ' This block then takes the ElseIf and clears RRExpChg, so RRTimeChg keeps its
                ' stored value.
                If ExpenseBillingType = "N" Then
                    If _RRChg Then
                        _RRChg = False
                        _RRTimeChg = True
                    ElseIf _RRExpChg Then
                        _RRExpChg = False
                    End If
                End If

                '' End of conditions
                If BillingType = "D" OrElse BillingType = "MD" Then
                    ' For "D" or "MD" billing the percentage is forced to 100 or 0 from Overtime.
                    ' Other types keep a caller-supplied percentage while Overtime is True.
                    If Overtime = True Then OvertimePercentage = 100 Else OvertimePercentage = 0
                Else
                    If Overtime = False Then OvertimePercentage = 0
                End If

                '' set default value for ResourcesAllowedEdit and ResourcesAllowedView
                If ResourcesAllowedEdit Is Nothing OrElse (ResourcesAllowedEdit IsNot Nothing AndAlso ResourcesAllowedEdit.Length <= 0) Then AllowEditToAll = True
                ' A missing or empty resource array opens edit or view to everyone; a non-empty
                ' array leaves the flags as the caller set them.
                If ResourcesAllowedView Is Nothing OrElse (ResourcesAllowedView IsNot Nothing AndAlso ResourcesAllowedView.Length <= 0) Then AvailableToAll = True

                '' assign Audit Enabled Date and Split Change Date
                _mSplitChangeDate = SplitChangeDate
                ' If the split flag changed and split billing is now on, the change date becomes
                ' today; if it changed to off, the caller's date is kept. If the flag did not
                ' change and no real date was assigned (unassigned or Date.MinValue), the date is
                ' stored as DBNull.
                If _bSplitChanged Then
                    If SplitBilling Then
                        _mSplitChangeDate = Today
                    End If
                Else
                    If Not mCPVars.Item("SplitChangeDate").ValueAssigned OrElse (mCPVars.Item("SplitChangeDate").ValueAssigned AndAlso mCPVars.Item("SplitChangeDate").cpValue = Date.MinValue) Then
                        _mSplitChangeDate = DBNull.Value
                    End If
                End If

                ' With federal audit off the enabled date is cleared. With it on, the date is
                ' stamped today unless a real date was already assigned.
                If Not FederalAudit Then
                    _mAuditEnabledDate = DBNull.Value
                ElseIf Not mCPVars.Item("AuditEnabledDate").ValueAssigned OrElse (mCPVars.Item("AuditEnabledDate").ValueAssigned AndAlso mCPVars.Item("AuditEnabledDate").cpValue = Date.MinValue) Then
                    _mAuditEnabledDate = Today
                End If

            End If

            ''**** call lock
            s = LockEngagement(EngagementId, True)
            ' LockEngagement returns the name of the lock holder. A blank result or the current
            ' login user's own name lets the update continue; any other name records
            ' UnableToLockRecord.
            If Trim(s).Length > 0 AndAlso s <> mCPCon.LoginUser.Name Then
                ex.SetError(ApiError.UnableToLockRecord, String.Format("The engagement {0} has been locked by {1}", Name, s), True, "")
            End If

            ' The entity is loaded fresh here; New Guid throws FormatException for a non-GUID id,
            ' which the outer Catch records. The customer identity is refreshed from the entity
            ' whenever it carries a customer id.
            eng = EngagementEntity.GetEngagement(New Guid(EngagementId), True)
            If COMUtility.DBNull2Nothing(eng.CustomerId) IsNot Nothing Then
                Customer = New Albezo.CommonServices.DataTypes.Identity(eng.CustomerId.ToString, eng.CustomerId.Name)
            End If

            '' check if it is needed to proceed setting SplitBillSelection section in editract for enterprise
            If (((EngSplitBillingRules IsNot Nothing AndAlso EngSplitBillingRules.Count > 0) Or
                (EngFFSplitBillOverrides IsNot Nothing AndAlso EngFFSplitBillOverrides.Count > 0) Or
                (EngFFISplitBillOverrides IsNot Nothing AndAlso EngFFISplitBillOverrides.Count > 0) Or
                (EngProductSplitBillOverrides IsNot Nothing AndAlso EngProductSplitBillOverrides.Count > 0)) And SplitBilling = True) AndAlso eng.SplitBilling = False Then
                ' Split-bill rules or overrides sent with SplitBilling requested, while the stored
                ' engagement has split billing off, produce only a warning. bValid False then
                ' skips every Populate*SplitBilling* step, and the remaining data is still saved.
                bValid = False
                ex.SetWarnings(ApiWarning.CannotSetSplitBillingWhenSplitBillingIsOff, "")
            End If

            ' A pending non-committed credit note on this engagement also clears bValid, which
            ' skips the split-billing population steps only.
            If CheckCommand.HasNonCommittedCreditNote(New Guid(EngagementId)).Found Then
                bValid = False
                ex.SetWarnings(ApiWarning.GenericInvalid, "")
            End If

            If bUpdateEng AndAlso _bUpdateFromXML Or Not _bUpdateFromXML Then
                PopulateEngagementEntity(eng)
            Else
                'Billing office need to be set becuase it is part of revrec
                BillingOffice.Id = eng.BillingOfficeId.ToString
            End If
            ' Revenue recognition, resources, request rules, SLAs and taxations are populated in
            ' both branches, whether or not the engagement fields themselves are updated.
            PopulateRevRec(eng)
            PopulateProjectedResources(eng)
            PopulateRequestProcessingRules(eng)
            PopulateRequestSLAs(eng)
            If bValid Then
                PopulateSplitBillingRules(eng)
            End If
            PopulateTaxations(eng)

            '' populate billing rates and products
            products = ProductEntityList.GetProducts(New Guid(EngagementId))

            ' Products are read from the store and overlaid with this object's values; the list is
            ' saved only after the engagement step succeeds.
            PopulateProducts(products)
            If bValid Then
                PopulateProductSplitBillings(products, eng.SplitBillingRule)
            End If

            fixedFees = FixedFeeEntityList.GetFixedFees(New Guid(EngagementId))

            PopulateFixedFees(fixedFees)
            PopulateFixedFeeItems(fixedFees)
            If bValid Then
                PopulateFixedFeeSplitBillings(fixedFees, eng.SplitBillingRule)
                PopulateFixedFeeItemSplitBillings(fixedFees, eng.SplitBillingRule)
            End If
            ''save the engagement only when needed
            If bUpdateEng AndAlso _bUpdateFromXML Or Not _bUpdateFromXML Then ''Save eng only when needed
                ' CSLA's IsSavable needs the entity valid and dirty. When it is false the update
                ' fails with Unknown, and each broken rule is reported. GetApiErrorCode returns -1
                ' when a rule has no mapped code, and then the raw rule description is used;
                ' otherwise the message it placed in sMessage is used.
                If eng.IsSavable Then
                    Try
                        eng.Save()
                        tResult = ApiError.NoError
                        mCPEx.SetLogs(8, "Successfully saved existing engagement.", "")
                    Catch tEx As Exception
                        ' A failed save sets tResult to Unknown, which stops the billing-rate,
                        ' product and fixed-fee saves below.
                        tResult = ApiError.Unknown
                        Update = ApiError.Unknown
                        ex.CopyError(tEx, True)
                    End Try
                Else
                    tResult = ApiError.Unknown
                    Update = ApiError.Unknown

                    Dim tResString As New Text.StringBuilder()

                    For Each brokenRule As Csla.Rules.BrokenRule In eng.GetAllBrokenRules()
                        iappID = COMUtility.GetApiErrorCode(brokenRule.RuleName, brokenRule.Description, sMessage)
                        If iappID = -1 Then
                            ex.SetError(iappID, brokenRule.Description, False, "")
                        Else
                            ex.SetError(iappID, sMessage, False, "")
                        End If
                    Next
                End If
            End If
            ' When the engagement save was skipped (an XML update without bUpdateEng), tResult
            ' still holds the GetById result. The child saves then depend on that retrieval having
            ' succeeded.
            If tResult = ApiError.NoError Then
                '' save the Billing Rate and BillingRateHistory
                billingrates = BillingRateEntityList.GetBillingRates(New Guid(EngagementId))
                ' Billing rates are populated only after the engagement save, because they are
                ' built against the saved entity.
                PopulateBillingRates(eng, billingrates)
                PopulateBillingRateHistories(eng, billingrates)

                If billingrates IsNot Nothing AndAlso billingrates.Count > 0 Then
                    If billingrates.IsSavable Then
                        billingrates.Save()
                        ' A second engagement save runs only when bUpdateEngInfoFromBillingRate is
                        ' set and the entity again has savable changes.
                        If bUpdateEngInfoFromBillingRate AndAlso eng.IsSavable Then
                            eng.Save()
                        End If
                    ElseIf (EngBillingRates IsNot Nothing AndAlso EngBillingRates.Count > 0) OrElse
                           (EngBillingRatesHistory IsNot Nothing AndAlso EngBillingRatesHistory.Count > 0) Then
                        ' The warning appears only if the caller actually supplied rates or rate
                        ' history; an unsavable list with no caller input passes silently.
                        ex.SetWarnings(ApiError.Unknown, "Saving BillingRate and BillingRateHistory failed.")
                    End If
                End If

                If products IsNot Nothing AndAlso products.Count > 0 Then
                    If products.IsSavable Then
                        products.Save()
                    ElseIf (EngProducts IsNot Nothing AndAlso EngProducts.Count > 0) OrElse
                        (EngProductSplitBillOverrides IsNot Nothing AndAlso EngProductSplitBillOverrides.Count > 0) Then
                        ex.SetWarnings(ApiError.Unknown, "Saving product and SplitBillFixedFeeOverride failed.")
                        ' Each product's broken rules become warnings rather than errors, with the
                        ' same -1 fallback to the raw description as the engagement rules.
                        For Each product As ProductEntity In products
                            Dim tResString As New Text.StringBuilder()
                            For Each brokenRule As Csla.Rules.BrokenRule In product.GetAllBrokenRules()
                                iappID = COMUtility.GetApiErrorCode(brokenRule.RuleName, brokenRule.Description, sMessage)
                                If iappID = -1 Then
                                    ex.SetWarnings(iappID, brokenRule.Description)
                                Else
                                    ex.SetWarnings(iappID, sMessage)
                                End If
                            Next
                        Next product
                    End If
                End If

                ' Count <> 0 here behaves like the Count > 0 checks above, since a count cannot be
                ' negative.
                If fixedFees IsNot Nothing AndAlso fixedFees.Count <> 0 Then
                    If fixedFees.IsSavable Then
                        fixedFees.Save()
                    ElseIf (EngFixedFees IsNot Nothing AndAlso EngFixedFees.Count > 0) OrElse
                           (EngFixedFeeItems IsNot Nothing AndAlso EngFixedFeeItems.Count > 0) OrElse
                           (EngFFSplitBillOverrides IsNot Nothing AndAlso EngFFSplitBillOverrides.Count > 0) OrElse
                           (EngFFISplitBillOverrides IsNot Nothing AndAlso EngFFISplitBillOverrides.Count > 0) Then
                        ex.SetWarnings(ApiError.Unknown, "Saving FixedFee, FixedFeeItem and SplitBillFixedFeeOverride failed.")
                        ' Fixed-fee broken rules are reported per fixed fee as warnings, using the
                        ' same code mapping as products.
                        For Each fixedFee As FixedFeeEntity In fixedFees
                            Dim tResString As New Text.StringBuilder()
                            For Each brokenRule As Csla.Rules.BrokenRule In fixedFee.GetAllBrokenRules()
                                iappID = COMUtility.GetApiErrorCode(brokenRule.RuleName, brokenRule.Description, sMessage)
                                If iappID = -1 Then
                                    ex.SetWarnings(iappID, brokenRule.Description)
                                Else
                                    ex.SetWarnings(iappID, sMessage)
                                End If
                            Next brokenRule
                        Next fixedFee
                    End If
                End If
            End If

            ' User-defined fields are saved last and only on success, under the same update-needed
            ' test. A UDF failure is logged as "engagement updated" because the entity save has
            ' already committed.
            If (tResult = ApiError.NoError) Then
                If bUpdateEng AndAlso _bUpdateFromXML Or Not _bUpdateFromXML Then ''Save eng only when needed
                    ex.SetLogs(8, tResult, "Update Returns:")
                    tResult = interSaveUDF("", True)
                    If tResult <> ApiError.NoError Then
                        ex.SetLogs(2, "Engagement [" & Name & "] has been updated, but save UDF failed.", "")
                        ex.SetError(tResult, "Save UDF failed.", True, "")
                    End If
                End If
            Else
                ' On failure the method return carries the earlier result code, and a general
                ' Update Engagement failed error is added.
                Update = tResult
                tResult = ApiError.Unknown
                ex.SetError(ApiError.Unknown, "Update Engagement failed.", True, "")

            End If

            ''release the lock
            s = LockEngagement(EngagementId, False)
            ' This runs after the normal-path unlock, which releases the lock whatever tResult is.
            ' Detailed outcomes are carried by the errors and warnings collected in ex.
            Update = ApiError.NoError


        Catch tEx As Exception
            ' On an exception the lock is released only when bRecordLocked is set, so a failure
            ' before locking does not try to unlock.
            If bRecordLocked Then
                s = LockEngagement(EngagementId, False)
            End If
            ex.CopyError(tEx, True)
        Finally
            ' Merging into mCPEx and writing the logs happen on every exit path. The entity
            ' references are then dropped.
            mCPEx.CopyError(ex, False)
            ex.WriteLogs(False)
            ex = Nothing

            eng = Nothing
            fixedFees = Nothing
            products = Nothing
            billingrates = Nothing
            objOriginal = Nothing

        End Try
    End Function
    ''' <summary>
    ''' iRetRows is passed straight to GetEngagementList; the default -1 is forwarded unchanged.
    ''' </summary>
    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As System.Data.DataSet
        Dim oAdapt As Csla.Data.ObjectAdapter
        Dim ds As DataSet
        Dim ex As ApiException

        ex = mCPEx.Clone()
        ex.SetSource(New StackFrame)      ' Set Stack to current method
        ex.SetLogs(3, iRetRows, "iRetRows:")

        ds = New DataSet
        oAdapt = New Csla.Data.ObjectAdapter
        Dim efi As EngagementNameValueList
        Dim iList As Object = Nothing

        GetList = Nothing
        Try
            InitializeGlobalContext()


            validateConnection()


            efi = EngagementNameValueList.GetEngagementList(iRetRows)
            ' The projection renames entity fields, for example AltName to AlternateName and
            ' CustId to CustomerId, and these names become the DataSet column names.
            iList = (From item In efi
                     Select item.Value.EngagementId, item.Value.Name, AlternateName = item.Value.AltName, item.Value.UserDefinedEngagementId, CustomerId = item.Value.CustId, CustomerName = item.Value.CustName, item.Value.BillingOfficeId, BillingOfficeName = item.Value.BillingOfficeDescription).ToList()

            ' ObjectAdapter.Fill builds a table from the public properties of the anonymous
            ' objects in the list.
            oAdapt.Fill(ds, iList)
            Return ds
        Catch tEx As Exception
            ' On failure the caller gets Nothing, and the cause is in mCPEx once Finally runs.
            GetList = Nothing
            ex.CopyError(tEx, True)
        Finally
            mCPEx.CopyError(ex, False)
            ex.WriteLogs(False)
            ex = Nothing
        End Try

    End Function

    Public Function GetBillingOffice(ByVal sBillingOfficeId As String) As System.Data.DataSet
        Dim oAdapt As Csla.Data.ObjectAdapter
        Dim ds As DataSet
        Dim ex As ApiException

        ex = mCPEx.Clone()
        ex.SetSource(New StackFrame)      ' Set Stack to current method
        ex.SetLogs(3, sBillingOfficeId, "sBillingOfficeId:")

        ds = New DataSet
        oAdapt = New Csla.Data.ObjectAdapter
        Dim efi As EngagementBillingOfficeNameValueList
        Dim iList As Object = Nothing

        GetBillingOffice = Nothing
        Try
            InitializeGlobalContext()


            validateConnection()


            ' A non-GUID sBillingOfficeId throws in New Guid; the exception is caught and the
            ' method returns Nothing.
            efi = EngagementBillingOfficeNameValueList.GetBillingOffice(New Guid(sBillingOfficeId))
            ' The projection keeps every property name as it is, so the columns match the
            ' billing-office list's field names.
            iList = (From item In efi
                     Select item.Value.BillingOfficeId, item.Value.Description, item.Value.BaseCurrency, item.Value.Deleted, item.Value.CostCenter, item.Value.RecognizeRevenue, item.Value.CostRateToUse, item.Value.FedAudit, item.Value.AuditEnabledDate, item.Value.InvoiceFormatSelection, item.Value.Active, item.Value.DefaultInvoiceFormat, item.Value.DefaultPaymentTerms, item.Value.PreventRateChanges, item.Value.UseInvoiceApproval, item.Value.PreventTaxChanges, item.Value.PreventWriteUps, item.Value.UseTwoLevelApproval, item.Value.AllowEngagementOverride, item.Value.SecondLevelApprover, item.Value.UseTwoLevelOnContractOverage, item.Value.UseTwoLevelOnWOffs, item.Value.EngagementBillable, item.Value.ForceFixedFeeSelection, item.Value.RestrictTaskAssignments, item.Value.AllowOverrideTaskRestriction, item.Value.AdditionalItem).ToList()
            oAdapt.Fill(ds, iList)
            Return ds
        Catch tEx As Exception
            GetBillingOffice = Nothing
            ex.CopyError(tEx, True)
        Finally
            mCPEx.CopyError(ex, False)
            ex.WriteLogs(False)
            ex = Nothing
        End Try

    End Function
    Public Function GetByCustomerId(ByVal sCustomerId As String) As System.Data.DataSet
        Dim oAdapt As Csla.Data.ObjectAdapter
        Dim ds As DataSet
        Dim ex As ApiException

        ex = mCPEx.Clone()
        ex.SetSource(New StackFrame)      ' Set Stack to current method
        ex.SetLogs(3, sCustomerId, "sCustomerId:")

        ds = New DataSet
        oAdapt = New Csla.Data.ObjectAdapter
        Dim efi As EngagementNameValueList
        Dim iList As Object = Nothing

        GetByCustomerId = Nothing
        Try
            InitializeGlobalContext()


            validateConnection()


            ' The customer id must parse as a GUID. The result has a smaller column set, with
            ' EngagementDescription exposed as Description.
            efi = EngagementNameValueList.GetEngagementByCustomerId(New Guid(sCustomerId))
            iList = (From item In efi
                     Select item.Value.EngagementId, item.Value.Name, Description = item.Value.EngagementDescription, CustomerId = item.Value.CustId, item.Value.BillingOfficeId).ToList()
            oAdapt.Fill(ds, iList)
            Return ds
        Catch tEx As Exception
            GetByCustomerId = Nothing
            ex.CopyError(tEx, True)
        Finally
            mCPEx.CopyError(ex, False)
            ex.WriteLogs(False)
            ex = Nothing
        End Try

    End Function

    Public Function GetByCustomerName(ByVal sCustomerName As String) As System.Data.DataSet
        Dim oAdapt As Csla.Data.ObjectAdapter
        Dim ds As DataSet
        Dim ex As ApiException

        ex = mCPEx.Clone()
        ex.SetSource(New StackFrame)      ' Set Stack to current method
        ex.SetLogs(3, sCustomerName, "sCustomerName:")

        ds = New DataSet
        oAdapt = New Csla.Data.ObjectAdapter
        Dim efi As EngagementNameValueList
        Dim iList As Object = Nothing

        GetByCustomerName = Nothing
        Try
            InitializeGlobalContext()

            validateConnection()


            ' The "c" argument is passed through to GetEngagementByName unchanged. The projection
            ' matches GetList's, so both DataSets have the same columns.
            efi = EngagementNameValueList.GetEngagementByName(sCustomerName, "c")
            iList = (From item In efi
                     Select item.Value.EngagementId, item.Value.Name, AlternateName = item.Value.AltName, item.Value.UserDefinedEngagementId, CustomerId = item.Value.CustId, CustomerName = item.Value.CustName, item.Value.BillingOfficeId, BillingOfficeName = item.Value.BillingOfficeDescription).ToList()
            oAdapt.Fill(ds, iList)
            Return ds
        Catch tEx As Exception
            GetByCustomerName = Nothing
            ex.CopyError(tEx, True)
        Finally
            mCPEx.CopyError(ex, False)
            ex.WriteLogs(False)
            ex = Nothing
        End Try

    End Function

End Class
