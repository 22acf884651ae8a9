' Copies billing rates and their effective-date histories from the API object into the
' engagement's business entities. PopulateBillingRates validates each entry in EngBillingRates and
' creates an entity for each entry without an id, seeding it with engagement defaults. It can also
' push engagement-level settings back onto mEngagement. On modify it then deletes rates: either
' those not sent, through RemoveBillingRateItems, or, for XML updates, those listed in
' delBRElementList. PopulateBillingRateHistories groups EngBillingRatesHistory by rate id and
' looks each rate up in mBillingRateList, so it only reaches rates already in that list. Each
' method logs per-item problems as warnings on its own clone of mCPEx and carries on with the next
' item.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Albezo.Base.BusinessBase
Imports Albezo.BusinessServices.Engagement
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.Extensions
Imports Csla.Core


Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IEngagementBase


#Region "Declaration"
#End Region


#Region "Billing Rate Methods"

    ''' <summary>
    ''' Builds or deletes BillingRateEntity items in mBillingRateList from EngBillingRates, and may
    ''' change mEngagement when a rate carries engagement-level settings.
    ''' </summary>
    Private Sub PopulateBillingRates(ByRef mEngagement As EngagementEntity, ByRef mBillingRateList As BillingRateEntityList)
        Dim mBillingRate As BillingRateEntity = Nothing
        Dim sNewId As String = String.Empty
        Dim BillingRateItems As New MobileList(Of Guid)

        ' The clone gets this method's stack frame as its source, so warnings written below are
        ' attributed here without altering the shared mCPEx.
        Dim trace As New StackFrame()
        Dim mCPExLocal As ApiException = mCPEx.Clone()
        mCPExLocal.SetSource(trace)
        trace = Nothing

        ' When no rates were sent, the loop and the unsent-rate removal are both skipped, but the
        ' XML deletion block further down still runs.
        If Not EngBillingRates Is Nothing AndAlso EngBillingRates.Count > 0 Then

            For Each eRate As ApiEngBillingRate In EngBillingRates
                Try
                    mBillingRate = Nothing
                    ' A new engagement's rates are pointed at the engagement id generated for this
                    ' request before they validate.
                    If mAction = CPObjectAction.Create Then
                        eRate.Engagement.Id = EngagementId
                    End If
                    ' A rate with no RateId is marked as a create before validateMe runs, so it is
                    ' validated as a new rate.
                    If (eRate.RateId Is Nothing OrElse eRate.RateId.Length = 0) Then
                        eRate._mAction = CPObjectAction.Create
                    End If
                    eRate.CPConnection = mCPCon
                    If eRate.validateMe() Then
                        ' New-rate branch: the engagement's customer, currency, billing type, cost
                        ' center and overtime settings are copied onto the API rate first, because
                        ' setDefaultRate derives the default values from them.
                        If eRate.RateId Is Nothing OrElse eRate.RateId.Length = 0 Then
                            eRate._EngCustomerId = mEngagement.CustomerId.ToString()
                            eRate._EngBillingCurrency = mEngagement.BillingCurrency.ToString()
                            eRate._EngBillingType = mEngagement.BillingType.ToString()
                            eRate._EngCostCenterId = COMUtility.FormatGuid(mEngagement.CostCenterId.ToString(), False)
                            eRate._Overtime = mEngagement.Overtime
                            If Not mEngagement.OvertimePercentage Is Nothing Then
                                eRate._OvertimePercentage = mEngagement.OvertimePercentage
                            End If
                            eRate.setDefaultRate()
                            ' The new id is recorded in BillingRateItems unless this is an XML
                            ' update, so the removal pass at the end keeps the rate just created.
                            sNewId = Guid.NewGuid.ToString
                            If Not _bUpdateFromXML Then
                                BillingRateItems.Add(New Guid(COMUtility.ValidatedId(sNewId, False, False)))
                            End If
                            mBillingRate = mBillingRateList.NewItem(New Guid(Customer.Id), New Guid(EngagementId), New Guid(sNewId))
                            ' DateTime.MinValue means no effective date was supplied, so the
                            ' entity keeps its own value.
                            If DateTime.Compare(eRate._dEffectiveDate, DateTime.MinValue) <> 0 Then
                                mBillingRate.EffectiveDate = eRate._dEffectiveDate
                            End If
                        ElseIf Not _bUpdateFromXML Then
                            BillingRateItems.Add(New Guid(COMUtility.ValidatedId(eRate.RateId, False, False)))
                        End If
                        ' mBillingRate is set only in the new-rate branch, so the field copying
                        ' below applies only to rates created in this call.
                        If Not mBillingRate Is Nothing Then
                            mBillingRate.ExternalClient = True
                            ' Marks the entity as changed by an external client and turns off
                            ' every metadata check for it.
                            mBillingRate.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
                            ' An empty id stores an empty IdentityField, clearing the office
                            ' rather than leaving a previous value.
                            If String.IsNullOrEmpty(eRate.BillingOffice.Id) Then
                                mBillingRate.BillingOfficeId = New IdentityField(Of Guid?)()
                            Else
                                mBillingRate.BillingOfficeId = New IdentityField(Of Guid?)(New Guid(eRate.BillingOffice.Id))
                            End If
                            If Not String.IsNullOrEmpty(eRate.BillingOfficeRateId) Then
                                mBillingRate.BillingOfficeRateId = New Guid(eRate.BillingOfficeRateId)
                            End If
                            If String.IsNullOrEmpty(eRate.BillingRole.Id) Then
                                mBillingRate.BillingRoleId = New IdentityField(Of Guid?)()
                            Else
                                mBillingRate.BillingRoleId = New IdentityField(Of Guid?)(New Guid(eRate.BillingRole.Id))
                            End If
                            mBillingRate.BillingCurrency = eRate.BillingCurrency
                            mBillingRate.CostCurrency = eRate.CostCurrency
                            ' -1 means the caller left the value unset; for example CostRate -1
                            ' keeps the entity's value, while 0 stores zero.
                            If eRate.CostRate <> -1 Then
                                mBillingRate.CostRate = eRate.CostRate
                            End If
                            If eRate.DiscountPercentage <> -1 Then
                                mBillingRate.Discount = eRate.DiscountPercentage
                            End If
                            If eRate.NegotiatedRate <> -1 Then
                                mBillingRate.NegotiatedRate = eRate.NegotiatedRate
                            End If
                            If eRate.OTCostRate <> -1 Then
                                mBillingRate.OTCostRate = eRate.OTCostRate
                            End If
                            mBillingRate.RequestOnly = eRate.RequestOnly
                            If String.IsNullOrEmpty(eRate.Resource.Id) Then
                                mBillingRate.ResourceId = New IdentityField(Of Guid?)()
                            Else
                                mBillingRate.ResourceId = New IdentityField(Of Guid?)(New Guid(eRate.Resource.Id))
                            End If
                            If eRate.StandardRate <> -1 Then
                                mBillingRate.StandardRate = eRate.StandardRate
                            End If


                            ' Engagement-level settings carried on the rate are written back to
                            ' mEngagement, and bUpdateEngInfoFromBillingRate records that this
                            ' happened.
                            If eRate.UpdateEngInfoRequired = True Then
                                bUpdateEngInfoFromBillingRate = True
                                ' NullId is treated like an empty id and clears the default
                                ' billing role.
                                If String.IsNullOrEmpty(eRate.DefaultBillingRole.Id) OrElse eRate.DefaultBillingRole.Id = NullId Then
                                    mEngagement.DefaultBillingRole = New IdentityField(Of Guid?)()
                                Else
                                    mEngagement.DefaultBillingRole = New IdentityField(Of Guid?)(New Guid(eRate.DefaultBillingRole.Id))
                                End If
                                ' The role has already been assigned above; a failed
                                ' checkDefaultBillingRole only records a VALID_CHECK error on the
                                ' local exception, and processing continues.
                                If Not eRate.DefaultBillingRole Is Nothing AndAlso eRate.DefaultBillingRole.Id.Length > 0 AndAlso eRate.DefaultBillingRole.Id <> NullId Then
                                    If Not eRate.checkDefaultBillingRole() Then
                                        mCPExLocal.SetError(CPError.VALID_CHECK, "DefaultBillingRole", True, "")
                                    End If
                                End If

                                If String.IsNullOrEmpty(eRate.CostCenter.Id) = False Then
                                    mEngagement.CostCenterId = New IdentityField(Of Guid)(New Guid(eRate.CostCenter.Id))
                                End If
                                mEngagement.Overtime = eRate.Overtime
                                ' -1 leaves the percentage unchanged; otherwise the percentage is
                                ' stored only when overtime is on. For example, Overtime False
                                ' with 15 stores 0, and Overtime True with 15 stores 15.
                                If eRate.OvertimePercentage <> -1 Then
                                    If mEngagement.Overtime Then
                                        mEngagement.OvertimePercentage = eRate.OvertimePercentage
                                    Else
                                        mEngagement.OvertimePercentage = 0
                                    End If
                                End If
                                If eRate.ExpenseMinimum <> -1 Then
                                    mEngagement.ExpenseMinimum = eRate.ExpenseMinimum
                                End If
                                mEngagement.EnableAutoUpdateCost = eRate.EnableAutoUpdateCost
                                mEngagement.EnableAutoUpdateRate = eRate.EnableAutoUpdateRate
                            End If
                        End If
                    Else
                        ' A rate that fails validation still keeps its existing id in
                        ' BillingRateItems, so the removal pass does not delete it.
                        If Not _bUpdateFromXML Then
                            If eRate.RateId IsNot Nothing AndAlso eRate.RateId.Length <> 0 Then
                                BillingRateItems.Add(New Guid(COMUtility.ValidatedId(eRate.RateId, False, False)))
                            End If
                        End If
                        ' Each failure is logged at once and the log list is cleared, so the next
                        ' rate's messages are not mixed with this one's.
                        mCPExLocal.SetWarnings(CPWarningErrorNumber.VALIDATE, "Validation failed for engagement billing rate.")
                        mCPExLocal.WriteLogs(False)
                        mCPExLocal.Logs.Clear()
                    End If
                Catch ex As Exception
                    mCPExLocal.SetWarnings(CPWarningErrorNumber.VALIDATE, "Create engagement billing rate failed.")
                    mCPExLocal.WriteLogs(False)
                    mCPExLocal.Logs.Clear()
                End Try
            Next

            ' On a non-XML modify, every rate whose id was not collected above is removed from the
            ' list.
            If mAction = CPObjectAction.Modify AndAlso Not _bUpdateFromXML Then
                RemoveBillingRateItems(BillingRateItems, mBillingRateList)
            End If
        End If

        ' XML modify requests delete only the rates named in delBRElementList.
        If mAction = CPObjectAction.Modify AndAlso _bUpdateFromXML AndAlso delBRElementList IsNot Nothing Then

            If delBRElementList.Count > 0 Then

                ' Federal-audit engagements get a warning and none of the listed rates are
                ' deleted.
                If objOriginal.FederalAudit Then
                    mCPExLocal.SetWarnings(CPWarningErrorNumber.XML_FEDERAL_AUDIT, "")
                Else
                    For Each subElement As XElement In delBRElementList
                        mBillingRate = Nothing
                        If subElement.HasElements = True Then
                            GetSubItemId(subElement, "BR", "")
                            If subElement.Element("rateid") IsNot Nothing Then
                                ' The rateid text is normalised by ValidatedId before the lookup,
                                ' and the rate found is removed from the list.
                                mBillingRate = mBillingRateList.FindBillingRateItem(New Guid(COMUtility.ValidatedId(subElement.Element("rateid").Value, False, False)))
                                mBillingRateList.Remove(mBillingRate)
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' The deletion list is cleared so a later call does not delete the same rates again.
        delBRElementList = Nothing
        mCPExLocal.WriteLogs(False)
        mCPExLocal = Nothing
    End Sub

    ''' <summary>
    ''' Removes every item of mList whose BillingRateId is not in EntityList, or every item when
    ''' EntityList is empty. On a federal-audit engagement, the first item due for removal produces
    ''' a warning and the loop stops, so nothing is removed.
    ''' </summary>
    Private Sub RemoveBillingRateItems(EntityList As MobileList(Of Guid), ByRef mList As BillingRateEntityList)
        Dim trace As New StackFrame()
        Dim mCPExLocal As ApiException = mCPEx.Clone()
        ' Int16 holds counts up to 32767, which is the range of list sizes this loop supports.
        Dim intCount As Int16 = 0

        mCPExLocal.SetSource(trace)
        trace = Nothing

        intCount = mList.Count
        ' The loop walks backwards so that RemoveAt does not shift items still to be visited. For
        ' ids A,B,C with EntityList {A,C}: index 2 keeps C, index 1 removes B, index 0 keeps A.
        Do While intCount >= 1
            ' An empty EntityList means no rate ids were collected, so every item is a candidate
            ' for removal.
            If EntityList.Count > 0 Then
                If Not EntityList.Contains(mList(intCount - 1).BillingRateId) Then
                    If objOriginal.FederalAudit Then
                        mCPExLocal.SetWarnings(CPWarningErrorNumber.XML_FEDERAL_AUDIT, "")
                        Exit Do
                    Else
                        mList.RemoveAt(intCount - 1)
                    End If
                End If
            Else
                If objOriginal.FederalAudit Then
                    mCPExLocal.SetWarnings(CPWarningErrorNumber.XML_FEDERAL_AUDIT, "")
                    Exit Do
                Else
                    mList.RemoveAt(intCount - 1)
                End If
            End If
            intCount -= 1
        Loop
        mCPExLocal.WriteLogs(False)
        mCPExLocal = Nothing
    End Sub

    ''' <summary>
    ''' Creates or updates BillingRateHistoryEntity rows under each billing rate named in
    ''' EngBillingRatesHistory, using defaults derived from the stored rate and mEngagement.
    ''' </summary>
    Private Sub PopulateBillingRateHistories(ByRef mEngagement As EngagementEntity, ByRef mBillingRateList As BillingRateEntityList)
        Dim mBillingRateRate As BillingRateEntity = Nothing
        Dim mBillingRateHistory As BillingRateHistoryEntity = Nothing
        Dim sNewId As String = String.Empty
        Dim mBillingRateHistoryList As List(Of ApiEngBillingRateHistory)
        Dim eBillingRateIds As IEnumerable(Of String) = Nothing
        Dim eRate As ApiEngBillingRate = Nothing
        Dim bCreate As Boolean = False

        Dim trace As New StackFrame()
        Dim mCPExLocal As ApiException = mCPEx.Clone()
        mCPExLocal.SetSource(trace)
        trace = Nothing

        If Not EngBillingRatesHistory Is Nothing AndAlso EngBillingRatesHistory.Count > 0 Then
            ' The distinct rate ids form the groups; each group is processed against a single rate
            ' entity.
            eBillingRateIds = (From newItem In EngBillingRatesHistory Select newItem.BillingRateId).Distinct()

            If eBillingRateIds.Count > 0 Then
                For Each sId As String In eBillingRateIds
                    ' Collects the history entries of this group, matching their BillingRateId to
                    ' sId through CompareGuid.
                    mBillingRateHistoryList = EngBillingRatesHistory.FindAll(Function(newEntry) (CompareGuid((newEntry.BillingRateId), sId)) = True).ToList
                    ' When mBillingRateList is missing or empty the group is skipped, and so is a
                    ' group whose rate is not found in it.
                    If (Not mBillingRateHistoryList Is Nothing) AndAlso (Not mBillingRateList Is Nothing) AndAlso (mBillingRateList.Count > 0) Then

                        mBillingRateRate = mBillingRateList.FindBillingRateItem(New Guid(COMUtility.ValidatedId(sId, False, False)))

                        If Not mBillingRateRate Is Nothing Then
                            ' A temporary API rate is rebuilt from the stored rate and engagement
                            ' so that getDefaultRate can load the rate tables and defaults the new
                            ' histories inherit.
                            eRate = New ApiEngBillingRate()
                            eRate.CPConnection = mCPCon
                            With eRate
                                .Engagement.Id = mBillingRateRate.EngagementId.ToString()
                                ._EngCustomerId = mEngagement.CustomerId.ToString()
                                ._EngBillingCurrency = mEngagement.BillingCurrency.ToString()
                                ._EngBillingType = mEngagement.BillingType.ToString()
                                ._EngCostCenterId = mEngagement.CostCenterId.ToString()
                                ._Overtime = mEngagement.Overtime
                                If Not mEngagement.OvertimePercentage Is Nothing Then
                                    ._OvertimePercentage = mEngagement.OvertimePercentage
                                End If
                                .Resource.Id = mBillingRateRate.ResourceId.ToString()
                                .BillingRole.Id = mBillingRateRate.BillingRoleId.ToString()
                                .BillingOffice.Id = mBillingRateRate.BillingOfficeId.ToString()
                                ' StandardRate is set through mCPVars rather than through the
                                ' property.
                                .mCPVars.SetProperty("StandardRate", DbType.Decimal, mBillingRateRate.StandardRate, "", "", False)
                                .getDefaultRate()

                            End With

                            For Each eRateHistory As ApiEngBillingRateHistory In mBillingRateHistoryList
                                mBillingRateHistory = Nothing
                                ' A history with no BillingRatesEffectiveDatesId is a create.
                                ' Otherwise it is a modify, and its matching entry from
                                ' objOriginal is attached so validation can compare against it.
                                If eRateHistory.BillingRatesEffectiveDatesId Is Nothing OrElse eRateHistory.BillingRatesEffectiveDatesId.Length = 0 Then
                                    eRateHistory._mAction = CPObjectAction.Create
                                Else
                                    eRateHistory._mAction = CPObjectAction.Modify
                                    If Not objOriginal Is Nothing Then
                                        If Not objOriginal.EngBillingRatesHistory Is Nothing AndAlso objOriginal.EngBillingRatesHistory.Count > 0 Then
                                            eRateHistory._objOriginal = objOriginal.EngBillingRatesHistory.Find(Function(newEntry) (CompareGuid(newEntry.BillingRatesEffectiveDatesId, eRateHistory.BillingRatesEffectiveDatesId) = True))
                                        End If
                                    End If
                                End If
                                Try
                                    eRateHistory.CPConnection = mCPCon
                                    If eRateHistory.validateMe() Then
                                        bCreate = False
                                        ' A new history inherits office, role, resource, currency,
                                        ' standard rate and the loaded rate tables from the
                                        ' temporary rate, because setDefaultRate computes from
                                        ' them.
                                        If eRateHistory.BillingRatesEffectiveDatesId Is Nothing OrElse eRateHistory.BillingRatesEffectiveDatesId.Length = 0 Then
                                            eRateHistory._BillingOfficeId = eRate.BillingOffice.Id
                                            eRateHistory._BillingRoleId = eRate.BillingRole.Id
                                            eRateHistory.Resource.Id = eRate.Resource.Id

                                            With eRateHistory
                                                ._EngBillingCurrency = eRate._EngBillingCurrency
                                                ._EngBillingType = eRate._EngBillingType
                                                ._StandardRate = eRate.StandardRate
                                                ._oResourceRates = eRate._oResourceRates
                                                ._oBillingRates = eRate._oBillingRates
                                                ._dOTPercentByHour = eRate._dOTPercentByHour
                                                ._dBurdenRate = eRate._dBurdenRate
                                                ._bUseResourceCostRate = eRate._bUseResourceCostRate
                                                .setDefaultRate()
                                                ' If BillingRate is still -1 after the defaults are
                                                ' set, the temporary rate's NegotiatedRate is used;
                                                ' otherwise the history's own NegotiatedRate value
                                                ' becomes its BillingRate.
                                                If .BillingRate = -1 Then
                                                    .mCPVars.SetProperty("BillingRate", DbType.Decimal, eRate.NegotiatedRate, "", "", False)
                                                Else
                                                    .mCPVars.SetProperty("BillingRate", DbType.Decimal, .mCPVars.GetProperty("NegotiatedRate"), "", "", False)
                                                End If

                                                .mCPVars.SetProperty("Resource", eRate.Resource, "", "")
                                                .mCPVars.SetProperty("BillingRoleId", DbType.String, eRate.BillingRole.Id, "", "", False)
                                                .mCPVars.SetProperty("BillingOfficeRateId", DbType.String, eRate.BillingOfficeRateId, "", "", False)
                                            End With

                                            bCreate = True
                                            sNewId = Guid.NewGuid.ToString

                                            ' The new row is created in the rate's own history
                                            ' collection and given a fresh id.
                                            mBillingRateHistory = mBillingRateRate.BillingRateHistory.NewItem()
                                            mBillingRateHistory.BillingRatesEffectiveDatesID = New Guid(sNewId)
                                        Else
                                            ' For an existing row, the rate's history list is
                                            ' reloaded from mBillingRateList and the row is found
                                            ' by its id. If the row is not found,
                                            ' mBillingRateHistory stays Nothing and this entry
                                            ' changes nothing.
                                            mBillingRateRate.BillingRateHistory = mBillingRateList.FindBillingRateHistoryList(New Guid(mBillingRateRate.BillingRateId.ToString()))
                                            If (Not mBillingRateRate.BillingRateHistory Is Nothing) Then
                                                mBillingRateHistory = mBillingRateRate.BillingRateHistory.FindBillingRateHistoryItem(New Guid(eRateHistory.BillingRatesEffectiveDatesId))
                                            End If
                                        End If
                                        If Not mBillingRateHistory Is Nothing Then
                                            mBillingRateHistory.ExternalClient = True
                                            mBillingRateHistory.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
                                            ' Runs before HistoryComments is assigned below, so
                                            ' the stored comments include this create or update.
                                            eRateHistory.updateCommentHistory(bCreate)
                                            mBillingRateHistory.BillingCurrency = New IdentityField(Of String)(eRateHistory.BillingCurrency)
                                            mBillingRateHistory.CostCurrency = New IdentityField(Of String)(eRateHistory.CostCurrency)
                                            If eRateHistory.CostRate <> -1 Then
                                                mBillingRateHistory.CostRate = eRateHistory.CostRate
                                            End If
                                            If eRateHistory.DiscountPercentage <> -1 Then
                                                mBillingRateHistory.Discount = eRateHistory.DiscountPercentage
                                            End If
                                            If eRateHistory.OTCostRate <> -1 Then
                                                mBillingRateHistory.OTCostRate = eRateHistory.OTCostRate
                                            End If
                                            mBillingRateHistory.RequestOnly = eRateHistory.RequestOnly
                                            mBillingRateHistory.Active = eRateHistory.Active
                                            mBillingRateHistory.HistoryComments = CStr(eRateHistory.CommentHistory)
                                            ' The API's BillingRate is stored as the entity's
                                            ' NegotiatedRate; -1 leaves it unchanged.
                                            If (eRateHistory.BillingRate <> -1) Then
                                                mBillingRateHistory.NegotiatedRate = eRateHistory.BillingRate
                                            End If
                                            ' DateTime.MinValue means no date was given, so the
                                            ' entity keeps its effective date.
                                            If (DateTime.Compare(eRateHistory.EffectiveDate, DateTime.MinValue) <> 0) Then
                                                mBillingRateHistory.EffectiveDate = eRateHistory.EffectiveDate
                                            End If
                                        End If
                                    Else
                                        ' A failed validation, like an exception below, affects
                                        ' only this history entry, and the loop moves on.
                                        mCPExLocal.SetWarnings(CPWarningErrorNumber.VALIDATE, "Validation failed for engagement billing rate history.")
                                        mCPExLocal.WriteLogs(False)
                                        mCPExLocal.Logs.Clear()
                                    End If
                                Catch ex As Exception
                                    mCPExLocal.SetWarnings(CPWarningErrorNumber.VALIDATE, "Create/Update engagement billing rate history failed.")
                                    mCPExLocal.WriteLogs(False)
                                    mCPExLocal.Logs.Clear()
                                End Try
                            Next
                            ' mBillingRateHistory is reset for each entry, so this reads the last
                            ' entry of the group only. For example, if the last of three entries
                            ' has RequestOnly True, the rate becomes True; if the last entry
                            ' failed, no sync happens.
                            If (Not mBillingRateHistory Is Nothing) Then
                                If (mBillingRateHistory.RequestOnly <> mBillingRateRate.RequestOnly) Then
                                    mBillingRateRate.RequestOnly = mBillingRateHistory.RequestOnly
                                End If
                            End If
                        End If
                    End If
                    ' The temporary rate is dropped so the next group builds its own from its own
                    ' stored rate.
                    eRate = Nothing
                Next
            End If
        End If
        ' Final flush of anything logged outside the per-item handlers.
        mCPExLocal.WriteLogs(False)
        mCPExLocal = Nothing
    End Sub

#End Region

End Class
