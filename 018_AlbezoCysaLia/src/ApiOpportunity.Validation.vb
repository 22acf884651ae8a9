' Validates, checks and maps the fields of an API opportunity. ValidateMe checks the status
' against the workflow setting, then runs metadata and user-defined-field checks, and records
' every failure on a clone of mCPEx. Each lookup helper points an ApiLookup at mCPCon, queries one
' condition and returns a Boolean; it writes its own clone's logs only when that clone holds an
' error. interSaveUDF sends the UDF XML through ApiUDF. AssignValues copies only the properties
' flagged in mCPVars onto an OpportunityEntity.
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.Opportunity
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IOpportunityBase

    ''' <summary>
    ''' bResult becomes False only when an exception reaches Catch. Failures passed to SetError are
    ''' reported to callers by copying the clone into mCPEx in Finally.
    ''' </summary>
    Private Function ValidateMe(ByVal objOriginal As ApiOpportunity) As Boolean
        Dim bResult As Boolean
        ' Working on a clone keeps this pass's errors and logs apart until Finally merges them
        ' into mCPEx.
        Dim mCPExD As ApiException = mCPEx.Clone
        mCPExD.SetSource(New StackFrame)
        Dim iCount As Integer = 0
        Try
            mCPExD.SetLogs(CPLogLevelType.Normal, "Initial Data Validation", "")

            Dim itemLookup As CPLogs
            Dim iRc As Integer

            ' With workflow enabled and not bypassed, an added record must arrive with an empty
            ' status and an edited record must carry an existing status code. Every other
            ' combination requires a valid, existing status.
            If IsWorkFlowEnabled() Then
                If ByPassWorkflow = False Then
                    If mAction = CPObjectAction.Add Then
                        ' Trim makes a status of only spaces count as empty, so "   " trims to
                        ' length 0 and passes.
                        If Trim(Me.Status.Id).Length > 0 Then
                            mCPExD.SetError(EX_STATUS_NULL)
                        End If
                    ElseIf mAction = CPObjectAction.Edit Then
                        ' OrElse skips the database lookup when IsValidId rejects the id, so
                        ' verifyIfIdExists only sees well-formed ids.
                        If COMUtility.IsValidId(Me.Status.Id) = False OrElse Not verifyIfIdExists(Status.Id, CPDbType.Guid, CPObjectLookupTable.OpportunityStatus, CPObjectLookupField.Code) Then
                            mCPExD.SetError(EX_STATUS_INVALID)
                        End If
                    End If
                    ' _origStatus is assigned just before ValidateWorkFlow, holding the status id
                    ' as submitted for both add and edit.
                    _origStatus = Me.Status.Id
                    iRc = ValidateWorkFlow(CPObjectType.Opportunity)

                    ' A nonzero result from ValidateWorkFlow is passed on unchanged as the error
                    ' number.
                    If iRc <> 0 Then
                        mCPExD.SetError(iRc, "Validate Workflow failed.")
                    End If
                Else
                    If COMUtility.IsValidId(Me.Status.Id) = False OrElse Not verifyIfIdExists(Status.Id, CPDbType.Guid, CPObjectLookupTable.OpportunityStatus, CPObjectLookupField.Code) Then
                        mCPExD.SetError(EX_STATUS_INVALID)
                    End If
                End If
            Else
                If COMUtility.IsValidId(Me.Status.Id) = False OrElse Not verifyIfIdExists(Status.Id, CPDbType.Guid, CPObjectLookupTable.OpportunityStatus, CPObjectLookupField.Code) Then
                    mCPExD.SetError(EX_STATUS_INVALID)
                End If
            End If

            ' Metadata validation runs unless the setting is Suppress, so Undefined and RunOnSave
            ' both run it.
            If Me.BypassMetadataCheck <> CPMetadataCheck.Suppress Then
                'Call Metadata layer to check
                itemLookup = ValidateMetadata(objOriginal)
                If itemLookup.Count > 0 Then
                    ' Each failed metadata item goes into the clone's log, then one error reports
                    ' the count; three failures give "3 items failed.".
                    For idx As Int16 = 0 To CType(itemLookup.Count - 1, Int16)
                        mCPExD.AddLog(itemLookup.Item(idx))
                    Next
                    mCPExD.SetError(EX_METADATA_VALIDATION, itemLookup.Count & " items failed.")
                End If
            End If

            ' validateUDF returns an error code, and any nonzero code becomes the error number.
            iCount = validateUDF()

            If iCount <> 0 Then
                mCPExD.SetError(iCount, "Validate UDF failed.")
            End If

            bResult = True
        Catch ex As Exception
            bResult = False
            mCPExD.CopyError(ex)
        Finally
            ' Finally always merges the clone into mCPEx and writes logs, so the validation trail
            ' is logged on success and on failure.
            mCPEx.CopyError(mCPExD)
            mCPEx.WriteLogs()
            mCPExD.Dispose()
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Numeric input maps "1" to Suppress, "2" to RunOnSave and anything else to Undefined. Text
    ''' input is matched against the enum member names. With a null setting, CStr yields an empty
    ''' value that becomes Undefined, but ToString in the text branch throws.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPMetadataCheck
        Select Case bisInputNumeric
            Case True
                Select Case CStr(oSwitchSetting)
                    Case "1"
                        Return CPMetadataCheck.Suppress
                    Case "2"
                        Return CPMetadataCheck.RunOnSave
                    Case Else
                        Return CPMetadataCheck.Undefined
                End Select

            Case Else
                Select Case oSwitchSetting.ToString
                    Case CPMetadataCheck.Suppress.ToString
                        Return CPMetadataCheck.Suppress
                    Case CPMetadataCheck.RunOnSave.ToString
                        Return CPMetadataCheck.RunOnSave
                    Case Else
                        Return CPMetadataCheck.Undefined
                End Select
        End Select
    End Function
    ''' <summary>
    ''' Returns True when a RecordLock row exists for the id and was created by someone other than
    ''' the connected user. In that case it also stores that user's name in _resourceName for
    ''' callers. An invalid id records error -7 on the clone.
    ''' </summary>
    Private Function IsLocked(ByVal sOpportunityId As String) As Boolean
        Dim ds As New DataSet()
        Dim bLocked As Boolean = False
        Dim mCPExD As ApiException = mCPEx.Clone()
        Dim mSF As New StackFrame()
        Try
            mCPExD.SetSource(mSF)
            mSF = Nothing
            _oLookup.CPConnection = mCPCon
            mCPExD.SetLogs(CPLogLevelType.Minimal, sOpportunityId, "sOpportunityId: ")
            If Not COMUtility.IsValidId(sOpportunityId, True) Then
                mCPExD.SetError(-7, "Invalid or missing parameter.")
            End If
            ' The id is placed inside a quoted literal in the filter text, so Replace doubles each
            ' single quote; a'b becomes a''b.
            ds = _oLookup.GetLookupFields("RecordLock rl, Resources r", "rl.RecordId", "rl.CreatedBy", "r.Name", "rl.CreatedBy = r.ResourceId AND RecordId = '" & Replace(sOpportunityId, "'", "''") & "'")
            ' Only the first lock row is read. A lock created by the current AlbezoUserId counts
            ' as not locked.
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0)("CreatedBy").ToString <> mCPCon.AlbezoUserId Then
                bLocked = True
                _resourceName = CStr(ds.Tables(0).Rows(0)("Name"))
            End If
        Catch ex As Exception
            mCPExD.CopyError(ex)
        Finally
            mCPEx.CopyError(mCPExD)
            mCPEx.WriteLogs()
            mCPExD.Dispose()
            ' The DataSet is disposed here because GetLookupFields replaced the one created at the
            ' start.
            If Not ds Is Nothing Then ds.Dispose()
        End Try
        Return bLocked
    End Function
    ''' <summary>
    ''' Checks whether a row in sTableName has sFilterId equal to sId. The table and column are
    ''' placed into the SQL text, while the id is bound as the single parameter. The Request table
    ''' is searched without the Deleted filter, and every other table only matches rows with
    ''' Deleted=0.
    ''' </summary>
    Private Function verifyIfIdExists(ByVal sId As String, ByVal iDbType As CPDbType, ByVal sTableName As String, ByVal sFilterId As String) As Boolean
        Dim bValidId As Boolean
        Dim mCPExD As ApiException = mCPEx.Clone
        mCPExD.SetSource(New StackFrame)
        mCPExD.SetLogs(CPLogLevelType.Minimal, sId, "sId:")
        mCPExD.SetLogs(CPLogLevelType.Minimal, sTableName, "sTableName:")
        Try
            Dim sSQL As String
            Dim arrParams As New ArrayList
            Dim oLookUp As New ApiLookup

            If sTableName = CPObjectLookupTable.Request Then
                sSQL = "SELECT 1 FROM " & sTableName & " WITH (NOLOCK) WHERE " & sFilterId & "=?"
            Else
                sSQL = "SELECT 1 FROM " & sTableName & " WITH (NOLOCK) WHERE Deleted=0 AND " & sFilterId & "=?"
            End If

            ' Guid columns get the id converted by String2Guid, and other types receive the raw
            ' string.
            If iDbType = CPDbType.Guid Then
                arrParams.Add(New CPDBParameter("@Id", iDbType, COMUtility.String2Guid(sId)))
            Else
                arrParams.Add(New CPDBParameter("@Id", iDbType, sId))
            End If

            oLookUp.CPConnection = mCPCon

            bValidId = oLookUp.exists(sSQL, arrParams)
            mCPExD.SetLogs(CPLogLevelType.Detailed, CStr(bValidId), "")

            arrParams = Nothing
            oLookUp = Nothing
        Catch ex As Exception
            bValidId = False
            mCPExD.CopyError(ex)
        Finally
            ' The clone is never copied into mCPEx here, so a failed lookup reaches the caller
            ' only as False, with its own log written.
            If mCPExD.HasError Then mCPExD.WriteLogs()
            mCPExD = Nothing
        End Try

        Return bValidId

    End Function
    ''' <summary>
    ''' Defaults to True: a missing WorkflowEntity row or an exception leaves workflow enabled, so
    ''' only an explicit Enabled value of false turns the workflow rules off.
    ''' </summary>
    Private Function IsWorkFlowEnabled() As Boolean
        Dim ds As New DataSet()
        Dim bEnabled As Boolean = True
        Dim mCPExD As ApiException = mCPEx.Clone()
        mCPExD.SetSource(New StackFrame)
        mCPExD.SetLogs(CPLogLevelType.Minimal, "WorkflowEntity", "sTableName:")
        Try
            _oLookup.CPConnection = mCPCon

            ds = _oLookup.GetLookupFields("WorkflowEntity", "Enabled", "", "", "Entity = 'Opportunity'")
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' A DBNull Enabled value makes CBool throw, which is caught and leaves bEnabled
                ' True.
                bEnabled = CBool(ds.Tables(0).Rows(0)("Enabled"))
            End If
            mCPExD.SetLogs(CPLogLevelType.Detailed, CStr(bEnabled), "")
        Catch ex As Exception
            mCPExD.CopyError(ex)
        Finally
            If mCPExD.HasError Then mCPExD.WriteLogs()
            mCPExD = Nothing
            If Not ds Is Nothing Then ds.Dispose()
        End Try
        Return bEnabled

    End Function
    ''' <summary>
    ''' True only when exactly one non-deleted Contact row links PrimaryContact to Customer. Zero or
    ''' several matching rows, or an exception, give False.
    ''' </summary>
    Private Function ValidateCustomerContact() As Boolean
        Dim bValidate As Boolean
        Dim mCPExD As ApiException = mCPEx.Clone
        mCPExD.SetSource(New StackFrame)
        mCPExD.SetLogs(CPLogLevelType.Normal, "Validate opportunity main contact", "[ValidateCustomerContact]")
        Try
            Dim sSQL As String
            Dim arrParams As New ArrayList
            Dim oLookUp As New ApiLookup
            Dim ds As New DataSet

            ' Deleted is compared with binary literal 0x0, matching a bit or binary column.
            sSQL = "SELECT 1 FROM Contact WHERE CustomerId = ? AND ContactId = ? AND Deleted=0x0"

            arrParams.Add(New CPDBParameter("@CustomerId", CPDbType.Guid, COMUtility.String2Guid(Me.Customer.Id)))
            arrParams.Add(New CPDBParameter("@ContactId", CPDbType.Guid, COMUtility.String2Guid(Me.PrimaryContact.Id)))

            oLookUp.CPConnection = mCPCon

            ds = oLookUp.executeDataSet(sSQL, arrParams, CommandType.Text)

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count = 1 Then
                bValidate = True
            Else
                bValidate = False
            End If
            arrParams = Nothing
            ds = Nothing
        Catch ex As Exception
            bValidate = False
            mCPExD.CopyError(ex)
        Finally
            If mCPExD.HasError Then mCPExD.WriteLogs()
            mCPExD = Nothing
        End Try
        Return bValidate
    End Function
    ''' <summary>
    ''' Only BillingOffice.Id is used; the result is True when that office has at least one
    ''' DailyRateSetup row, and BillingType itself is not read.
    ''' </summary>
    Private Function ValidateBillingType() As Boolean
        Dim bValidate As Boolean
        Dim mCPExD As ApiException = mCPEx.Clone
        mCPExD.SetSource(New StackFrame)
        mCPExD.SetLogs(CPLogLevelType.Normal, "Validate billing type and billing office.", "[ValidateBillingType]")
        Try
            Dim sSQL As String
            Dim arrParams As New ArrayList
            Dim oLookUp As New ApiLookup
            Dim ds As New DataSet

            sSQL = "SELECT * FROM DailyRateSetup WITH (NOLOCK) WHERE BillingOfficeId = ?"

            arrParams.Add(New CPDBParameter("@BillingOfficeId", CPDbType.Guid, COMUtility.String2Guid(Me.BillingOffice.Id)))

            oLookUp.CPConnection = mCPCon

            ds = oLookUp.executeDataSet(sSQL, arrParams, CommandType.Text)

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                bValidate = True
            Else
                bValidate = False
            End If
            arrParams = Nothing
            ds = Nothing
        Catch ex As Exception
            bValidate = False
            mCPExD.CopyError(ex)
        Finally
            If mCPExD.HasError Then mCPExD.WriteLogs()
            mCPExD = Nothing
        End Try
        Return bValidate
    End Function

    ''' <summary>
    ''' True when FPBillingOffice is a non-deleted office with a non-deleted fiscal year that has at
    ''' least one non-deleted period, and its fiscal years leave no gaps.
    ''' </summary>
    Private Function ValidateFiscalPeriodBillingOffice() As Boolean
        Dim bValidate As Boolean
        Dim mCPExD As ApiException = mCPEx.Clone
        mCPExD.SetSource(New StackFrame)
        mCPExD.SetLogs(CPLogLevelType.Normal, "Validate billing type and billing office.", "[ValidateFiscalPeriodBillingOffice]")
        Try
            Dim sSQL As String
            Dim arrParams As New ArrayList
            Dim oLookUp As New ApiLookup
            Dim ds As New DataSet

            ' HasGap rounds each year's length to days from StartDate to 23:59 on EndDate, sums
            ' them and compares with the span from the earliest start to the latest end. Two
            ' abutting 365-day years sum to 730 and span 730, so HasGap is 0. If the second starts
            ' 31 days late, the span is 761 and HasGap is 1; an overlap also breaks the match.
            sSQL = "Select top 1 BO.BillingOfficeId " & _
            "From  BillingOffice BO  WITH (NOLOCK) " & _
            "INNER JOIN FiscalYear FY  WITH (NOLOCK)  ON BO.BillingOfficeID = FY.BillingOfficeID AND  FY.Deleted = 0 AND BO.Deleted = 0 " & _
            "INNER JOIN FiscalPeriod FP  WITH (NOLOCK)  ON FY.FiscalYearID = FP.FiscalYearID AND FP.Deleted = 0 " & _
            "INNER JOIN (select billingofficeid, " & _
            "case when sum(round(cast(datediff(hh, StartDate, dateadd(mi,59, dateadd(hh, 23,EndDate))) as float)/24,0)) = round(cast(datediff(hh, min(StartDate), dateadd(mi,59, dateadd(hh, 23,max(EndDate)))) as float)/24,0) then 0 else 1 end as HasGap " & _
            "from fiscalyear where deleted=0 and billingofficeid = @BillingOfficeId " & _
            "group by billingofficeid) t on BO.BillingOfficeId=t.BillingOfficeId and t.HasGap=0 " & _
            "WHERE  BO.BillingOfficeId = @BillingOfficeId "

            ' The query names @BillingOfficeId twice but binds one parameter, so both references
            ' share the same Guid.
            arrParams.Add(New CPDBParameter("@BillingOfficeId", CPDbType.Guid, COMUtility.String2Guid(Me.FPBillingOffice.Id)))

            oLookUp.CPConnection = mCPCon

            ds = oLookUp.executeDataSet(sSQL, arrParams, CommandType.Text)

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                bValidate = True
            Else
                bValidate = False
            End If
            arrParams = Nothing
            ds = Nothing
        Catch ex As Exception
            bValidate = False
            mCPExD.CopyError(ex)
        Finally
            If mCPExD.HasError Then mCPExD.WriteLogs()
            mCPExD = Nothing
        End Try
        Return bValidate
    End Function
    ''' <summary>
    ''' An empty sUDF falls back to _sxmlUDF. Returns ApiUDF.Save's code, or -1 when an exception
    ''' occurs; Finally merges the clone into mCPEx but writes no logs.
    ''' </summary>
    Private Function interSaveUDF(Optional ByVal sUDF As String = "", Optional ByVal bValidate As Boolean = False) As Integer
        Dim mCPExD As ApiException = mCPEx.Clone()
        mCPExD.SetSource(New StackFrame())
        Dim iError As Integer
        Dim oApiUDF As ApiUDF = Nothing
        Try
            If sUDF = String.Empty Then
                sUDF = _sxmlUDF
            End If

            oApiUDF = New ApiUDF
            With oApiUDF
                .Entity = Albezo.Base.BusinessBase.CPObjectType.Opportunity
                .EntityId = Me.OpportunityId
                .CPConnection = mCPCon
                .sxmlUDFFields = sUDF
                ' The UDF save follows the same metadata switch that ValidateMe consults.
                .MetadataCheck = Me.BypassMetadataCheck
                iError = .Save(bValidate)
            End With
        Catch ex As Exception
            mCPExD.CopyError(ex, False)
            iError = -1
        Finally
            mCPEx.CopyError(mCPExD)
            mCPExD.Dispose()
            If Not oApiUDF Is Nothing Then oApiUDF.Dispose()
        End Try
        Return iError
    End Function

    ''' <summary>
    ''' A property is copied only when mCPVars flags it as set, so fields the caller did not send
    ''' keep their entity values. Id-backed fields also need IsValidId, and a rejected id is skipped
    ''' rather than cleared.
    ''' </summary>
    Private Sub AssignValues(ByRef mOpportunity As OpportunityEntity)
        Dim i As Integer = 0
        Dim mCPExD As ApiException = mCPEx.Clone
        mCPExD.SetSource(New StackFrame)
        Try
            With mOpportunity
                If mCPVars.HasValue(CPAssignedVariables.Name) Then .Name = Me.Name
                If mCPVars.HasValue(CPAssignedVariables.AlternateName) Then .AlternateName = Me.AlternateName
                If mCPVars.HasValue(CPAssignedVariables.Description) Then .Description = Me.Description
                ' The customer is assigned only on Add, so an edit cannot move an opportunity to
                ' another customer.
                If Me._Action = CPObjectAction.Add AndAlso mCPVars.HasValue(CPAssignedVariables.Customer) Then
                    .CustomerId = COMUtility.Empty2IdentityField(Me.Customer.Id)
                End If

                If mCPVars.HasValue(CPAssignedVariables.SalesRep) And COMUtility.IsValidId(Me.SalesRep.Id) = True Then
                    .SalesRepId = COMUtility.Empty2IdentityFieldNullable(Me.SalesRep.Id)
                End If
                If mCPVars.HasValue(CPAssignedVariables.PrimaryContact) And COMUtility.IsValidId(Me.PrimaryContact.Id) = True Then
                    .PrimaryContactId = COMUtility.Empty2IdentityFieldNullable(Me.PrimaryContact.Id)
                End If
                If mCPVars.HasValue(CPAssignedVariables.OpportunityType) And COMUtility.IsValidId(Me.OpportunityType.Id) = True Then
                    .OpportunityType = COMUtility.Empty2IdentityFieldNullable(Me.OpportunityType.Id)
                End If
                If mCPVars.HasValue(CPAssignedVariables.Request) And COMUtility.IsValidId(Me.Request.Id) = True Then
                    .RequestId = COMUtility.Empty2IdentityFieldNullable(Me.Request.Id)
                End If
                If mCPVars.HasValue(CPAssignedVariables.BillingOffice) And COMUtility.IsValidId(Me.BillingOffice.Id) = True Then
                    .BillingOfficeId = COMUtility.Empty2IdentityFieldNullable(Me.BillingOffice.Id)
                End If
                ' BillingType and OpportunityCurrency are codes, so they only need to be non-empty
                ' rather than valid GUIDs.
                If mCPVars.HasValue(CPAssignedVariables.BillingType) And BillingType.Id.Length > 0 Then
                    .BillingType = COMUtility.Empty2CodeField(BillingType.Id)
                End If
                If mCPVars.HasValue(CPAssignedVariables.FPBillingOffice) And COMUtility.IsValidId(Me.FPBillingOffice.Id) = True Then
                    .FPBillingOfficeId = COMUtility.Empty2IdentityField(Me.FPBillingOffice.Id)
                End If
                If mCPVars.HasValue(CPAssignedVariables.StaffingWorkgroup) And COMUtility.IsValidId(Me.StaffingWorkgroup.Id) = True Then
                    .StaffingWorkgroupId = COMUtility.Empty2IdentityField(Me.StaffingWorkgroup.Id)
                End If
                If mCPVars.HasValue(CPAssignedVariables.Status) And COMUtility.IsValidId(Me.Status.Id) = True Then
                    .Status = COMUtility.Empty2IdentityFieldNullable(Me.Status.Id)
                End If
                ' Probability is assigned on every call, whether or not it was flagged.
                .Probability = CDec(Me.GetProbability())

                If mCPVars.HasValue(CPAssignedVariables.IncludeInForecast) Then .IncludeInForecast = Me.IncludeInForecast
                If mCPVars.HasValue(CPAssignedVariables.LockBudget) Then .LockBudget = Me.LockBudget

                If mCPVars.HasValue(CPAssignedVariables.RevenueForecast) AndAlso IsNumeric(Me.RevenueForecast) Then .RevenueForecast = Convert.ToDecimal(Me.RevenueForecast)

                If mCPVars.HasValue(CPAssignedVariables.InitialClose) AndAlso IsDate(Me.InitialClose) Then .InitialClose = Convert.ToDateTime(Me.InitialClose)
                If mCPVars.HasValue(CPAssignedVariables.RevisedClose) AndAlso IsDate(Me.RevisedClose) Then .RevisedClose = Convert.ToDateTime(Me.RevisedClose)
                If mCPVars.HasValue(CPAssignedVariables.OutcomeWon) Then .OutcomeWon = Me.OutcomeWon
                If mCPVars.HasValue(CPAssignedVariables.OutcomeLost) Then .OutcomeLost = Me.OutcomeLost
                If mCPVars.HasValue(CPAssignedVariables.OutcomeNoDecision) Then .OutcomeNoDecision = Me.OutcomeNoDecision
                If mCPVars.HasValue(CPAssignedVariables.OutcomeOther) Then .OutcomeOther = Me.OutcomeOther
                ' The test reads the entity's outcome flags after the assignments above, so an
                ' outcome already stored on the entity also allows ActualClose to be set.
                If mCPVars.HasValue(CPAssignedVariables.ActualClose) AndAlso (.OutcomeWon Or .OutcomeLost Or .OutcomeNoDecision Or .OutcomeOther) AndAlso IsDate(Me.ActualClose) Then .ActualClose = Convert.ToDateTime(Me.ActualClose)

                ' AvailableToAll is forced True on every call regardless of input.
                .AvailableToAll = True
                If mCPVars.HasValue(CPAssignedVariables.AwardedToCompetitor) And COMUtility.IsValidId(Me.AwardedToCompetitor.Id) = True Then .AwardedToCompetitorId = COMUtility.Empty2IdentityFieldNullable(Me.AwardedToCompetitor.Id)
                If mCPVars.HasValue(CPAssignedVariables.OutcomeDescription) Then .OutcomeDescription = CStr(COMUtility.Empty2Nothing(Me.OutcomeDescription, DbType.String, COMUtility.CPRetType.ReturnNothing, ""))
                If mCPVars.HasValue(CPAssignedVariables.OpportunityCurrency) And Me.OpportunityCurrency.Id.Length > 0 Then
                    .OpportunityCurrency = Me.OpportunityCurrency.Id.ToString
                End If
                If mCPVars.HasValue(CPAssignedVariables.OpportunityPriority) And COMUtility.IsValidId(Me.OpportunityPriority.Id) = True Then .OpportunityPriority = COMUtility.Empty2IdentityFieldNullable(Me.OpportunityPriority.Id)
                If mCPVars.HasValue(CPAssignedVariables.Product) And COMUtility.IsValidId(Me.Product.Id) = True Then .Product = COMUtility.Empty2IdentityFieldNullable(Me.Product.Id)
                If mCPVars.HasValue(CPAssignedVariables.Campaign) And COMUtility.IsValidId(Me.Campaign.Id) = True Then .CampaignId = COMUtility.Empty2IdentityFieldNullable(Me.Campaign.Id)
                If mCPVars.HasValue(CPAssignedVariables.CostCenter) And COMUtility.IsValidId(Me.CostCenter.Id) = True Then .CostCenterId = COMUtility.Empty2IdentityField(Me.CostCenter.Id)
                ' A non-empty list replaces the entity's competitors entirely, and invalid ids are
                ' dropped. An empty list leaves the existing competitors untouched.
                If Me.Competitors.Count > 0 Then
                    .Competitors.Clear()
                    For i = 0 To Me.Competitors.Count - 1
                        If COMUtility.IsValidId(Me.Competitors(i).Id) Then
                            .Competitors.NewItem.CompetitorId = New IdentityField(Of Guid)(New Guid(Me.Competitors(i).Id))
                        End If
                    Next
                End If
                ' Same replace rule as competitors: a non-empty sales team replaces the stored
                ' one, and an empty one changes nothing.
                If Me.SalesTeam.Count > 0 Then
                    .SalesTeams.Clear()
                    For i = 0 To Me.SalesTeam.Count - 1
                        If COMUtility.IsValidId(Me.SalesTeam(i).Id) Then
                            .SalesTeams.NewItem.ResourceId = New IdentityField(Of Guid)(New Guid(Me.SalesTeam(i).Id))
                        End If
                    Next
                End If
                .FromUI = True
                .ExternalClient = True
                ' The entity is flagged as coming from an external UI client, and all of its own
                ' metadata checks are bypassed.
                .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
            End With
        Catch ex As Exception
            mCPExD.CopyError(ex)
        End Try
        ' Errors reach mCPEx and the log only when the clone recorded one, and the clone is
        ' disposed either way.
        If mCPExD.HasError Then
            mCPEx.CopyError(mCPExD)
            mCPExD.WriteLogs()
        End If
        mCPExD.Dispose()
    End Sub

End Class
