Option Explicit On
#Region " Imports "

Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports Albezo.BusinessServices.Resource
Imports Albezo.Base.BusinessBase.Characters
Imports Albezo.Base.BusinessBase
Imports Albezo.CysaLia.MiscFunctions
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.CommonServices.BO
Imports System.Reflection
Imports Albezo.CommonServices

#End Region

Partial Public Class ApiResource
    Inherits APIEntityBase
#Region " Constructors "

#End Region

#Region " Private Members "

    'Business Services Objects

#End Region

#Region " Public Members "

#End Region

#Region " Internal Methods "

    Private Sub PopulateResourceEntity()

        Dim blnFirstRate As Boolean = False

        Dim DBActiveGUID As String
        Dim UpdateEntityActiveGUID As String
        Dim DBActivePFGUID As String
        Dim UpdateEntityPFGUID As String
        ' Errors are gathered on a clone and copied back onto mCPEx in Finally. The Catch swallows
        ' every exception, so callers must check mCPEx to learn whether the copy failed.
        Dim ApiExceptionObj As ApiException = mCPEx.Clone()
        Try
            ApiExceptionObj.SetSource(New StackFrame)

            With _oResource
                .ExternalClient = True
                .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)

                .FirstName = FirstName
                .LastName = LastName
                .MiddleName = MiddleName
                .AlternateName = AlternateName

                ' Name is always rebuilt from the first, middle and last names. It is never taken
                ' from a Name value on the incoming record.
                .Name = [Shared].CommandObjects.GetDescriptionCommand.GetFullName(FirstName, MiddleName, LastName).Description
                .Description = Description
                ' ----------IdentityField<String>-------
                .ResourceType = COMUtility.Empty2CodeField(ResourceType)
                .EmployeeType = COMUtility.Empty2CodeField(EmployeeType)
                ' ----------SmartDate--------
                .HireDate = HireDate
                .UserDefinedResourceId = UserDefinedResourceId
                .NTLoginID = NTUserId

                '------------IdentityField<String>-----------

                .TimeZone = COMUtility.Empty2CodeField(TimeZone.Id)

                ' ----------Currency Field--------
                .BaseCurrency = BaseCurrency

                ' ----------Boolean--------
                .AllowGaps = AllowGaps
                If _Action = CPObjectAction.ctInsert Then
                    ' On insert the password always comes from mCPVars. On update, an empty
                    ' incoming WebPassword writes the fixed value below instead.
                    .WebPassword = CStr(mCPVars.GetProperty("WebPassword"))
                ElseIf WebPassword Is Nothing OrElse WebPassword = String.Empty Then
                    .WebPassword = "ZzZzZzZzZzZzZzZz"
                Else
                    .WebPassword = CStr(mCPVars.GetProperty("WebPassword"))
                End If

                .ExemptFromResRequest = ExemptFromResRequest
                .ManagePersonalPortal = ManagePersonalPortal


                ' --- As not to mess with the Termination Behaviour which is well documented
                ' only set the termination date if it is a valid date and its different from what was retrieved

                If _Action = CPObjectAction.ctUpdate Then
                    ' Dates on or before 1/1/1753 are ignored. A new termination date also sets
                    ' UnassignRes, and this only happens on update.
                    If IsDate(TerminationDate) AndAlso TerminationDate > #1/1/1753# And .TerminationDate <> TerminationDate Then
                        .UnassignRes = True
                        .TerminationDate = TerminationDate
                    End If
                End If

                ' ResAddress

                .EmailAddress = Address.Email ' Optional
                .Address = Address.AddressLine 'Optional
                .City = Address.City 'Optional
                .Country = COMUtility.Empty2CodeField(Address.Country.Id)
                ' An empty Id is replaced by the null GUID string before conversion. The same
                ' pattern is used for every Guid identity field in this method.
                .Province = COMUtility.Empty2IdentityField(IIf(Address.StateProvince.Id = "", _NULLGUID, Address.StateProvince.Id))
                .PostalCode = Address.PostalCode
                '----------IdentiyField<Guid>-------------------
                .AddressLocation = COMUtility.Empty2IdentityField(IIf(Address.Location.Id = "", _NULLGUID, Address.Location.Id))
                .MobileNumber = Address.CellPhone
                .OfficeNumber = Address.OfficePhone
                .OfficeNumberExt = Address.OfficePhoneExt
                .FaxNumber = Address.Fax
                .PagerNumber = Address.Pager
                .HomePhoneNumber = Address.HomePhone

                .FirstPayroll = Payroll.FirstPayroll

                .PayrollGroup = Payroll.PayrollGroup

                ' --- IdentityField<String>
                .PayrollCycle = COMUtility.Empty2CodeField(Payroll.PayrollCycle.Id)

                ' --- Nullable decimal
                If Not Payroll.HoursPerDay Is Nothing Then
                    .HoursPerDay = Payroll.HoursPerDay
                Else
                    .HoursPerDay = Nothing
                End If

                .PayrollLagDays = Payroll.PayrollLagDays

                '--- IdentityField<String>
                .CertificationCycle = COMUtility.Empty2CodeField(Payroll.CertificationCycle.Id)

                ' --- Decimal
                .CertificationHours = Payroll.CertificationHours
                .NonWorkingDay = UpdateNonWorkingDays(Payroll.NonWorkingDay)
                ' --- Decimal
                .ConversionToDay = Payroll.ConversionToDay

                .LieuTimeCarryOver = Payroll.LieuCarryOver

                ' --- Int
                .PayrollLagDays = Payroll.PayrollLagDays
                ' --- Decimal
                .AnnualTargetHours = Payroll.AnnualTargetHours


                ' --- Decimal
                .AnnualVacationHours = Payroll.AnnualVacationHours
                ' --- Decimal
                .HolidayCarryOver = Payroll.VacationCarryOver


                ' With no incoming rates this block is skipped. On insert, the default rate below
                ' is still added.
                If _ApiResourceRates.Count > 0 Then


                    ' --- String
                    Dim sProvCode As String = String.Empty
                    ' --- String
                    Dim sProvGuid As String = String.Empty
                    Dim I As Integer = 0
                    ' Get the Keys of the Hash
                    Dim keyIndex As String()
                    ' The keys are copied into an array first, so the loop walks a fixed snapshot
                    ' of the Hashtable.
                    ReDim keyIndex(_ApiResourceRates.Keys.Count - 1)
                    _ApiResourceRates.Keys.CopyTo(keyIndex, 0)

                    While I < keyIndex.Length
                        ' --- ApiResouceRates (Service Object)


                        Dim oBSRate As RateEntity
                        Dim thisRate As New ApiResourceRate

                        thisRate = CType(_ApiResourceRates(keyIndex(I).ToString), ApiResourceRate)

                        ' A rate without its own resource, whether empty or the null GUID, is tied
                        ' to this record's ResourceId and Name. Name here is the incoming Name,
                        ' not the full name built into .Name above.
                        If thisRate.Resource.Id = String.Empty Or thisRate.Resource.Id = _NULLGUID Then
                            thisRate.Resource = New Identity(ResourceId, Name)
                        End If

                        Dim RateId As String = thisRate.ResourceRateId
                        thisRate.BypassMetadataCheck = BypassMetadataCheck

                        ' A valid existing id only updates Active and Comments. Dates and amounts
                        ' on an existing rate are never changed here, and an id with no matching
                        ' rate is skipped without error.
                        If COMUtility.IsValidId(RateId, False) Then
                            ' Update Rate
                            oBSRate = _oResource.Rates.FirstOrDefault(Function(rateItem As RateEntity)
                                                                          Return (rateItem.ResourceRateId.ToString = thisRate.ResourceRateId)
                                                                      End Function)
                            If Not oBSRate Is Nothing Then
                                oBSRate.Active = thisRate.Active
                                oBSRate.Comments = thisRate.Comments
                                ' Marking the rate Modified is what flags this in-place change for
                                ' saving.
                                oBSRate.Modified = True

                            End If
                        Else
                            ' Check if this is the first rate added to the Resource
                            If _Action = 1 AndAlso Not blnFirstRate Then
                                ' If the date is the 1/1/1984 mark that they have not passed in any other date
                                If System.DateTime.Compare(thisRate.EffectiveDate, System.Convert.ToDateTime("01/01/1984")) = 0 Then
                                    blnFirstRate = True
                                End If
                            End If

                            oBSRate = _oResource.Rates.NewItem
                            ' Add New Rate
                            oBSRate.EffectiveDate = thisRate.EffectiveDate
                            oBSRate.HourlyBillRate = thisRate.HourlyBilling
                            oBSRate.HourlyCostRate = thisRate.HourlyCost
                            ' An empty value becomes 0. For example, a blank DailyBilling gives
                            ' DailyBillRate 0 rather than a conversion failure.
                            oBSRate.DailyBillRate = System.Convert.ToDecimal(IIf(thisRate.DailyBilling.ToString = String.Empty, 0, thisRate.DailyBilling))
                            oBSRate.DailyCostRate = System.Convert.ToDecimal(IIf(thisRate.DailyCost.ToString = String.Empty, 0, thisRate.DailyCost))
                            oBSRate.OvertimeBillRate = System.Convert.ToDecimal(IIf(thisRate.OverTimeBilling.ToString = String.Empty, 0, thisRate.OverTimeBilling))
                            oBSRate.OvertimeCostRate = System.Convert.ToDecimal(IIf(thisRate.OverTimeCost.ToString = String.Empty, 0, thisRate.OverTimeCost))
                            oBSRate.Rate1 = System.Convert.ToDecimal(IIf(thisRate.Rate1.ToString = String.Empty, 0, thisRate.Rate1))
                            oBSRate.Rate2 = System.Convert.ToDecimal(IIf(thisRate.Rate2.ToString = String.Empty, 0, thisRate.Rate2))
                            oBSRate.Rate3 = System.Convert.ToDecimal(IIf(thisRate.Rate3.ToString = String.Empty, 0, thisRate.Rate3))
                            oBSRate.Currency = thisRate.Currency
                            oBSRate.Active = thisRate.Active

                            oBSRate.NewComment = thisRate.Comments
                        End If

                        I += 1
                    End While
                End If

                If _Action = CPObjectAction.ctInsert Then

                    ' On insert, a zero-valued default rate dated 01/01/1984 in the base currency
                    ' is added. This happens when there are no rates at all, or when the loop did
                    ' not flag a supplied new rate with exactly that date.
                    If _oResource.Rates.Count = 0 OrElse Not blnFirstRate Then

                        ' If the business entity does not have a rate and data was not passed back we will assume the Rate Data is
                        ' pre-populated with default values

                        ' Add rate code here
                        Dim mOResourceRate As RateEntity = _oResource.Rates.NewItem

                        mOResourceRate.Active = True
                        ' This date matches the one the loop tests for, so a supplied rate dated
                        ' 01/01/1984 can stand in for this default.
                        mOResourceRate.EffectiveDate = System.Convert.ToDateTime("01/01/1984")
                        mOResourceRate.HourlyBillRate = System.Convert.ToDecimal(0)
                        mOResourceRate.HourlyCostRate = System.Convert.ToDecimal(0)
                        mOResourceRate.DailyBillRate = System.Convert.ToDecimal(0)
                        mOResourceRate.DailyCostRate = System.Convert.ToDecimal(0)
                        mOResourceRate.OvertimeBillRate = System.Convert.ToDecimal(0)
                        mOResourceRate.OvertimeCostRate = System.Convert.ToDecimal(0)
                        mOResourceRate.Rate1 = System.Convert.ToDecimal(0)
                        mOResourceRate.Rate2 = System.Convert.ToDecimal(0)
                        mOResourceRate.Rate3 = System.Convert.ToDecimal(0)
                        mOResourceRate.Currency = _oResource.BaseCurrency
                        mOResourceRate.Comments = String.Empty
                        ' Rule checks are suppressed on this generated rate, since all its amounts
                        ' are zero.
                        mOResourceRate.SuppressRuleCheck = True
                    End If
                End If

                '----------------IdentiyField<Guid>---------------   ============================
                .PrimaryFunction = COMUtility.Empty2IdentityField(IIf(PrimaryFunction.Id = "", _NULLGUID, PrimaryFunction.Id))


                ' ---- SmartDate
                ' Pass in event date so reengine is not called(needs to be called as we need to recalculate eacm)
                If PrimaryFunction.Id.Length > 0 AndAlso PrimaryFunction.Id <> _NULLGUID Then
                    ' The third argument differs only by action: False on insert, True on update.
                    ' The same split is used for the title and organizational dates.
                    If _Action = CPObjectAction.ctInsert Then
                        .QEffectiveDate = GetEffectiveDate(PrimaryFuncEffectiveDate, HireDate, False)
                    Else
                        .QEffectiveDate = GetEffectiveDate(PrimaryFuncEffectiveDate, HireDate, True)
                    End If
                End If

                .Title = Title
                ' A blank Title still overwrites .Title, but it leaves TitleEffectiveDate as it
                ' was.
                If Title.Length > 0 Then
                    If _Action = CPObjectAction.ctInsert Then
                        .TitleEffectiveDate = GetEffectiveDate(TitleEffectiveDate, HireDate, False)
                    Else
                        .TitleEffectiveDate = GetEffectiveDate(TitleEffectiveDate, HireDate, True)
                    End If
                End If

                ' ----- IdenityField<Guid>
                .GlobalWorkgroup = COMUtility.Empty2IdentityField(IIf(GlobalWorkgroup.Id = "", _NULLGUID, GlobalWorkgroup.Id))
                ' ----- IdenityField<Guid>
                .Workgroup = COMUtility.Empty2IdentityField(IIf(Workgroup.Id = "", _NULLGUID, Workgroup.Id))


                Dim sIncomingReportsToId As String = String.Empty
                Dim sStoredReportsToId As String = String.Empty
                ' sStoredReportsToId holds the stored value and sIncomingReportsToId holds the
                ' incoming one. They are compared before .ReportsTo is overwritten below, so this
                ' step must stay ahead of that assignment.
                sStoredReportsToId = COMUtility.ValidatedId(_oResource.ReportsTo.DBValue.ToString, True, True)
                sIncomingReportsToId = COMUtility.ValidatedId(ReportsTo.Id, True, True)
                If sIncomingReportsToId <> sStoredReportsToId Then
                    If sIncomingReportsToId = String.Empty AndAlso sStoredReportsToId = _NULLGUID Then
                        .ReportsToChanged = False
                    Else
                        .ReportsToChanged = True
                    End If
                Else
                    .ReportsToChanged = False
                End If
                ' An empty Id clears the field to Guid.Empty. Any other value goes through New
                ' Guid, which throws FormatException on a malformed string. That exception lands
                ' in the Catch and leaves the rest of the copy undone.
                If ReportsTo.Id = String.Empty Then
                    .ReportsTo = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Guid.Empty)  ' null guid
                Else
                    .ReportsTo = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(ReportsTo.Id), True)
                End If

                ' --- Smart Date
                If _Action = CPObjectAction.ctInsert Then
                    ' The date is stored as a short-date string, so its text follows the current
                    ' culture's date format.
                    .OrganizationalInfoEffectiveDate = FormatDateTime(GetEffectiveDate(OrganizationalInfoEffectiveDate, HireDate, False), DateFormat.ShortDate)
                Else
                    .OrganizationalInfoEffectiveDate = FormatDateTime(GetEffectiveDate(OrganizationalInfoEffectiveDate, HireDate, True), DateFormat.ShortDate)
                End If

                ' --- IdentityField<Guid>
                .CostCenter = COMUtility.Empty2IdentityField(IIf(CostCenter.Id = "", _NULLGUID, CostCenter.Id))
                ' ----- IdentityField<Guid>
                DBActiveGUID = COMUtility.ValidatedId(TimeApprover.Id, True, True)
                ' The stored approver is read here, before .TimeApprover is replaced below, so the
                ' change flag reflects the value that was previously saved.
                UpdateEntityActiveGUID = COMUtility.ValidatedId(_oResource.TimeApprover.DBValue.ToString, True, True)
                If DBActiveGUID <> UpdateEntityActiveGUID Then
                    If DBActiveGUID = String.Empty AndAlso UpdateEntityActiveGUID.Equals(Guid.Empty) Then
                        .primaryTimeApproverChanged = False
                    Else
                        .primaryTimeApproverChanged = True
                    End If
                Else
                    .primaryTimeApproverChanged = False
                End If
                If TimeApprover.Id = String.Empty Then
                    .TimeApprover = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Guid.Empty)
                Else
                    .TimeApprover = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(TimeApprover.Id), True)
                End If


                ' --------- IdentityField<Guid>
                DBActivePFGUID = COMUtility.ValidatedId(ExpenseApprover.Id, True, True)
                UpdateEntityPFGUID = COMUtility.ValidatedId(_oResource.ExpenseApprover.DBValue.ToString, True, True)
                If DBActivePFGUID <> UpdateEntityPFGUID Then
                    If DBActivePFGUID = String.Empty AndAlso UpdateEntityActiveGUID.Equals(Guid.Empty) Then
                        .primaryExpenseApproverChanged = False
                    Else
                        .primaryExpenseApproverChanged = True
                    End If
                Else
                    .primaryExpenseApproverChanged = False
                End If
                If ExpenseApprover.Id = String.Empty Then
                    .ExpenseApprover = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Guid.Empty)
                Else
                    .ExpenseApprover = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(ExpenseApprover.Id), True)
                End If

                ' ======================
                ' Manipulating Roles - As a check for existing roles is done, only add new roles and delete old roles
                Dim existingRoles = New HashSet(Of String)(From x In .Roles
                                                           Select RoleId = x.RoleId.ToString)

                'Note: Updated the roleId to match the Guid.ToString used by the Service Layer
                Dim roleAdds = Me.ResourceRoles.Except(existingRoles, StringComparer.OrdinalIgnoreCase)

                ' NOTE: Roles in the BO that are not in the DTO will be deleted which is the desired behavior, this must preceed the ADDs
                For Each existingRole As Object In existingRoles
                    'NOTE: need to check if each role is assigned by the current user being passed in, if it isn't something else will delete somebodies role assignments.
                    If Not Me.ResourceRoles.Contains(CStr(existingRole), StringComparer.OrdinalIgnoreCase) Then
                        ' existingRoles is a separate HashSet, so removing from .Roles inside this
                        ' loop does not disturb the enumeration.
                        Dim oRoleDelete As RoleEntity = .Roles.FirstOrDefault(Function(x As RoleEntity) x.RoleId.ToString = existingRole)
                        .Roles.Remove(oRoleDelete)
                    End If
                Next

                'Note: Deleted Roles need to be performed before additions incase we try to change the primary role 
                'Add roles now
                For Each roleAdd As String In roleAdds
                    ' Each added role id must be a GUID string. New Guid throws otherwise, and the
                    ' Catch then stops the remaining adds.
                    Dim oRole As RoleEntity = .Roles.NewItem()
                    oRole.RoleId = New Guid(roleAdd)
                Next


                ' existingRoles is reused here to hold feature codes, not roles.
                existingRoles = New HashSet(Of String)(From x In .Features
                                                       Select x.FeatureCode)
                ' Notes on the BUL logic: This logic is for teh BUL feature only in the context of adding a new user.
                ' Any BUL featurse added via the ADD USER process will be ADDED post resource creation not within the Resource object in memory when it's saved.
                ' So therefore preemptively deleting will not result in the desired behavior as it will just add it in after the deletion.
                ' COMMENT: WHen creating a Resource to have a BUL feature added now we will just bypass this process.
                Dim featureAdds = Me.ResourceFeatures.Except(existingRoles, StringComparer.OrdinalIgnoreCase)
                For Each existingFeature As Object In existingRoles
                    'NOTE: need to check if each role is assigned by the current user being passed in, if it isn't something else will delete somebodies role assignments.
                    If Not Me.ResourceFeatures.Contains(CStr(existingFeature), StringComparer.OrdinalIgnoreCase) Then
                        ' BUL is never removed here, even when the incoming list omits it.
                        If String.Compare(existingFeature.ToString, "BUL", True) <> 0 Then
                            Dim oFeatureDelete As FeatureEntity = .Features.FirstOrDefault(Function(x As FeatureEntity) x.FeatureCode = existingFeature)
                            .Features.Remove(oFeatureDelete)
                        End If

                    End If
                Next

                For Each featureNew As String In featureAdds

                    ' BUL is never added here, whatever the incoming list holds.
                    If String.Compare(featureNew, "BUL", True) <> 0 Then
                        ' ******NOTE: MODIFIED THE ABOVE LINE SO THAT BULL CANNOT GET ASSIGNED*******
                        ' only add new feature
                        Dim oFeature As FeatureEntity = .Features.NewItem()
                        ' Feature codes are stored in upper case.
                        oFeature.FeatureCode = featureNew.ToUpper
                    End If
                Next

                ' =================================================
            End With

        Catch ex As Exception
            ' Passing True here and False below controls how the error is copied in each
            ' direction. Logs are written in Finally, whether or not an error occurred.
            ApiExceptionObj.CopyError(ex, True)
        Finally
            mCPEx.CopyError(ApiExceptionObj, False)
            mCPEx.WriteLogs(False)
            ApiExceptionObj.Dispose()
        End Try
    End Sub
#Region " Properties "

#End Region

#End Region
End Class
