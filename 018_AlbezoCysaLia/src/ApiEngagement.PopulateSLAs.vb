' Maps the projected resources and request SLAs supplied with an API engagement onto the child
' lists of a business-layer engagement entity, creating new children or updating matched ones.
' PopulateProjectedResources and PopulateRequestSLAs follow the same path: each incoming item is
' checked against the engagement, validated, mapped field by field, and its id recorded. On an
' update, children whose ids were not recorded are then removed, or XML delete lists are
' processed. SLA removals always pass through ValidateSLAForDelete, so an invoiced SLA is kept,
' and on create, duplicate SLAs are pruned. Problems are reported as warnings on a cloned
' exception object rather than stopping the whole engagement.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.IO
Imports Albezo.CysaLia.ApiUtility
Imports Albezo.CysaLia.ApiFactory
Imports Albezo.Base.BusinessBase

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "Private Variable"
#End Region

    ''' <summary>
    ''' Project Resource of an engagement
    ''' </summary>
    ''' <param name="mEngagement"></param>
    ''' <remarks></remarks>
    Private Sub PopulateProjectedResources(ByRef mEngagement as Albezo.BusinessServices.Engagement.EngagementEntity)
        ' Reused for each incoming item; it stays Nothing when no matching child exists, which
        ' skips the field mapping for that item.
        Dim mPRCreate As Albezo.BusinessServices.Engagement.ProjectedResourceEntity = Nothing
        ' Collects the ids of every projected resource the caller sent, so that the removal step
        ' after the loop can tell which existing children to keep.
        Dim PRList As New Csla.Core.MobileList(Of Guid)
        Dim methodCallStack As StackFrame = New StackFrame()
        ' A private clone of the shared exception holder, tagged with this method's stack frame,
        ' so warnings raised here carry this method as their source.
        Dim CPExtend As ApiException = mCPEx.Clone
        CPExtend.SetSource(methodCallStack)
        methodCallStack = Nothing

        ' With no incoming projected resources the whole mapping and removal block is skipped, and
        ' only the XML delete list below can change the children.
        If (EngProjectedResources IsNot Nothing AndAlso EngProjectedResources.Count > 0) Then
            bUpdateEng = True

            ' Each item gets its own Try so that one bad item, for example a malformed Guid string
            ' given to New Guid, becomes a warning and the loop moves on to the next.
            For Each prEntity In EngProjectedResources
                Try
                    mPRCreate = Nothing

                    ' On update, an item whose engagement id differs from this engagement's id is
                    ' rejected with a warning and is neither mapped nor added to PRList.
                    If (mAction = CPObjectAction.Update AndAlso (EngagementId <> "" And Not COMUtility.CompareGuid(prEntity.Engagement.Id, EngagementId))) Then
                        'PR that is not belong to this engagement entity
                        CPExtend.SetWarnings(ProjectedResourceException.ProjectedResourceNotBelong, "")
                    Else
                        ' On create, the child is forced to point at this engagement whatever id
                        ' it carried.
                        If (mAction = CPObjectAction.Create) Then
                            prEntity.Engagement.Id = EngagementId
                        End If
                       
                        ' An empty id marks a new child; any other id is an update of an existing
                        ' child.
                        If (prEntity.ProjectedResourceId.Length = 0) Then
                            prEntity.mAction = CPObjectAction.Create
                        Else
                            prEntity.mAction = CPObjectAction.Update
                            If (Not objOriginal Is Nothing) Then
                                If (Not objOriginal.EngProjectedResources Is Nothing) Then
                                    If (objOriginal.EngProjectedResources.Count > 0) Then
                                        ' The original snapshot is matched by id ignoring case, so
                                        ' the item can be compared with its stored state.
                                        prEntity.objOriginal = objOriginal.EngProjectedResources.Find(Function(item) String.Compare(item.ProjectedResourceId, prEntity.ProjectedResourceId, True) = 0)
                                    End If
                                End If
                            End If
                        End If
                        ' The item is validated only after its action and original snapshot have
                        ' been attached above.
                        If (prEntity.validateMe()) Then
                            If (prEntity.ProjectedResourceId.Length = 0) Then
                                mPRCreate = mEngagement.ProjectedResource.NewItem()
                                ' The new child gets a freshly generated id, and that id is
                                ' recorded so the removal step keeps it.
                                mPRCreate.ProjectedResourceID = Guid.NewGuid
                                If Not _bUpdateFromXML Then PRList.Add(mPRCreate.ProjectedResourceID)
                            Else
                                If Not _bUpdateFromXML Then PRList.Add(New Guid(prEntity.ProjectedResourceId))
                                If (Not mEngagement.ProjectedResource Is Nothing) Then
                                    If (mEngagement.ProjectedResource.Count > 0) Then
                                        ' If no existing child has this id, mPRCreate stays
                                        ' Nothing and the item's values are silently not applied.
                                        mPRCreate = mEngagement.ProjectedResource.FindItem(New Guid(COMUtility.ValidatedId(prEntity.ProjectedResourceId, False, False)))
                                    End If
                                End If
                            End If

                            If (Not mPRCreate Is Nothing) Then

                                ' Marks the child as changed by an external client and asks for
                                ' every metadata check before the fields are set.
                                mPRCreate.ExternalClient = True
                                mPRCreate.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)
                                ' An empty id here writes an identity field holding Nothing, which
                                ' clears the billing role rather than leaving it unchanged.
                                If String.IsNullOrEmpty(prEntity.BillingRole.Id) Then
                                    mPRCreate.BillingRoleId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(Nothing)
                                Else
                                    mPRCreate.BillingRoleId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(prEntity.BillingRole.Id))
                                End If
                                ' Unlike the role, an empty billing office id leaves the existing
                                ' office untouched.
                                If Not String.IsNullOrEmpty(prEntity.BillingOffice.Id) Then mPRCreate.BillingOfficeId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(prEntity.BillingOffice.Id))

                                mPRCreate.Comments = prEntity.Comments

                                ' Decimal.MinValue and Date.MinValue act as "not supplied": the
                                ' current hours and dates are kept instead of being overwritten.
                                If (prEntity.EstimatedHours <> Decimal.MinValue) Then
                                    mPRCreate.EstimatedHours = prEntity.EstimatedHours
                                End If

                                If (prEntity.FinishDate <> Date.MinValue) Then
                                    mPRCreate.FinishDate = prEntity.FinishDate
                                End If
                                If String.IsNullOrEmpty(prEntity.CPFunction.Id) Then
                                    mPRCreate.FunctionId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(Nothing)
                                Else
                                    mPRCreate.FunctionId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(prEntity.CPFunction.Id))
                                End If
                              
                                If String.IsNullOrEmpty(prEntity.RequestId) Then
                                    mPRCreate.RequestID = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(Nothing)
                                Else
                                    mPRCreate.RequestID = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(prEntity.RequestId))
                                End If
                                If String.IsNullOrEmpty(prEntity.Resource.Id) Then
                                    mPRCreate.ResourceId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(Nothing)
                                Else
                                    mPRCreate.ResourceId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(prEntity.Resource.Id))
                                End If
                                If String.IsNullOrEmpty(prEntity.RequestedResource.Id) Then
                                    mPRCreate.RequestedResourceId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(Nothing)
                                Else
                                    mPRCreate.RequestedResourceId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(prEntity.RequestedResource.Id))
                                End If
                                mPRCreate.SoftBooked = prEntity.SoftBooked

                                If (prEntity.StartDate <> Date.MinValue) Then
                                    mPRCreate.StartDate = prEntity.StartDate
                                End If
                                mPRCreate.TaskCreated = prEntity.TaskCreated

                                ' An empty task id leaves TaskID as it is; only a supplied id is
                                ' written.
                                If String.IsNullOrEmpty(prEntity.Task.Id) Then
                                Else
                                    mPRCreate.TaskID = New Guid(prEntity.Task.Id)
                                End If
                            End If
                        Else
                            ' A failed item that refers to an existing child still has its id
                            ' recorded, so the removal step does not delete that child just
                            ' because this payload was invalid.
                            If (Not _bUpdateFromXML AndAlso prEntity.ProjectedResourceId.Length <> 0) Then PRList.Add(New Guid(prEntity.ProjectedResourceId))
                            CPExtend.SetWarnings(EngagementException.EngProjectedResourceParamInvalid, "Validation failed for engagement projected resource.")
                            ' The logs are written and then cleared for each failed item, so every
                            ' warning is written once and not repeated by the later writes.
                            CPExtend.WriteLogs(False)
                            CPExtend.Logs.Clear()
                        End If
                    End If
                Catch ex As Exception
                    CPExtend.SetWarnings(EngagementException.EngProjectedResourceParamInvalid, "Create/Update engagement projected resource failed.")
                    CPExtend.WriteLogs(False)
                    CPExtend.Logs.Clear()
                End Try
            Next

            ' Removal runs only for updates that did not come from XML; the XML path removes
            ' children through the explicit delete list below instead.
            If mAction = CPObjectAction.Update Then
                'Remove projected resources not defined in parent entity
                If Not _bUpdateFromXML Then mEngagement.ProjectedResource.RemoveItems(PRList)
            End If
        End If

        ''Delete if appears in delete list
        If mAction = CPObjectAction.Update Then
            ' Deletion by element list applies only to XML updates, and it runs even when no
            ' projected resources were supplied above.
            If _bUpdateFromXML AndAlso delPRElementList IsNot Nothing AndAlso delPRElementList.Count > 0 Then
                bUpdateEng = True

                For Each projectResourceElement As XElement In delPRElementList
                    mPRCreate = Nothing

                    ' Elements without children are ignored; the child to remove is identified by
                    ' its projectedresourceid element.
                    If projectResourceElement.HasElements Then
                        GetSubItemId(projectResourceElement, "PR", "")
                        If projectResourceElement.Element("projectedresourceid") IsNot Nothing Then
                            mPRCreate = mEngagement.ProjectedResource.FindItem(New Guid((COMUtility.ValidatedId(projectResourceElement.Element("projectedresourceid").Value, False, False))))
                            'Delete PR
                            mEngagement.ProjectedResource.Remove(mPRCreate)
                        End If
                    End If
                Next
            End If
        End If

        ' The delete list is cleared after use so a later call does not process the same deletions
        ' again.
        delPRElementList = Nothing
        ' Writes any warnings still pending, such as the not-belong warnings, which are not
        ' flushed inside the loop.
        CPExtend.WriteLogs(False)
        CPExtend = Nothing

    End Sub


    ''' <summary>
    ''' Request SLA of an engagement
    ''' </summary>
    ''' <param name="mEngagement"></param>
    ''' <remarks></remarks>
    Private Sub PopulateRequestSLAs(ByRef mEngagement as Albezo.BusinessServices.Engagement.EngagementEntity)

        ' The SLA mapping follows the projected resource path above; the extra locals support the
        ' duplicate check after the deletions.
        Dim mSLACreate As Albezo.BusinessServices.Engagement.SLAEntity = Nothing
        Dim SLAList As New Csla.Core.MobileList(Of Guid)
        Dim mSLAList As List(Of Albezo.BusinessServices.Engagement.SLAEntity) = Nothing
        Dim SLAListCount As Int16 = 0
        Dim mSLAdelete As Albezo.BusinessServices.Engagement.SLAEntity = Nothing
        Dim methodCallStack As StackFrame = New StackFrame()
        Dim CPExtend As ApiException = mCPEx.Clone
        CPExtend.SetSource(methodCallStack)
        methodCallStack = Nothing

        ' Without incoming request SLAs, mapping and list-based removal are skipped, but the XML
        ' deletions and the duplicate check still run.
        If (EngRequestSLAs IsNot Nothing AndAlso EngRequestSLAs.Count > 0) Then
            bUpdateEng = True

            For Each slaEntity In EngRequestSLAs
                Try
                    mSLACreate = Nothing

                    ' On update, an SLA that names another engagement is rejected with a warning
                    ' and its id is not recorded.
                    If (mAction = CPObjectAction.Update AndAlso (EngagementId <> "" And Not COMUtility.CompareGuid(slaEntity.Engagement.Id, EngagementId))) Then
                        'SLA that is not belong to this engagement entity
                        CPExtend.SetWarnings(ProjectedResourceException.ProjectedResourceNotBelong, "")
                    Else
                        If (mAction = CPObjectAction.Create) Then
                            slaEntity.Engagement.Id = EngagementId
                        End If

                        If (slaEntity.EngagementSLAId.Length = 0) Then
                            slaEntity.mAction = CPObjectAction.Create
                        Else
                            slaEntity.mAction = CPObjectAction.Update
                            If (Not objOriginal Is Nothing) Then
                                If (Not objOriginal.EngRequestSLAs Is Nothing) Then
                                    If (objOriginal.EngRequestSLAs.Count > 0) Then
                                        ' The original snapshot is found by a case-insensitive id
                                        ' match and attached before validation.
                                        slaEntity._objOriginal = objOriginal.EngRequestSLAs.Find(Function(item) String.Compare(item.EngagementSLAId, slaEntity.EngagementSLAId, True) = 0)
                                    End If
                                End If
                            End If
                        End If
                        ' The connection is given to the SLA before validateMe runs.
                        slaEntity.CPConnection = mCPCon
                        If (slaEntity.validateMe()) Then
                            If (slaEntity.EngagementSLAId.Length = 0) Then
                                mSLACreate = mEngagement.SLA.NewItem()
                                mSLACreate.EngagementSLA = Guid.NewGuid
                                ' New SLAs get a generated id, which is recorded so the removal
                                ' step keeps them.
                                If Not _bUpdateFromXML Then SLAList.Add(mSLACreate.EngagementSLA)
                            Else
                                ' Existing ids are normalised through ValidatedId before being
                                ' recorded and looked up.
                                If Not _bUpdateFromXML Then SLAList.Add(new Guid(COMUtility.ValidatedId(slaEntity.EngagementSLAId, False, False)))
                                If (Not mEngagement.SLA Is Nothing) Then
                                    If (mEngagement.SLA.Count > 0) Then
                                        mSLACreate = mEngagement.SLA.FindItem(New Guid(COMUtility.ValidatedId(slaEntity.EngagementSLAId, False, False)))
                                    End If
                                End If
                            End If

                            If (Not mSLACreate Is Nothing) Then

                                mSLACreate.ExternalClient = True
                                mSLACreate.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)

                                ' A missing product id leaves the current product unchanged.
                                If Not String.IsNullOrEmpty(slaEntity.Product.Id) Then
                                    mSLACreate.ProductId = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(new Guid(slaEntity.Product.Id))
                                End If
                                ' An empty priority and one equal to NullId both clear the
                                ' priority.
                                If (String.IsNullOrEmpty(slaEntity.Priority.Id) OrElse slaEntity.Priority.Id = NullId) Then
                                    mSLACreate.Priority = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(Nothing)
                                Else
                                    mSLACreate.Priority = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of Nullable(Of Guid))(New Guid(slaEntity.Priority.Id))
                                End If

                                mSLACreate.By24x7 = slaEntity.By24x7
                                mSLACreate.EndTime = slaEntity.EndTime
                                mSLACreate.StartTime = slaEntity.StartTime
                                If (String.Compare(slaEntity.RequestType, "", True) = 0) Then
                                    mSLACreate.RequestType = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(Nothing)
                                Else
                                    ' The request type is copied into a new string built from its
                                    ' characters before being wrapped.
                                    mSLACreate.RequestType = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(New [String](CType(slaEntity.RequestType, Char())))
                                End If

                                ' -32768 (Int16.MinValue) leaves the day unchanged, 0 clears it to
                                ' Nothing, and any other value is stored; for example 3 stores 3.
                                If (slaEntity.StartDay <> -32768) Then
                                    If (slaEntity.StartDay = 0) Then
                                        mSLACreate.StartDay = Nothing
                                    Else
                                        mSLACreate.StartDay = slaEntity.StartDay
                                    End If
                                End If

                                If (slaEntity.EndDay <> -32768) Then
                                    If (slaEntity.EndDay = 0) Then
                                        mSLACreate.EndDay = Nothing
                                    Else
                                        mSLACreate.EndDay = slaEntity.EndDay
                                    End If
                                End If

                                ' Decimal.MinValue and Date.MinValue again mean "not supplied", so
                                ' the stored hours and dates are kept.
                                If (slaEntity.EscalationHours <> Decimal.MinValue) Then
                                    mSLACreate.Escalation = slaEntity.EscalationHours
                                End If
                                If (slaEntity.EffectiveDate <> Date.MinValue) Then
                                    mSLACreate.EffectiveDate = slaEntity.EffectiveDate
                                End If
                                If (slaEntity.ExpiryDate <> Date.MinValue) Then
                                    mSLACreate.ExpiryDate = slaEntity.ExpiryDate
                                End If
                                ' Time zone is written on every mapped SLA, with no empty check
                                ' like the one for request type.
                                mSLACreate.TimeZone = New  Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(New [String](CType(slaEntity.TimeZone, Char())))

                                mSLACreate.Onsite = slaEntity.Onsite
                                mSLACreate.License = slaEntity.License

                                If (slaEntity.ResolutionHours <> Decimal.MinValue) Then
                                    mSLACreate.Resolution = slaEntity.ResolutionHours
                                End If

                                If slaEntity.ResponseHours <> Decimal.MinValue Then
                                    mSLACreate.Response = slaEntity.ResponseHours
                                End If
                            End If
                        Else
                            ' An invalid SLA that refers to an existing entry keeps its id in
                            ' SLAList, so RemoveSLAs will not delete it.
                            If (Not _bUpdateFromXML AndAlso slaEntity.EngagementSLAId.Length <> 0) Then SLAList.Add(New Guid(COMUtility.ValidatedId(slaEntity.EngagementSLAId, False, False)))
                            CPExtend.SetWarnings(EngagementException.EngRequestSlaParamInvalid, "Validation failed for engagement request SLA.")
                            CPExtend.WriteLogs(False)
                            CPExtend.Logs.Clear()
                        End If
                    End If
                Catch ex As Exception
                    CPExtend.SetWarnings(EngagementException.EngRequestSlaParamInvalid, "Create/Update engagement request SLA failed.")
                    CPExtend.WriteLogs(False)
                    CPExtend.Logs.Clear()
                End Try
            Next

            ' RemoveSLAs is used here instead of a plain removal so that invoiced SLAs are never
            ' deleted.
            If mAction = CPObjectAction.Update Then
                'Remove request slas not defined in parent entity
                If Not _bUpdateFromXML Then RemoveSLAs(SLAList, _
                    mEngagement.SLA)
            End If
        End If

        ''Delete if appears in delete list
        If mAction = CPObjectAction.Update Then
            ' The XML delete list is processed only for XML updates, using the engagementslaid
            ' element of each entry.
            If _bUpdateFromXML AndAlso delSLAElementList IsNot Nothing AndAlso delSLAElementList.Count > 0 Then
                bUpdateEng = True

                For Each slaElement As XElement In delSLAElementList
                    mSLACreate = Nothing

                    If slaElement.HasElements Then
                        GetSubItemId(slaElement, "SLA", "")
                        If slaElement.Element("engagementslaid") IsNot Nothing Then
                            ' The lookup may find nothing; removal below needs both a match and a
                            ' passing invoice check.
                            mSLACreate = mEngagement.SLA.FindItem(New Guid((COMUtility.ValidatedId(slaElement.Element("engagementslaid").Value, False, False))))
                            'Delete SLA
                            'For delete command 
                            If (mSLACreate IsNot Nothing AndAlso ValidateSLAForDelete(mSLACreate)) Then
                                mEngagement.SLA.Remove(mSLACreate)
                            End If
                        End If
                    End If
                Next
            End If

        End If

        '---For create engagement only; Request SLA entry in database should be unique 
        If (mEngagement.SLA IsNot Nothing AndAlso mEngagement.SLA.Count > 1) Then
            If (mAction = CPObjectAction.Create) Then
                SLAListCount = CShort(mEngagement.SLA.Count)
                ' Walks from the last SLA to the first so RemoveAt never shifts entries still to
                ' be visited. Example: with A, B, C where C matches A, C finds {A, C} and is
                ' removed, then B and A each find only themselves and stay.
                Do While SLAListCount >= 1
                    mSLAdelete = mEngagement.SLA(SLAListCount - 1)

                    mSLAList = (From c In mEngagement.SLA
                               Where c.ProductId.Id = mSLAdelete.ProductId.Id And _
                                     c.Priority.Equals(mSLAdelete.Priority) And _
                                     c.EffectiveDate = mSLAdelete.EffectiveDate And _
                                     c.RequestType.Id = mSLAdelete.RequestType.Id
                               Select c).ToList

                    ' The SLA always matches itself, so a count above 1 means another SLA has the
                    ' same key.
                    If (mSLAList IsNot Nothing AndAlso mSLAList.Count > 1) Then
                        'if there is an existing SLA entry found, remove the new SLA record.
                        mEngagement.SLA.RemoveAt(SLAListCount - 1)

                        ' Each removed duplicate raises both an entry-exists warning and a
                        ' create-failed warning.
                        CPExtend.SetWarnings(EngagementException.EngSLAentryExist, "")
                        CPExtend.SetWarnings(EngagementException.EngRequestSlaParamInvalid, "Create engagement SLA failed.")
                    End If

                    SLAListCount = SLAListCount - 1S
                Loop
            End If
        End If
        '---end

        delSLAElementList = Nothing
        ' Writes any warnings that were not already flushed inside the loop, including the
        ' duplicate warnings.
        CPExtend.WriteLogs(False)
        CPExtend = Nothing
    End Sub

    ''' <summary>
    ''' Returns False and logs an SLAHasInvoiced error when the SLA's id is found by the invoiced
    ''' check; otherwise returns True, so only uninvoiced SLAs may be removed.
    ''' </summary>
    Private Function ValidateSLAForDelete(ByRef requestSLA As Albezo.BusinessServices.Engagement.SLAEntity) As Boolean
        Dim methodCallStack As StackFrame = New StackFrame()
        Dim CPExtend As ApiException = mCPEx.Clone
        Dim isokay As Boolean = True
        CPExtend.SetSource(methodCallStack)
        methodCallStack = Nothing

        'only delete requesst sla if they have not been invoiced
        If (Albezo.BusinessServices.Engagement.CheckCommand.HasSLAInvoiced(requestSLA.EngagementSLA).Found) Then
            ' The error is logged with the id placeholder text; the caller only sees the Boolean
            ' result.
            CPExtend.SetError(SLAException.SLAHasInvoiced, "[EngagementSLAId]", False, "")
            isokay = False
        End If

        ' The error is written here, so the caller does not need to write this clone's logs.
        CPExtend.WriteLogs(False)
        CPExtend = Nothing
        Return isokay
    End Function


    ''' <summary>
    ''' This function is used for deletion of existing Engagement Request SLA 
    ''' </summary>
    ''' <param name="EntityList"></param>
    ''' <param name="mList"></param>
    ''' <remarks></remarks>
    Private Sub RemoveSLAs(ByVal EntityList As Csla.Core.MobileList(Of Guid), ByRef mList As Albezo.BusinessServices.Engagement.SLAEntityList)
        ' Keeps in mList only the SLAs whose ids are in EntityList, together with any whose
        ' deletion is refused because they are invoiced.
        Dim mcount As Int16 = 0

        mcount = CShort(mList.Count)
        ' Iterates from the end so RemoveAt does not change the indices still to be checked; for
        ' example with three SLAs, indices 2, 1, 0 are visited in turn.
        Do While mcount >= 1
            ' When EntityList has ids, only SLAs absent from it are candidates for removal.
            If EntityList.Count > 0 Then
                If (Not EntityList.Contains(mList(mcount - 1).EngagementSLA)) Then
                    If ValidateSLAForDelete(mList(mcount - 1)) Then
                        'remove request sla only if sla not invoiced
                        mList.RemoveAt(mcount - 1)
                    End If
                End If
            Else
                ' With an empty EntityList, every SLA is a candidate, so all uninvoiced SLAs are
                ' removed.
                If ValidateSLAForDelete(mList(mcount - 1)) Then
                    'remove request sla only if sla not invoiced
                    mList.RemoveAt(mcount - 1)
                End If
            End If

            ' Int16 limits the counter to 32,767 entries; CShort would throw an OverflowException
            ' for a longer list.
            mcount = mcount - 1S
        Loop
    End Sub

End Class
