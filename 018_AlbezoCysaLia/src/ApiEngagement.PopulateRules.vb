' Copies the API object's request processing rules and split billing rules onto an
' EngagementEntity, creating a child item when a rule has no id and otherwise finding the existing
' child by guid. Each rule's failure becomes a warning and the loop moves on to the next rule. For
' in-memory updates, the ids of submitted rules are collected so that the children left out can be
' removed afterwards. For XML updates, the delRPRElementList and delSBRElementList element lists
' drive removal instead. Both methods read shared state (mAction, _bUpdateFromXML), set
' bUpdateEng, then run a duplicate check, clear their delete list and write their logs.
Imports Albezo.BusinessServices.Engagement
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.Base.BusinessBase
Imports Csla.Core

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "Populate RPR Rule"

    ''' <summary>
    ''' Fills mEngagement.RequestBillingRule from EngRequestProcessingRules. On create it then drops
    ''' duplicate role and fee pairs.
    ''' </summary>
    Private Sub PopulateRequestProcessingRules(ByRef mEngagement As EngagementEntity)
        Dim crRule As RequestBillingRuleEntity = Nothing
        Dim _NewItemGuid As New MobileList(Of System.Guid)
        Dim lRprList As List(Of RequestBillingRuleEntity) = Nothing
        Dim j As Short = 0
        Dim crDupRule As RequestBillingRuleEntity = Nothing
        Dim sError As String

#Region "Billing Rule"


        ' Warnings go to the object returned by mCPEx.Clone, tagged with this method's stack
        ' frame. Each is written either straight after its own failure or once at the end of the
        ' method.
        Dim _mCPErr As ApiException = mCPEx.Clone
        _mCPErr.SetSource(New StackFrame)

        If Not Me.EngRequestProcessingRules Is Nothing _
         AndAlso EngRequestProcessingRules.Count > 0 Then
            ' bUpdateEng is set as soon as rules are supplied, even if every rule is later skipped
            ' or fails.
            Me.bUpdateEng = True
            For Each objRPR As ApiEngRequestProcessingRule In EngRequestProcessingRules

                Try
                    crRule = Nothing
                    ' On update, a rule that names a different engagement is skipped with a
                    ' warning. When EngagementId is empty, no rule is skipped here.
                    If Me.mAction = CPObjectAction.Update AndAlso (EngagementId <> "" And Not COMUtility.CompareGuid(objRPR.Engagement.Id, Me.EngagementId)) Then
                        _mCPErr.SetWarnings(-848, "")
                        Continue For
                    End If

                    If Me.mAction = CPObjectAction.Create Then
                        ' On create, every submitted rule is attached to this engagement, whatever
                        ' id it carried.
                        objRPR.Engagement.Id = Me.EngagementId
                    End If

                    ' The rule's own action is set before validateMe runs: an empty id means
                    ' create, anything else means update.
                    If objRPR.EngRequestBillingRuleId.Length = 0 Then
                        objRPR.mAction = CPObjectAction.Create
                    Else
                        objRPR.mAction = CPObjectAction.Update
                    End If
                    objRPR.CPConnection = mCPCon
                    If objRPR.validateMe Then
                        If objRPR.EngRequestBillingRuleId.Length = 0 Then
                            ' A new child gets a fresh guid. For in-memory updates that guid joins
                            ' _NewItemGuid, so the later RemoveItems call sees it as submitted.
                            crRule = mEngagement.RequestBillingRule.NewItem
                            crRule.EngRequestBillingRuleId = System.Guid.NewGuid
                            If Not _bUpdateFromXML Then _NewItemGuid.Add(crRule.EngRequestBillingRuleId) 'InMemory Update only
                        Else
                            If Not _bUpdateFromXML Then
                                _NewItemGuid.Add(New System.Guid(COMUtility.ValidatedId(objRPR.EngRequestBillingRuleId, False, False)))
                            End If

                            ' The lookup runs only when the collection has items. If no child
                            ' matches, crRule stays Nothing and the field copying below is skipped
                            ' without a warning.
                            If Not mEngagement.RequestBillingRule Is Nothing AndAlso mEngagement.RequestBillingRule.Count > 0 Then
                                crRule = mEngagement.RequestBillingRule.FindItem(New Guid(COMUtility.ValidatedId(objRPR.EngRequestBillingRuleId, False, False)))
                            End If
                        End If


                        If Not crRule Is Nothing Then
                            crRule.ExternalClient = True
                            crRule.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)

