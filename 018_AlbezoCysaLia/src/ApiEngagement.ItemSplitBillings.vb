' Applies the fixed-fee item split-billing overrides received through the API to an engagement's
' fixed-fee entities, and keeps the engagement's split-billing rule list in step with them.
' PopulateFixedFeeItemSplitBillings groups the incoming overrides by schedule item id. For each
' group it creates or updates override entities under the matching fixed fee. It passes newly
' created overrides to AddSplitBillingRule, and on update it drops overrides that are no longer
' wanted. RemoveFFISplitBillings prunes an override list down to a set of split engagement ids.
' Option Compare Text makes string comparisons with = case-insensitive, so lowered ids still match
' ids read from XML.
Option Compare Text

Imports Albezo.Base.BusinessBase
Imports Albezo.BusinessServices.Engagement
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes
Imports System.Xml

Imports Csla
Imports Csla.Core
Imports System.Xml.Schema

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "Properties"

#End Region
#Region "VariablesDeclaration"

#End Region


#Region "Methods"
    ''' <summary>
    ''' Reads the class fields EngFFISplitBillOverrides, delFFISplitBillElementList,
    ''' delFixedFeeItemsElementList, _bUpdateFromXML and mAction, and sets bUpdateEng when there is
    ''' anything to apply. Both lists are ByRef and are changed in place: overrides are added to or
    ''' removed from lists reached through mFixedFeeList, and rules are added to
    ''' mSplitBillingRuleEntityList.
    ''' </summary>
    Private Sub PopulateFixedFeeItemSplitBillings(ByRef mFixedFeeList As FixedFeeEntityList, ByRef mSplitBillingRuleEntityList As SplitBillingRuleEntityList)
        Dim oFFSplitBilling As FixedFeeSplitBillOverrideEntity = Nothing
        Dim oFixedFeeItem As FixedFeeEntity = Nothing
        Dim oFixedFeeScheduleItem As FixedFeeScheduleEntity = Nothing
        Dim oFFSplitBillingList As FixedFeeSplitBillOverrideEntityList = Nothing
        Dim sBillingID As String = String.Empty
        Dim bBillByAmount As Boolean = False
        Dim strFFSplitBillingId As String = String.Empty

        Dim SplitEngFixedFeeIds As IEnumerable(Of String)
        Dim SplitEngFixedFeeProEntitiesToDelete As IEnumerable(Of String)

        Dim SplitBillingId As String = String.Empty
        Dim SplitEngFixedFeeList As New MobileList(Of Guid)
        Dim deleteFFISPItemsElements As IEnumerable(Of XElement)
        Dim bCreate As Boolean = False
        Dim strEngagementOverrideId As String = String.Empty
        Dim fixedFeeSchedules As FixedFeeScheduleEntityList = Nothing

        ' A copy of mCPEx is tagged with this stack frame, so warnings raised below are reported
        ' from this method; the logs are written once, at the end.
        Dim sf As New StackFrame
        Dim newException As ApiException = mCPEx.Clone()
        newException.SetSource(sf)
        sf = Nothing
        ' There are two paths: incoming overrides are present, or there are none but XML delete
        ' elements exist while updating from XML. With neither, only the final cleanup runs.
        If EngFFISplitBillOverrides IsNot Nothing AndAlso EngFFISplitBillOverrides.Count > 0 Then
            bUpdateEng = True
            ' Distinct ids let each schedule item be handled once with all its overrides together.
            ' For example, overrides for items A, A and B give two passes: A with two overrides
            ' and B with one.
            SplitEngFixedFeeIds = (From newItem As ApiEngFixedFeeItemSplitBillOverride In EngFFISplitBillOverrides Select newItem.EngagementFixedFee.Id).Distinct
            If SplitEngFixedFeeIds.Count > 0 Then
                For Each sFixedFeeId As String In SplitEngFixedFeeIds
                    ' The id is normalised and lowered, but FindAll compares it with the raw
                    ' incoming Id; under Option Compare Text a difference in case alone does not
                    ' stop the match.
                    sFixedFeeId = COMUtility.ValidatedId(sFixedFeeId, False, False).ToLower
                    Dim SplitFFIEntities = EngFFISplitBillOverrides.FindAll(Function(s) s.EngagementFixedFee.Id = sFixedFeeId).ToList()
                    If mFixedFeeList IsNot Nothing AndAlso mFixedFeeList.Count > 0 Then
                        For Each oSplitFFI As ApiEngFixedFeeItemSplitBillOverride In SplitFFIEntities
                            ' Reset on each override, so one left over from the previous override
                            ' is not edited again when no lookup succeeds.
                            oFFSplitBilling = Nothing
                            ' ParentFixedFee identifies the fixed fee that owns the schedule;
                            ' sFixedFeeId identifies the schedule item whose overrides are being
                            ' set.
                            strEngagementOverrideId = COMUtility.ValidatedId(oSplitFFI.ParentFixedFee.Id, False, False).ToLower
                            If strEngagementOverrideId IsNot Nothing Then
                                oFixedFeeItem = mFixedFeeList.FindFixedFeeItem(New Guid(COMUtility.ValidatedId(strEngagementOverrideId, False, False)))
                                fixedFeeSchedules = mFixedFeeList.FindFixedFeeScheduleList(New Guid(strEngagementOverrideId))
                            End If
                            If fixedFeeSchedules IsNot Nothing Then
                                oFixedFeeScheduleItem = fixedFeeSchedules.FindFixedFeeScheduleItem(New Guid(sFixedFeeId))
                                oFFSplitBillingList = fixedFeeSchedules.FindScheduleSplitBillOverrideList(New Guid(sFixedFeeId))
                            End If

                            If oFixedFeeItem IsNot Nothing Then
                                ' Split billing is applied only to fixed fees flagged
                                ' DoNotInvoice. Any other fixed fee adds warning -881 naming the
                                ' schedule's FixedFeeID and is left unchanged.
                                If oFixedFeeItem.DoNotInvoice = True Then
                                    If oFFSplitBillingList IsNot Nothing Then
                                        sBillingID = oSplitFFI.Customer.Id.ToString()
                                        ' An empty SplitEngagementId means a new override. It gets
                                        ' a fresh split engagement Guid, the customer and main
                                        ' contact when they are supplied, and the acting person as
                                        ' creator, and bCreate is set. Otherwise the existing
                                        ' override is looked up by schedule item id and customer
                                        ' id.
                                        If oSplitFFI.SplitEngagementId Is Nothing OrElse oSplitFFI.SplitEngagementId.Length = 0 Then
                                            SplitBillingId = Guid.NewGuid().ToString()
                                            oFFSplitBilling = oFFSplitBillingList.NewItem()
                                            oFFSplitBilling.SplitEngagementId = New Guid(SplitBillingId)
                                            If Not String.IsNullOrEmpty(oSplitFFI.Customer.Id) Then
                                                oFFSplitBilling.CustomerId = New IdentityField(Of Guid)(New Guid(oSplitFFI.Customer.Id))
                                            End If
                                            If Not String.IsNullOrEmpty(oSplitFFI.MainContact.Id) Then
                                                oFFSplitBilling.MainContactId = New IdentityField(Of Guid)(New Guid(oSplitFFI.MainContact.Id))
                                            End If
                                            oFFSplitBilling.CreatedBy = New IdentityField(Of Guid)(New Guid(_UpdatedBy.ActionPerson.Id))
                                            bCreate = True
                                        Else
                                            oFFSplitBilling = oFFSplitBillingList.FindSplitBillOverride(New Guid(sFixedFeeId), New Guid(sBillingID))
                                            If oFFSplitBilling IsNot Nothing Then
                                                oFFSplitBilling.SplitEngagementId = New Guid(oSplitFFI.SplitEngagementId)
                                            End If

                                        End If

                                    End If
                                    ' The ExternalClient flags are set on the override, the fixed
                                    ' fee and the schedule item, and the metadata check is
                                    ' restricted to mandatory fields before the values are copied.
                                    If oFFSplitBilling IsNot Nothing Then
                                        oFFSplitBilling.ExternalClient = True
                                        oFixedFeeItem.ExternalClient = True
                                        oFixedFeeScheduleItem.ExternalClient = True

                                        oFFSplitBilling.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory)

                                        If Not String.IsNullOrEmpty(oSplitFFI.EngagementFixedFee.Id) Then
                                            oFFSplitBilling.EngagementFixedFeeId = New Guid(oSplitFFI.EngagementFixedFee.Id)
                                        End If
                                        If Not String.IsNullOrEmpty(oSplitFFI.SplitEngagementId) Then
                                            oFFSplitBilling.SplitEngagementId = New Guid(oSplitFFI.SplitEngagementId)
                                        End If
                                        ' SplitByAmount chooses which value is kept. In amount
                                        ' mode Amount is copied and Percentage is zeroed;
                                        ' otherwise Percentage is copied and Amount is zeroed. A
                                        ' Percentage of -1 is treated as not supplied.
                                        bBillByAmount = oSplitFFI.SplitByAmount
                                        oFFSplitBilling.SplitByAmount = bBillByAmount
                                        If bBillByAmount = True Then
                                            'We have to sendout amount mandatory.
                                            If oSplitFFI.Percentage <> CDec(-1) Then
                                                oFFSplitBilling.Amount = oSplitFFI.Amount
                                            End If
                                            oFFSplitBilling.Percentage = 0
                                        Else
                                            If oSplitFFI.Percentage <> CDec(-1) Then
                                                oFFSplitBilling.Percentage = oSplitFFI.Percentage
                                            End If
                                            oFFSplitBilling.Amount = 0
                                        End If

                                        ' This runs after either branch. In amount mode a supplied
                                        ' percentage therefore replaces the zero set above. For
                                        ' example, SplitByAmount True, Amount 500 and Percentage
                                        ' 20 end as Amount 500 and Percentage 20.
                                        If oSplitFFI.Percentage <> CDec(-1) Then
                                            oFFSplitBilling.Percentage = oSplitFFI.Percentage
                                        End If

                                        ' A new override is matched against the rule list, and
                                        ' AddSplitBillingRule may overwrite its SplitEngagementId
                                        ' with that of an existing rule for the same customer.
                                        ' bCreate is cleared so the next override does not inherit
                                        ' it.
                                        If bCreate = True Then
                                            AddSplitBillingRule(mSplitBillingRuleEntityList, oFFSplitBilling, Nothing)
                                            bCreate = False
                                        End If
                                        ' Outside XML updates, the split engagement ids kept for
                                        ' this schedule item are collected so the removal step
                                        ' below keeps these and discards the rest.
                                        If _bUpdateFromXML = False Then
                                            SplitEngFixedFeeList.Add(New Guid(COMUtility.ValidatedId(oFFSplitBilling.SplitEngagementId.ToString(), False, False)))
                                        End If
                                    End If
                                Else
                                    newException.SetWarnings(-881, "[" & oFixedFeeScheduleItem.FixedFeeID.ToString() & "]")
                                End If
                            End If
                        Next
                    End If
                    ' Removal is done only on Update and only when the fixed fee was found; an
                    ' insert keeps whatever the loop built.
                    If oFixedFeeItem IsNot Nothing Then

                        If mAction = CPObjectAction.Update Then

                            If _bUpdateFromXML = True Then
                                'This code will remove FF Items splitbilling deleted from XMl object.
                                If delFFISplitBillElementList IsNot Nothing AndAlso delFFISplitBillElementList.Count > 0 AndAlso _bUpdateFromXML = True Then
                                    ' Selects the XML delete elements whose engagementfixedfee id
                                    ' matches the current schedule item. Each is located by that
                                    ' id plus its customer id and removed from the override list.
                                    deleteFFISPItemsElements = (From propItems In delFFISplitBillElementList Where propItems.Element("engagementfixedfee").Element("id").Value = sFixedFeeId Select propItems)
                                    If deleteFFISPItemsElements IsNot Nothing AndAlso deleteFFISPItemsElements.Count > 0 Then
                                        For Each XFFSBillingItem As XElement In deleteFFISPItemsElements
                                            oFFSplitBilling = Nothing
                                            If XFFSBillingItem.HasElements Then
                                                GetSubItemId(XFFSBillingItem, "SFI", sEngagementIdForSFI)
                                                If XFFSBillingItem.Element("engagementfixedfee").Element("id").Value IsNot Nothing And XFFSBillingItem.Element("customer").Element("id").Value IsNot Nothing Then
                                                    oFFSplitBilling = oFFSplitBillingList.FindSplitBillOverride(New Guid(XFFSBillingItem.Element("engagementfixedfee").Element("id").Value), New Guid(XFFSBillingItem.Element("customer").Element("id").Value))
                                                End If
                                                If oFFSplitBilling IsNot Nothing Then oFFSplitBillingList.Remove(oFFSplitBilling)
                                            End If
                                        Next
                                    End If
                                End If
                            Else
                                ' The ids collected above are passed to the removal call, and the
                                ' list is cleared afterwards, so the next schedule item starts
                                ' with an empty set.
                                If oFFSplitBillingList IsNot Nothing Then
                                    Call RemoveFFSplitBillings(SplitEngFixedFeeList, oFFSplitBillingList)
                                End If
                                SplitEngFixedFeeList.Clear()
                            End If

                        End If

                    End If
                Next
            End If

        ElseIf delFFISplitBillElementList IsNot Nothing AndAlso delFFISplitBillElementList.Count > 0 AndAlso _bUpdateFromXML = True Then
            ' There are no incoming overrides here, so only deletions are applied. Each distinct
            ' engagementfixedfee id from the delete list selects its override list from
            ' mFixedFeeList.
            bUpdateEng = True
            SplitEngFixedFeeProEntitiesToDelete = (From newItem As XElement In delFFISplitBillElementList Select newItem.Element("engagementfixedfee").Element("id").Value).Distinct
            If SplitEngFixedFeeProEntitiesToDelete.Count > 0 Then
                For Each Item As String In SplitEngFixedFeeProEntitiesToDelete
                    oFFSplitBillingList = mFixedFeeList.FindFixedFeeSplitBillOverrideList(New Guid(Item))
                    ' Here the candidate elements come from delFixedFeeItemsElementList, matched
                    ' on their own id element rather than on engagementfixedfee/id.
                    deleteFFISPItemsElements = (From propItems In delFixedFeeItemsElementList Where propItems.Element("id").Value = Item Select propItems)
                    If deleteFFISPItemsElements IsNot Nothing AndAlso deleteFFISPItemsElements.Count > 0 Then
                        For Each XFFSBillingItem As XElement In deleteFFISPItemsElements
                            oFFSplitBilling = Nothing
                            If XFFSBillingItem.HasElements Then
                                GetSubItemId(XFFSBillingItem, "SFI", sEngagementIdForSFI)
                                If XFFSBillingItem.Element("engagementfixedfee").Element("id").Value IsNot Nothing And XFFSBillingItem.Element("customer").Element("id").Value IsNot Nothing Then
                                    oFFSplitBilling = oFFSplitBillingList.FindSplitBillOverride(New Guid(XFFSBillingItem.Element("engagementfixedfee").Element("id").Value), New Guid(XFFSBillingItem.Element("customer").Element("id").Value))
                                End If
                                ' An element is removed only when both ids were present and the
                                ' override was found; elements without children are skipped.
                                If oFFSplitBilling IsNot Nothing Then oFFSplitBillingList.Remove(oFFSplitBilling)
                            End If
                        Next
                    End If
                Next
            End If
        End If
        ' The delete list is cleared, so a later call does not apply the same deletions again; the
        ' collected warnings are then written.
        delFFISplitBillElementList = Nothing
        newException.WriteLogs(False)
        newException = Nothing
    End Sub

    ''' <summary>
    ''' Keeps only the overrides whose SplitEngagementId is in EntityList; an empty EntityList
    ''' removes every override. The loop walks from the last index down, so RemoveAt never shifts an
    ''' item that has not been visited yet.
    ''' </summary>
    Private Sub RemoveFFISplitBillings(ByVal EntityList As MobileList(Of Guid), ByRef mList As FixedFeeSplitBillOverrideEntityList)
        Dim intCount As Int16 = 0

        ' Count is narrowed to Int16, so a list of more than 32767 items makes CType throw an
        ' OverflowException.
        intCount = CType(mList.Count, Int16)
        While intCount >= 1
            If EntityList.Count > 0 Then
                ' For example, overrides with ids X, Y and Z and EntityList {Y}: index 2 (Z) is
                ' removed, index 1 (Y) is kept and index 0 (X) is removed.
                If Not EntityList.Contains(mList.Item(intCount - 1).SplitEngagementId) Then
                    mList.RemoveAt(intCount - 1)
                End If
            Else
                mList.RemoveAt(intCount - 1)
            End If
            intCount -= 1
        End While
    End Sub

    ''' <summary>
    ''' Links an override to a split-billing rule for its customer. Only one of the two override
    ''' arguments is expected to be set. If a rule for the same customer already exists, its
    ''' SplitEngagementId is copied onto the override; otherwise a new rule keyed by the override's
    ''' SplitEngagementId is added.
    ''' </summary>
    Private Sub AddSplitBillingRule(ByRef mList As SplitBillingRuleEntityList, ByVal oFFSplitBilling As FixedFeeSplitBillOverrideEntity, ByVal oProSplitBilling As ProductSplitBillOverrideEntity)
        Dim intCount As Int16 = 0
        Dim oSplitBillRule As SplitBillingRuleEntity = Nothing
        Dim bCreateSplitBillingRule As Boolean = True
        Dim bFF As Boolean = False

        intCount = CType(mList.Count, Int16)
        ' Rules are scanned from the end, and the first customer match found exits the loop, so a
        ' later rule wins over an earlier one for the same customer.
        While intCount >= 1
            If oFFSplitBilling IsNot Nothing Then
                bFF = True
                ' Both ids pass through ValidatedId before comparison, so the two sides are
                ' normalised the same way.
                If COMUtility.ValidatedId(oFFSplitBilling.CustomerId.Id.ToString(), False, False) = COMUtility.ValidatedId(mList.Item(intCount - 1).CustomerId.Id.ToString(), False, False) Then
                    oFFSplitBilling.SplitEngagementId = mList.Item(intCount - 1).SplitEngagementId
                    bCreateSplitBillingRule = False
                    Exit While
                End If
            ElseIf oProSplitBilling IsNot Nothing Then

                If COMUtility.ValidatedId(oProSplitBilling.CustomerId.Id.ToString(), False, False) = COMUtility.ValidatedId(mList.Item(intCount - 1).CustomerId.Id.ToString(), False, False) Then
                    oProSplitBilling.SplitEngagementId = mList.Item(intCount - 1).SplitEngagementId
                    bCreateSplitBillingRule = False
                    Exit While
                End If
            End If
            intCount -= 1
        End While
        ' bFF is set inside the loop whenever a rule is compared against a fixed-fee override, and
        ' it selects which override supplies the values for the new rule.
        If bFF = True Then
            If bCreateSplitBillingRule = True Then
                ' The new rule takes the override's own split engagement id, so the override and
                ' the rule stay linked without an extra assignment.
                oSplitBillRule = mList.NewItem(oFFSplitBilling.SplitEngagementId)
                If oSplitBillRule IsNot Nothing Then
                    oSplitBillRule.ExternalClient = True
                    oSplitBillRule.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory)
                    If Not String.IsNullOrEmpty(oFFSplitBilling.CustomerId.Id.ToString()) Then
                        oSplitBillRule.CustomerId = New IdentityField(Of Guid)(oFFSplitBilling.CustomerId.Id)
                    End If
                    If Not String.IsNullOrEmpty(oFFSplitBilling.MainContactId.Id.ToString()) Then
                        oSplitBillRule.MainContactId = New IdentityField(Of Guid)(oFFSplitBilling.MainContactId.Id)
                    End If

                    ' New rules start at zero percent; the override carries the actual amount or
                    ' percentage.
                    oSplitBillRule.Percentage = 0
                End If
            End If
        Else
            If bCreateSplitBillingRule = True Then
                ' This branch mirrors the fixed-fee one, taking the id, customer and main contact
                ' from the product override.
                oSplitBillRule = mList.NewItem(oProSplitBilling.SplitEngagementId)
                If oSplitBillRule IsNot Nothing Then
                    oSplitBillRule.ExternalClient = True
                    oSplitBillRule.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory)
                    If Not String.IsNullOrEmpty(oProSplitBilling.CustomerId.Id.ToString()) Then
                        oSplitBillRule.CustomerId = New IdentityField(Of Guid)(oProSplitBilling.CustomerId.Id)
                    End If
                    If Not String.IsNullOrEmpty(oProSplitBilling.MainContactId.Id.ToString()) Then
                        oSplitBillRule.MainContactId = New IdentityField(Of Guid)(oProSplitBilling.MainContactId.Id)
                    End If
                    oSplitBillRule.Percentage = 0
                End If
            End If
        End If

    End Sub

#End Region

End Class
