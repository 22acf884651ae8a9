' Loads one resource record from the business services layer into this partial ApiResource and
' returns a status code. It also returns a name-ordered list of non-deleted resources. GetById
' checks the connection and the id, confirms the resource exists, fetches the entity, and copies
' its fields into the main properties, the Address and Payroll sub-objects, a keyed rate
' collection, the role and feature lists, and the UDF xml. Nullable columns pass through
' DBNull2Nothing, and reference fields are copied only when Guid2String returns a value. Both
' methods report problems through mCPEx and write its logs in a Finally block, so logging happens
' on every exit path.
Option Explicit On
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.Base.Global

Partial Public Class ApiResource
    Inherits APIEntityBase

    'Flags

    'Collections

    'Flags


    'Resource Entity

    Public Overrides Function GetById(Optional sId As String = "") As Integer

        ' Return code of GetById. It stays 0 unless one of the checks below assigns -7, -10 or the
        ' connection error code.
        Dim iErr As Integer
        ' Scratch id string, reused for both the CreatedBy and the UpdatedBy signatures.
        Dim sCreatedBy As String = String.Empty
        ' Scratch date, reused for both the created and the updated timestamps. Each use
        ' overwrites it before it is read.
        Dim dCreatedOn As Date = New Date(1753, 1, 1)
        ' Lookup helper used only to fetch the UDF xml. It is disposed in the Finally block
        ' whether or not loading succeeds.
        Dim oLookup As ApiLookup = New ApiLookup
        Dim oRateElem As Albezo.BusinessServices.Resource.RateEntity

        Try

            ' Gives mCPEx the current stack frame before any logging or error call, so entries
            ' written later are attributed to this method.
            mCPEx.SetSource(New System.Diagnostics.StackFrame)

            ' Resets the action marker to 0 each time this method starts loading.
            _Action = 0

            ' Queues the requested id for the log. It is written by WriteLogs in the Finally
            ' block.
            mCPEx.SetLogs(3, sId, "[sId]")

            InitializeGlobalContext()

            ' Sets the connection error through mCPEx when validation fails. The shown code does
            ' not return here, so whether loading continues depends on how SetError handles its
            ' third argument.
            If Not validateConnection() Then
                iErr = CPERR_CONNECTION_NOT_VALID
                mCPEx.SetError(iErr, "", True, "")
            End If

            ' The lookup needs the same connection before GetUDF is called near the end of the
            ' load.
            oLookup.CPConnection = mCPCon

            ' An empty id loads nothing. It only copies the current ResourceId into sId, and iErr
            ' stays 0.
            If sId = String.Empty Then
                'Legacy ID works for CP.Variables only, so setting Resource Id ID to the internal value of the CP.Variables objetc
                sId = ResourceId
            Else

                ' Every later step requires a well-formed id. Otherwise the Else branch at the end
                ' returns -7 and leaves all properties unchanged.
                If IsValidId(sId, True) Then

                    ' Checks that the resource exists before it is fetched. A missing record is
                    ' reported with code -10 and the id in the message.
                    If Not Me.Exists(sId) Then
                        iErr = -10
                        mCPEx.SetError(iErr, "Resource: " & sId & " does not exist", True, "")
                    End If

                    ' Fetches the resource by Guid. The New Guid(sId) conversion relies on
                    ' IsValidId having accepted the string above.
                    _oResource = Global.Albezo.BusinessServices.Resource.ResourceEntity.GetResource(New Guid(sId), False)

                    Dim _oApiResourceRate As ApiResourceRate

                    '-- Main pane
                    ResourceId = _oResource.ResourceId.ToString
                    ' From here on, nullable database columns are converted with DBNull2Nothing,
                    ' so a DBNull becomes Nothing in the property.
                    FirstName = DBNull2Nothing(_oResource.FirstName)
                    MiddleName = DBNull2Nothing(_oResource.MiddleName)
                    LastName = DBNull2Nothing(_oResource.LastName)
                    Description = DBNull2Nothing(_oResource.Description)
                    UserDefinedResourceId = DBNull2Nothing(_oResource.UserDefinedResourceId)
                    Title = DBNull2Nothing(_oResource.Title)
                    ' Keeps the job title exactly as loaded, separate from the editable Title
                    ' property.
                    _sOrigJobTitle = Title

                    AlternateName = DBNull2Nothing(_oResource.AlternateName)
                    Language = DBNull2Nothing(_oResource.Language)
                    BaseCurrency = DBNull2Nothing(_oResource.BaseCurrency)

                    Signature = DBNull2Nothing(_oResource.Signature)
                    ' When the stored date does not pass IsDate, today's date is used instead. The
                    ' creator id falls back to _NULLGUID when IsValidId rejects it.
                    dCreatedOn = IIf(IsDate(DBNull2Nothing(_oResource.CreatedOn.Date)), DBNull2Nothing(_oResource.CreatedOn.Date), Now().Date)
                    sCreatedBy = IIf(IsValidId(DBNull2Nothing(_oResource.CreatedBy.Id.ToString), False), DBNull2Nothing(_oResource.CreatedBy.Id).ToString, _NULLGUID)
                    CreatedBy = New Albezo.CommonServices.DataTypes.Signature(ValidatedId(sCreatedBy, True, True), _oResource.CreatedBy.Name, _oResource.CreatedBy.AlternateName, dCreatedOn)
                    dCreatedOn = IIf(IsDate(DBNull2Nothing(_oResource.UpdatedOn.Date)), DBNull2Nothing(_oResource.UpdatedOn.Date), Now().Date)
                    sCreatedBy = IIf(IsValidId(DBNull2Nothing(_oResource.UpdatedBy.Id.ToString), False), DBNull2Nothing(_oResource.UpdatedBy.Id.ToString), _NULLGUID)
                    UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(ValidatedId(sCreatedBy, True, True), _oResource.UpdatedBy.Name, _oResource.UpdatedBy.AlternateName, dCreatedOn)

                    Deleted = DBNull2Nothing(_oResource.Deleted)

                    ' ResourceType holds only the referenced id as a string, and only when a type
                    ' is present.
                    If DBNull2Nothing(_oResource.ResourceType) IsNot Nothing Then
                        ResourceType = _oResource.ResourceType.Id.ToString
                    End If

                    '-- Left pane
                    Licensed = DBNull2Nothing(_oResource.Licensed)
                    ExemptFromResRequest = DBNull2Nothing(_oResource.ExemptFromResRequest)
                    ManagePersonalPortal = DBNull2Nothing(_oResource.ManagePersonalPortal)

                    ' Each reference such as ReportsTo is wrapped in an Identity only when
                    ' Guid2String gives a value. Otherwise the property keeps whatever it held
                    ' before this call.
                    If Guid2String(_oResource.ReportsTo.Id) IsNot Nothing Then
                        ReportsTo = New Albezo.CommonServices.DataTypes.Identity(Guid2String(_oResource.ReportsTo.Id), _oResource.ReportsTo.Name, _oResource.ReportsTo.AlternateName)
                    End If

                    If DBNull2Nothing(_oResource.EmployeeType) IsNot Nothing Then
                        EmployeeType = _oResource.EmployeeType.Id.ToString
                    End If

                    License = DBNull2Nothing(_oResource.License)
                    AllowGaps = DBNull2Nothing(_oResource.AllowGaps)
                    MailURL = DBNull2Nothing(_oResource.MailURL)

                    If Guid2String(_oResource.PrimaryFunction.Id) IsNot Nothing Then
                        PrimaryFunction = New Albezo.CommonServices.DataTypes.Identity(Guid2String(_oResource.PrimaryFunction.Id), _oResource.PrimaryFunction.Name)
                    End If
                    ' Stores PrimaryFunction.Id as loaded. It reads the property whether or not
                    ' the branch above assigned it, so a resource without a primary function
                    ' relies on the property's prior state.
                    _sOrigPrimaryFunction = PrimaryFunction.Id

                    HireDate = DBNull2Nothing(_oResource.HireDate.Date)
                    TerminationDate = DBNull2Nothing(_oResource.TerminationDate.Date)
                    SQLUserId = DBNull2Nothing(_oResource.LoginId)
                    NTUserId = DBNull2Nothing(_oResource.NTLoginID)

                    If Guid2String(_oResource.CostCenter.Id) IsNot Nothing Then
                        CostCenter = New Albezo.CommonServices.DataTypes.Identity(Guid2String(_oResource.CostCenter.Id), _oResource.CostCenter.Name)
                    End If

                    ' ReportsTo is recorded as loaded after CostCenter is filled. The same pattern
                    ' follows for each approver.
                    _sOrigReportTo = ReportsTo.Id

                    ' The approver ids are cast to Guid before Guid2String converts them. This
                    ' matches the pattern used for the other references.
                    If Guid2String(CType(_oResource.TimeApprover.Id, Guid)) IsNot Nothing Then
                        TimeApprover = New Albezo.CommonServices.DataTypes.Identity(Guid2String(CType(_oResource.TimeApprover.Id, Guid)), _oResource.TimeApprover.Name, _oResource.TimeApprover.AlternateName)
                    End If
                    _sOrigTimeApprover = TimeApprover.Id

                    If Guid2String(CType(_oResource.ExpenseApprover.Id, Guid)) IsNot Nothing Then
                        ExpenseApprover = New Albezo.CommonServices.DataTypes.Identity(Guid2String(CType(_oResource.ExpenseApprover.Id, Guid)), _oResource.ExpenseApprover.Name, _oResource.ExpenseApprover.AlternateName)
                    End If
                    _sOrigExpenseApprover = ExpenseApprover.Id

                    If Guid2String(CType(_oResource.DelegateTimeApprover.Id, Guid)) IsNot Nothing Then
                        ' The delegate approvers are written by name through mCPVars.SetProperty
                        ' instead of a property setter. The line after each one reads the value
                        ' back through the matching property to record its id as loaded.
                        mCPVars.SetProperty("DelegateTimeApprover", New Albezo.CommonServices.DataTypes.Identity(Guid2String(CType(_oResource.DelegateTimeApprover.Id, Guid)), _oResource.DelegateTimeApprover.Name, _oResource.DelegateTimeApprover.AlternateName), "", "")
                    End If
                    _sOrigDelegateTimeApprover = DelegateTimeApprover.Id

                    If Guid2String(CType(_oResource.DelegateExpenseApprover.Id, Guid)) IsNot Nothing Then
                        mCPVars.SetProperty("DelegateExpenseApprover", New Albezo.CommonServices.DataTypes.Identity(Guid2String(CType(_oResource.DelegateExpenseApprover.Id, Guid)), _oResource.DelegateExpenseApprover.Name, _oResource.DelegateExpenseApprover.AlternateName), "", "")
                    End If
                    _sOrigDelegateExpApprover = DelegateExpenseApprover.Id

                    ExpenseApprovalDelegated = DBNull2Nothing(_oResource.ExpenseApprovalDelegated)
                    TimeApprovalDelegated = DBNull2Nothing(_oResource.TimeApprovalDelegated)

                    If Guid2String(_oResource.GlobalWorkgroup.Id) IsNot Nothing Then
                        GlobalWorkgroup = New Albezo.CommonServices.DataTypes.Identity(Guid2String(_oResource.GlobalWorkgroup.Id), _oResource.GlobalWorkgroup.Name)
                    End If

                    If Guid2String(_oResource.Workgroup.Id) IsNot Nothing Then
                        Workgroup = New Albezo.CommonServices.DataTypes.Identity(Guid2String(_oResource.Workgroup.Id), _oResource.Workgroup.Name, _oResource.Workgroup.AlternateName)
                    End If
                    ' Both workgroup ids are recorded only after both workgroups have been
                    ' assigned.
                    _sOrigWorkgroup = Workgroup.Id
                    _sOrigGlobWorkgroup = GlobalWorkgroup.Id

                    ' Runs after Workgroup is loaded so the payroll sub-object receives the
                    ' workgroup id read for this resource.
                    Payroll.SetWorkGroupChanges(Workgroup.Id, True)

                    InOut = DBNull2Nothing(_oResource.InoutStatus)

                    If DBNull2Nothing(_oResource.TimeZone) IsNot Nothing Then
                        ' TimeZone passes its Id straight to Identity without Guid2String, unlike
                        ' the Guid-based references above.
                        TimeZone = New Albezo.CommonServices.DataTypes.Identity(_oResource.TimeZone.Id, _oResource.TimeZone.Name)
                    End If

                    InOutMsg = DBNull2Nothing(_oResource.InoutMsg)

                    '--- Main Tab
                    '-- "Address" pane
                    With Address
                        ' The address sub-object is keyed to the loaded ResourceId, normalised
                        ' through ValidatedId.
                        .ResourceId = ValidatedId(ResourceId, True, True)
                        If Guid2String(_oResource.AddressLocation.Id) IsNot Nothing Then
                            .Location = New Albezo.CommonServices.DataTypes.Identity(Guid2String(_oResource.AddressLocation.Id), _oResource.AddressLocation.Name)
                        End If
                        .AddressLine = DBNull2Nothing(_oResource.Address)
                        .City = DBNull2Nothing(_oResource.City)

                        If Guid2String(_oResource.Province.Id) IsNot Nothing Then
                            .StateProvince = New Albezo.CommonServices.DataTypes.Identity(Guid2String(_oResource.Province.Id), _oResource.Province.Name)
                        End If

                        ' Country, like TimeZone, is wrapped without Guid2String and only when the
                        ' reference is not null.
                        If DBNull2Nothing(_oResource.Country) IsNot Nothing Then
                            .Country = New Albezo.CommonServices.DataTypes.Identity(_oResource.Country.Id, _oResource.Country.Name)
                        End If

                        .PostalCode = DBNull2Nothing(_oResource.PostalCode)
                        .OfficePhone = DBNull2Nothing(_oResource.OfficeNumber)
                        .Email = DBNull2Nothing(_oResource.EmailAddress)
                        .OfficePhoneExt = DBNull2Nothing(_oResource.OfficeNumberExt)
                        .Fax = DBNull2Nothing(_oResource.FaxNumber)
                        .ShowCell = DBNull2Nothing(_oResource.MobileShow)
                        .CellPhone = DBNull2Nothing(_oResource.MobileNumber)
                        .ShowPager = DBNull2Nothing(_oResource.PagerShow)
                        .Pager = DBNull2Nothing(_oResource.PagerNumber)
                        .ShowHome = DBNull2Nothing(_oResource.HomePhoneShow)
                        .HomePhone = DBNull2Nothing(_oResource.HomePhoneNumber)
                        ' The update date and, when present, the updater id are also stored in
                        ' mCPVars with explicit DbType values.
                        mCPVars.SetProperty("UpdatedOn", DbType.Date, DBNull2Nothing(_oResource.UpdatedOn.Date), "", "updatedon", False)
                        If DBNull2Nothing(_oResource.UpdatedBy) IsNot Nothing Then
                            mCPVars.SetProperty("UpdatedById", DbType.Guid, Guid2String(CType(_oResource.UpdatedBy.Id, Guid)), "updatedbyid", "", False)
                        End If

                        ' Builds the address signature the same way as the entity-level UpdatedBy
                        ' above: today's date and _NULLGUID are the fallbacks for invalid values.
                        dCreatedOn = IIf(IsDate(DBNull2Nothing(_oResource.UpdatedOn.Date)), DBNull2Nothing(_oResource.UpdatedOn.Date), Now().Date)
                        sCreatedBy = IIf(IsValidId(DBNull2Nothing(_oResource.UpdatedBy.Id.ToString), False), DBNull2Nothing(_oResource.UpdatedBy.Id.ToString), _NULLGUID)
                        .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(ValidatedId(sCreatedBy, True, True), _oResource.UpdatedBy.Name, _oResource.UpdatedBy.AlternateName, dCreatedOn)

                        ' Leaves metadata checking enabled for the address sub-object.
                        .BypassMetadataCheck = CPMetadataCheck.NoBypass

                    End With

                    '-- "Payroll" pane
                    With Payroll
                        ' Payroll is keyed by the requested sId. Address is keyed by the id
                        ' returned from the entity.
                        .ResourceId = sId

                        Dim sNonWorkingDay As String

                        ' Each numeric payroll field is assigned only when the column is not null.
                        ' Otherwise it keeps its prior value. CDbl converts the stored numbers to
                        ' Double.
                        If DBNull2Nothing(_oResource.HoursPerDay) IsNot Nothing Then
                            .HoursPerDay = _oResource.HoursPerDay
                        End If

                        If DBNull2Nothing(_oResource.AnnualVacationHours) IsNot Nothing Then
                            .AnnualVacationHours = CDbl(_oResource.AnnualVacationHours)
                        End If

                        If DBNull2Nothing(_oResource.HolidayCarryOver) IsNot Nothing Then
                            .VacationCarryOver = CDbl(_oResource.HolidayCarryOver.Value)
                        End If

                        If DBNull2Nothing(_oResource.AnnualTargetHours) IsNot Nothing Then
                            .AnnualTargetHours = CDbl(_oResource.AnnualTargetHours)
                        End If

                        .PayrollGroup = DBNull2Nothing(_oResource.PayrollGroup)

                        ' FirstPayroll is assigned unconditionally. A null column becomes Nothing
                        ' through DBNull2Nothing.
                        .FirstPayroll = DBNull2Nothing(_oResource.FirstPayroll.Date)
                        If DBNull2Nothing(_oResource.PayrollCycle) IsNot Nothing Then
                            ' The payroll cycle Identity is built from the reference's ToString
                            ' text and its Name.
                            .PayrollCycle = New Albezo.CommonServices.DataTypes.Identity(_oResource.PayrollCycle.ToString, _oResource.PayrollCycle.Name)
                        End If

                        If DBNull2Nothing(_oResource.CertificationCycle) IsNot Nothing Then
                            .CertificationCycle = New Albezo.CommonServices.DataTypes.Identity(_oResource.CertificationCycle.ToString, _oResource.CertificationCycle.Name)
                        End If

                        If DBNull2Nothing(_oResource.CertificationHours) IsNot Nothing Then
                            .CertificationHours = CDbl(_oResource.CertificationHours)
                        End If

                        If DBNull2Nothing(_oResource.LieuTimeCarryOver) IsNot Nothing Then
                            .LieuCarryOver = CDbl(_oResource.LieuTimeCarryOver.Value)
                        End If

                        If DBNull2Nothing(_oResource.HolidayCarryOver) IsNot Nothing Then
                            .VacationCarryOver = CDbl(_oResource.HolidayCarryOver.Value)
                        End If

                        ' Non-working days are stored either as a number or as a seven-character
                        ' string of 0s and 1s. The branches below normalise both forms to seven
                        ' characters.
                        sNonWorkingDay = CStr(_oResource.NonWorkingDay)

                        If sNonWorkingDay <> String.Empty Then
                            ' A value of one to three characters that does not match the pattern
                            ' is treated as a numeric bitmask.
                            If sNonWorkingDay.Length > 0 And sNonWorkingDay.Length < 4 AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sNonWorkingDay, "[/w/s]") Then
                                'converting from number to binary string in reverse order

                                .NonWorkingDay = IIf(CShort(CLng(sNonWorkingDay) And 1) <> 0, "1", "0") & IIf(CShort(CLng(sNonWorkingDay) And 2) <> 0, "1", "0") & IIf(CShort(CLng(sNonWorkingDay) And 4) <> 0, "1", "0") & IIf(CShort(CLng(sNonWorkingDay) And 8) <> 0, "1", "0") & IIf(CShort(CLng(sNonWorkingDay) And 16) <> 0, "1", "0") & IIf(CShort(CLng(sNonWorkingDay) And 32) <> 0, "1", "0") & IIf(CShort(CLng(sNonWorkingDay) And 64) <> 0, "1", "0")

                            ElseIf sNonWorkingDay.Length = 7 And System.Text.RegularExpressions.Regex.IsMatch(sNonWorkingDay, "[0-1][0-1][0-1][0-1][0-1][0-1][0-1]") Then
                                ' A seven-character value made only of 0s and 1s is already in the
                                ' target form and is kept as is.
                                .NonWorkingDay = sNonWorkingDay
                            Else
                                ' Any other shape, such as "abc" or a value of four to six
                                ' characters, is replaced with "0000000".
                                .NonWorkingDay = "0000000"
                            End If

                        Else
                            ' An empty value also means no non-working days.
                            .NonWorkingDay = "0000000"
                        End If

                        If DBNull2Nothing(_oResource.ConversionToDay) IsNot Nothing Then
                            .ConversionToDay = CDbl(_oResource.ConversionToDay)
                        End If

                        If DBNull2Nothing(_oResource.PayrollLagDays) IsNot Nothing Then
                            .PayrollLagDays = _oResource.PayrollLagDays
                        End If

                        If DBNull2Nothing(_oResource.ResourcePayrollUpdatedBy) IsNot Nothing Then
                            ' The payroll signature is built only when a payroll updater exists.
                            ' It uses the payroll-specific update date rather than the resource's.
                            .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(_oResource.ResourcePayrollUpdatedBy.Id.ToString, _oResource.ResourcePayrollUpdatedBy.Name, _oResource.ResourcePayrollUpdatedBy.AlternateName, DBNull2Nothing(_oResource.ResourcePayrollUpdatedOn.Date))
                        End If

                        ' Leaves metadata checking enabled for the payroll sub-object.
                        .BypassMetadataCheck = CPMetadataCheck.NoBypass

                    End With

                    ' Each stored rate becomes its own ApiResourceRate, sharing this object's
                    ' connection and the fetched resource entity.
                    For Each oRateElem In _oResource.Rates
                        _oApiResourceRate = New ApiResourceRate
                        _oApiResourceRate.CPConnection = mCPCon
                        _oApiResourceRate.SetCOMResource(_oResource)

                        ' Each rate's Resource identity pairs the rate's own ResourceId with the
                        ' parent resource's name and alternate name.
                        _oApiResourceRate.Resource = New Albezo.CommonServices.DataTypes.Identity(ValidatedId(CType(oRateElem.ResourceId, Global.System.Guid).ToString, True, True), _oResource.Name, _oResource.AlternateName)

                        ' The six base rates are read through .Value with no null check. Rate1 to
                        ' Rate3 below are copied only when not null.
                        _oApiResourceRate.HourlyBilling = oRateElem.HourlyBillRate.Value
                        _oApiResourceRate.HourlyCost = oRateElem.HourlyCostRate.Value
                        _oApiResourceRate.DailyBilling = oRateElem.DailyBillRate.Value
                        _oApiResourceRate.OverTimeBilling = oRateElem.OvertimeBillRate.Value
                        _oApiResourceRate.DailyCost = oRateElem.DailyCostRate.Value
                        _oApiResourceRate.OverTimeCost = oRateElem.OvertimeCostRate.Value

                        If DBNull2Nothing(oRateElem.Rate1) IsNot Nothing Then
                            _oApiResourceRate.Rate1 = oRateElem.Rate1.Value
                        End If
                        If DBNull2Nothing(oRateElem.Rate2) IsNot Nothing Then
                            _oApiResourceRate.Rate2 = oRateElem.Rate2.Value
                        End If
                        If DBNull2Nothing(oRateElem.Rate3) IsNot Nothing Then
                            _oApiResourceRate.Rate3 = oRateElem.Rate3.Value
                        End If

                        If DBNull2Nothing(oRateElem.UpdatedBy) IsNot Nothing Then
                            _oApiResourceRate.UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(DBNull2Nothing(oRateElem.UpdatedBy.Id.ToString), oRateElem.UpdatedBy.Name, oRateElem.UpdatedBy.AlternateName, DBNull2Nothing(oRateElem.UpdatedOn.Date))
                        End If

                        _oApiResourceRate.ResourceRateId = DBNull2Nothing(oRateElem.ResourceRateId)
                        _oApiResourceRate.Currency = DBNull2Nothing(oRateElem.Currency)
                        _oApiResourceRate.EffectiveDate = DBNull2Nothing(oRateElem.EffectiveDate.Date)
                        _oApiResourceRate.Active = DBNull2Nothing(oRateElem.Active)
                        _oApiResourceRate.CommentsHistory = DBNull2Nothing(oRateElem.Comments)

                        ' A rate without an id gets a synthetic key built from the current count.
                        ' For example, with two entries already present the key is "new2".
                        If _oApiResourceRate.ResourceRateId = String.Empty Then
                            _ApiResourceRates.Add("new" & _ApiResourceRates.Count.ToString, _oApiResourceRate)
                        Else
                            ' A rate whose id is already a key replaces the earlier entry, so the
                            ' last one read wins. Adding the same key twice would otherwise fail.
                            If _ApiResourceRates.Contains(_oApiResourceRate.ResourceRateId) Then
                                _ApiResourceRates.Remove(_oApiResourceRate.ResourceRateId)
                                _ApiResourceRates.Add(_oApiResourceRate.ResourceRateId, _oApiResourceRate)
                                _oApiResourceRate = Nothing
                            Else
                                _ApiResourceRates.Add(_oApiResourceRate.ResourceRateId, _oApiResourceRate)
                                _oApiResourceRate = Nothing
                            End If
                        End If

                        ' Releases the local reference on every path, including the synthetic-key
                        ' branch, which does not clear it.
                        _oApiResourceRate = Nothing

                    Next

                    Dim sr As Albezo.BusinessServices.Resource.RoleEntity, sf As Albezo.BusinessServices.Resource.FeatureEntity


                    ' Roles are stored as role id strings in the order the entity returns them.
                    If _oResource.Roles.Count > 0 Then
                        For Each sr In _oResource.Roles
                            _ResourceRoles.Add(sr.RoleId.ToString)
                        Next
                    End If

                    If _oResource.Features.Count > 0 Then
                        For Each sf In _oResource.Features
                            ' String.Compare with True ignores case, so "BUL", "bul" and any other
                            ' casing are all left out of the feature list.
                            If String.Compare(sf.FeatureCode, "BUL", True) <> 0 Then 'BUL (Bulletin) exist only in CP5
                                _ResourceFeatures.Add(sf.FeatureCode)
                            End If
                        Next
                    End If

                    'Populate the Resource User Defined Fields and the xml.
                    sxmlUDF = oLookup.GetUDF(CPEntity.Resource, CPUDFReturnType.CP5Format, sId, mCPCon.LoginUser.WorkgroupId, mCPCon.AlbezoUserId)


                    'Flag object as not dirty / Not new / Do not bypass metadata and data validation
                    BypassMetadataCheck = CPMetadataCheck.NoBypass

                    ' This flag is set only at the end of a successful load. An empty id, an
                    ' invalid id or an exception leaves it untouched.
                    _bCurrDataLoaded = True

                Else
                    ' Invalid ids are reported with False as the third argument, unlike the other
                    ' SetError calls here, and the method then returns -7.
                    mCPEx.SetError(-7, "Invalid sId value", False, "")
                    iErr = -7
                End If

            End If

        Catch ex As Exception
            ' Any exception raised while loading is copied into mCPEx. The method still returns
            ' iErr afterwards.
            mCPEx.CopyError(ex, True)
        Finally
            ' Logs are written and the lookup is released on every exit, including after an
            ' exception.
            mCPEx.WriteLogs(False)
            oLookup.Dispose()
        End Try

        ' Returns 0 on success or when sId is empty. Otherwise it returns the code set by
        ' whichever check failed.
        Return iErr

    End Function

    ''' <summary>
    ''' Returns the ids and names of resources, limited to iRetRows rows when iRetRows is zero or
    ''' more. The default of -1 returns every row.
    ''' </summary>
    Public Overrides Function GetList(Optional iRetRows As Short = -1) As DataSet

        Dim rsResults As Albezo.CommonServices.DataAccess.DBAccess = Nothing
        Dim strSelectSQL As String
        ' Starts as an empty DataSet, so callers get an empty set rather than Nothing when there
        ' is no connection or the query fails.
        Dim dataToReturn As DataSet = New DataSet()
        Dim oParams As New ArrayList()

        Try

            mCPEx.SetSource(New System.Diagnostics.StackFrame)

            ' Resets the action marker to 0, as GetById does.
            _Action = 0

            ' Only runs the query when the connection reports Connected. Otherwise it sets error
            ' -25.
            If mCPCon.Connected Then

                ' With iRetRows = 10 the text becomes "SELECT TOP 10 ResourceId, Name FROM
                ' Resources ...". Deleted rows are excluded, and the NOLOCK hint reads without
                ' taking shared locks.
                strSelectSQL = "SELECT" & IIf(iRetRows >= 0, " TOP " & iRetRows.ToString, String.Empty) & " ResourceId, Name FROM Resources WITH (NOLOCK) WHERE Deleted = 0 Order By Name Asc"

                rsResults = New Albezo.CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
                ' The query runs as plain text with no parameters. MissingSchemaAction.Add lets
                ' the DataSet create the returned columns.
                dataToReturn = rsResults.ExecuteDataSet(strSelectSQL, CType(Nothing, ArrayList), CommandType.Text, MissingSchemaAction.Add, 0)

            Else
                mCPEx.SetError(-25, "No Connection to the database", True, "")
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        Finally
            mCPEx.WriteLogs(False)
            ' rsResults is released only if it was created, which does not happen when the
            ' connection check fails.
            If Not rsResults Is Nothing Then
                rsResults.ReleaseObjects()
            End If
        End Try
        ' Returns the DataSet filled by the query, or the empty one created at the start if the
        ' query did not run or failed.
        Return dataToReturn
    End Function

End Class