#Region "Required common fields code to update entity object"


                            ' An empty role id is stored as a guid built from NullId_Value, not as
                            ' a null guid. The fixed fee id below follows the same rule.
                            If String.IsNullOrEmpty(objRPR.BillingRole.Id) Then
                                crRule.BillingRoleId = New IdentityField(Of System.Nullable(Of System.Guid))(New System.Nullable(Of System.Guid)(New Guid(NullId_Value)))
                            Else
                                crRule.BillingRoleId = New IdentityField(Of System.Nullable(Of System.Guid))(New System.Nullable(Of System.Guid)(New Guid(objRPR.BillingRole.Id)))
                            End If

                            If String.IsNullOrEmpty(objRPR.FixedFee.Id) Then
                                crRule.FixedFeeId = New IdentityField(Of System.Nullable(Of System.Guid))(New System.Nullable(Of System.Guid)(New Guid(NullId_Value)))
                            Else
                                crRule.FixedFeeId = New IdentityField(Of System.Nullable(Of System.Guid))(New System.Nullable(Of System.Guid)(New Guid(objRPR.FixedFee.Id)))
                            End If


                            crRule.AvailToEnterprise = objRPR.AvailToEnterprise
                            crRule.AvailToGuest = objRPR.AvailtoGuest

                            ' The comparison ignores case and matches only the empty string. An
                            ' empty request type clears the field.
                            If String.Compare(objRPR.RequestType, "", True) = 0 Then
                                crRule.RequestType = New IdentityField(Of String)(Nothing)
                            Else
                                crRule.RequestType = New IdentityField(Of String)(New String(objRPR.RequestType))
                            End If

                            ' -32768 is Int16.MinValue and means no billing type was supplied, so
                            ' the entity keeps its current value.
                            If Not objRPR.RequestBillingType = -32768 Then
                                crRule.RequestBillingType = New IdentityField(Of System.Int16)(objRPR.RequestBillingType)
                            End If
                            crRule.SLARequiredToEnterprise = objRPR.SLARequiredToEnterprise
                            crRule.SLARequiredToGuest = objRPR.SLARequiredToGuest

                            crRule.TrackSLA = objRPR.TrackSLA


#End Region

                        End If
                    Else
                        ' A rule that fails validation still has its existing id recorded. It
                        ' therefore still counts as submitted when RemoveItems runs.
                        If Not _bUpdateFromXML AndAlso objRPR.EngRequestBillingRuleId.Length <> 0 Then
                            'Only For Update in memory Action to get Final List with all Request Processing Rule
                            _NewItemGuid.Add(New System.Guid(COMUtility.ValidatedId(objRPR.EngRequestBillingRuleId, False, False)))
                        End If

                        sError = "Validation failed for engagement request processing rule."
                        ' The warning is written and the logs are cleared for each failed rule, so
                        ' the final WriteLogs does not repeat it.
                        _mCPErr.SetWarnings(-14, sError)
                        _mCPErr.WriteLogs(False)
                        _mCPErr.Logs.Clear()
                    End If
                Catch ex As Exception

                    ' An exception in one rule is logged the same way, and the loop goes on to the
                    ' next rule.
                    sError = "Create/Update engagement request processing rule failed."
                    _mCPErr.SetWarnings(-14, sError)
                    _mCPErr.WriteLogs(False)
                    _mCPErr.Logs.Clear()
                End Try
            Next

            'Only For Update in memory Action to get Final List with all Request Processing Rule
            If Me.mAction = CPObjectAction.Update AndAlso Not _bUpdateFromXML Then
                ' Receives the ids of every submitted rule that was new, matched, or failed
                ' validation, but not of rules skipped for naming another engagement.
                mEngagement.RequestBillingRule.RemoveItems(_NewItemGuid)
            End If

        End If

        'Request Processing Rule Delete for xml
        If Me.mAction = CPObjectAction.Update AndAlso _bUpdateFromXML _
         AndAlso Not delRPRElementList Is Nothing AndAlso delRPRElementList.Count > 0 Then
            ' In XML mode, removal comes only from the delete element list, never from the
            ' _NewItemGuid comparison above.
            Me.bUpdateEng = True
            For Each xEle As XElement In delRPRElementList
                crRule = Nothing
                If xEle.HasElements Then
                    GetSubItemId(xEle, "RPR", sEngagementIdForRPR)

                    If Not xEle.Element("engrequestbillingruleid") Is Nothing Then
                        ' The child is located by the engrequestbillingruleid element value and
                        ' removed from the collection.
                        crRule = mEngagement.RequestBillingRule.FindItem(New Guid(COMUtility.ValidatedId(xEle.Element("engrequestbillingruleid").Value, False, False)))
                        mEngagement.RequestBillingRule.Remove(crRule)
                    End If
                End If
            Next
        End If


        ' The duplicate pass runs only on create, and only when at least two rules exist.
        If Not mEngagement.RequestBillingRule Is Nothing AndAlso mEngagement.RequestBillingRule.Count > 1 AndAlso Me.mAction = CPObjectAction.Create Then
            j = mEngagement.RequestBillingRule.Count
            ' The loop walks backwards so that RemoveAt never shifts an index not yet visited.
            ' Example: for rules A, B, C where A and C share a role and fee, j=3 finds two matches
            ' and removes C, j=2 keeps B, and j=1 now finds only A and keeps it. The earliest
            ' duplicate survives.
            While j >= 1
                crDupRule = mEngagement.RequestBillingRule(j - 1)

                ' Two rules count as duplicates when both BillingRoleId.DBValue and
                ' FixedFeeId.DBValue are equal. The list always includes crDupRule itself, so a
                ' count above 1 means another match.
                lRprList = mEngagement.RequestBillingRule.Where(Function(item) item.BillingRoleId.DBValue = crDupRule.BillingRoleId.DBValue And item.FixedFeeId.DBValue = crDupRule.FixedFeeId.DBValue).ToList
                If Not lRprList Is Nothing AndAlso lRprList.Count > 1 Then
                    mEngagement.RequestBillingRule.RemoveAt(j - 1)
                    _mCPErr.SetWarnings(-419, "")
                    sError = "Create engagement processing rule failed."
                    _mCPErr.SetWarnings(-14, sError)
                End If

                j -= 1
            End While
        End If

        'Billing Rule End


        delRPRElementList = Nothing
        ' Writes the warnings not already cleared, such as engagement mismatches and the
        ' duplicates found above.
        _mCPErr.WriteLogs(False)

        _mCPErr = Nothing


#End Region

    End Sub

#End Region

#Region "Populate SBR Rule"

    ''' <summary>
    ''' Fills mEngagement.SplitBillingRule from EngSplitBillingRules, then rejects the whole
    ''' collection if any customer appears twice.
    ''' </summary>
    Private Sub PopulateSplitBillingRules(ByRef mEngagement As EngagementEntity)

        Dim sbRule As SplitBillingRuleEntity = Nothing
        Dim _NewItemGuid As New MobileList(Of System.Guid)

        Dim _mCPErr As ApiException = mCPEx.Clone
        _mCPErr.SetSource(New StackFrame)

        If Not Me.EngSplitBillingRules Is Nothing _
          AndAlso EngSplitBillingRules.Count > 0 Then
            Me.bUpdateEng = True

            For Each objSBR As ApiEngSplitBillingRule In EngSplitBillingRules
                ' Exceptions for a rule are caught and dropped with no warning, and the loop
                ' continues.
                Try
                    sbRule = Nothing
                    If Me.mAction = CPObjectAction.Update AndAlso (EngagementId <> "" And Not COMUtility.CompareGuid(objSBR.MainEngagement.Id, Me.EngagementId)) Then
                        _mCPErr.SetWarnings(-848, "")
                        Continue For
                    End If

                    ' A missing or empty SplitEngagementId creates a child keyed by a fresh guid.
                    ' For in-memory updates that guid is recorded as kept.
                    If objSBR.SplitEngagementId Is Nothing OrElse objSBR.SplitEngagementId.Length = 0 Then
                        sbRule = mEngagement.SplitBillingRule.NewItem(System.Guid.NewGuid)
                        If Not _bUpdateFromXML Then
                            _NewItemGuid.Add(sbRule.SplitEngagementId)
                        End If
                    Else
                        If Not _bUpdateFromXML Then
                            _NewItemGuid.Add(New System.Guid(COMUtility.ValidatedId(objSBR.SplitEngagementId, False, False)))
                        End If

                        If Not mEngagement.SplitBillingRule Is Nothing AndAlso mEngagement.SplitBillingRule.Count > 0 Then
                            sbRule = mEngagement.SplitBillingRule.FindItem(New Guid(COMUtility.ValidatedId(objSBR.SplitEngagementId, False, False)))
                        End If
                    End If

                    If Not sbRule Is Nothing Then
                        sbRule.ExternalClient = True
                        sbRule.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)

                        ' Customer and main contact are overwritten only when an id is supplied.
                        ' An empty id leaves the existing value.
                        If Not String.IsNullOrEmpty(objSBR.Customer.Id) Then
                            sbRule.CustomerId = New IdentityField(Of System.Guid)(New Guid(objSBR.Customer.Id))
                        End If

                        If Not String.IsNullOrEmpty(objSBR.MainContact.Id) Then
                            sbRule.MainContactId = New IdentityField(Of System.Guid)(New Guid(objSBR.MainContact.Id))
                        End If

                        ' Decimal.MinValue means no percentage was supplied.
                        If objSBR.Percentage <> Decimal.MinValue Then
                            sbRule.Percentage = objSBR.Percentage
                        End If
                    End If

                Catch ex As Exception

                End Try
            Next

            'Only For Update in memory Action to get Final List with all Split Billing Rule
            If Me.mAction = CPObjectAction.Update AndAlso Not _bUpdateFromXML Then
                ' Children whose ids were not collected are removed, unless they are in a split
                ' billing override.
                RemoveSplitBillingRules(_NewItemGuid, mEngagement.SplitBillingRule)
            End If
        End If


        '' Start Split Billing Rule Delete for xml start
        If Me.mAction = CPObjectAction.Update AndAlso _bUpdateFromXML _
         AndAlso Not delSBRElementList Is Nothing AndAlso delSBRElementList.Count > 0 Then
            Me.bUpdateEng = True
            For Each xEle As XElement In delSBRElementList
                sbRule = Nothing
                If xEle.HasElements Then
                    GetSubItemId(xEle, "SBR", sEngagementIdForSBR)

                    If Not xEle.Element("splitengagementid") Is Nothing Then
                        sbRule = mEngagement.SplitBillingRule.FindItem(New Guid(COMUtility.ValidatedId(xEle.Element("splitengagementid").Value, False, False)))
                        ' A rule in a split billing override is kept. The warning names its
                        ' customer id and name.
                        If sbRule.InSplitBillingOverride Then
                            _mCPErr.SetWarnings(-878, "Customer: " & sbRule.CustomerId.Id.ToString() & ", " & sbRule.CustomerId.Name.ToString())
                        Else
                            sbRule.ExternalClient = True
                            mEngagement.SplitBillingRule.Remove(sbRule)
                        End If
                    End If
                End If
            Next
        End If
        '' End Split Billing Rule Delete for xml end

        If Not mEngagement.SplitBillingRule Is Nothing AndAlso mEngagement.SplitBillingRule.Count > 0 Then

            ' Non-deleted rules are grouped by CustomerId.DBValue, and only the size of each group
            ' is kept.
            Dim SBRDuplicate = From item In mEngagement.SplitBillingRule
                               Where Not item.IsDeleted
                               Group By item.CustomerId.DBValue Into g = Group
                               Let count = g.Count
                               Select count

            ' The first customer with more than one rule triggers both warnings. It then replaces
            ' the collection and stops, so the warnings appear once.
            For Each item In SBRDuplicate
                If item > 1 Then
                    _mCPErr.SetWarnings(-365, "")
                    _mCPErr.SetWarnings(-14, "Create/Update engagement split billing failed.")
                    ' On update, the collection goes back to the one held by objOriginal when that
                    ' exists. Otherwise it is set to Nothing, which drops every rule supplied in
                    ' this call.
                    If Me.mAction = CPObjectAction.Update AndAlso objOriginal._oEngagement.SplitBillingRule IsNot Nothing Then
                        mEngagement.SplitBillingRule = objOriginal._oEngagement.SplitBillingRule
                        Exit For
                    Else
                        mEngagement.SplitBillingRule = Nothing
                        Exit For
                    End If
                End If
            Next

        End If

        ' Clears the XML delete list so a later call cannot apply the same deletions again.
        delSBRElementList = Nothing
        _mCPErr.WriteLogs(False)

        _mCPErr = Nothing

    End Sub

    ''' <summary>
    ''' Removes from mList every rule whose SplitEngagementId is not in EntityList and that is not
    ''' in a split billing override. Each overridden rule left in place adds a warning.
    ''' </summary>
    Private Sub RemoveSplitBillingRules(EntityList As MobileList(Of System.Guid), ByRef mList As SplitBillingRuleEntityList)

        Dim i As Short = 0
        Dim _mcpError As ApiException = mCPEx.Clone
        _mcpError.SetSource(New StackFrame)
        i = mList.Count

        ' The loop walks from the end so that Remove does not shift unvisited items. Example: for
        ' [X, Y, Z] with EntityList {X}, Z and Y are removed and X is kept.
        While i >= 1
            ' ExternalClient is set on every item visited, whether or not it is removed.
            mList.Item(i - 1).ExternalClient = True
            If EntityList.Count > 0 Then 'This is to remove for Update In memory if few items has to be Deleted
                If Not EntityList.Contains(mList.Item(i - 1).SplitEngagementId) Then
                    If mList.Item(i - 1).InSplitBillingOverride Then
                        _mcpError.SetWarnings(-878, "")
                    Else
                        mList.Remove(mList.Item(i - 1))
                    End If
                End If
            Else
                ' When EntityList is empty, every rule not in an override is removed. This
                ' happens, for example, when every submitted rule was skipped for naming another
                ' engagement.
                If mList.Item(i - 1).InSplitBillingOverride Then
                    _mcpError.SetWarnings(-878, "")
                Else
                    mList.Remove(mList.Item(i - 1))
                End If
            End If
            i -= 1
        End While

        _mcpError.WriteLogs(False)
        _mcpError = Nothing

    End Sub

#End Region

End Class
