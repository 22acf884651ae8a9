' Copies engagement fixed fees and revenue-recognition settings from this API object onto the
' business-layer entities. PopulateFixedFees walks EngFixedFees, validates each one, creates or
' finds the matching entity in the passed list and copies its fields. It records the ids the
' request supplied so that, on an update not driven by XML, RemoveFixedFees deletes list entries
' the request left out; on the XML path, deletions come from delFFElementList instead. Both delete
' paths pass through ValidateFixedFeeForDelete. PopulateRevRec maps EngRevRec onto the engagement
' and sets bUpdateEng.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.Business
Imports Albezo.BusinessServices.Engagement
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.CommonServices
Imports Albezo.Base.BusinessBase.Enumerations
Imports Csla.Core

Partial Public Class ApiEngagement
    Inherits APIEntityBase
#Region "Declarations"
#End Region
#Region "Helper Functions"
#Region "Validate/Update"

    ''' <summary>
    ''' Problems with one fee are recorded as warnings and the loop moves on, so a bad entry does
    ''' not stop the others from being applied.
    ''' </summary>
    Private Sub PopulateFixedFees(ByRef mFixedFeeList As Albezo.BusinessServices.Engagement.FixedFeeEntityList)
        Dim FixedFee As Albezo.BusinessServices.Engagement.FixedFeeEntity = Nothing

        ' Holds the id of every fee named in the request, including ones that fail validation, so
        ' that RemoveFixedFees keeps those fees in the list.
        Dim FixedFeeList As New MobileList(Of Guid)
        Dim objStackFrame As New StackFrame
        Dim mCloneEx As ApiException = mCPEx.Clone
        Dim bCreate As Boolean = False

        ' A parameterless StackFrame describes the current method, so the cloned exception reports
        ' PopulateFixedFees as its source.
        mCloneEx.SetSource(objStackFrame)
        objStackFrame = Nothing
        Dim Id As String = String.Empty
        If Not EngFixedFees Is Nothing AndAlso EngFixedFees.Count > 0 Then
            For Each objFixedFee As ApiEngFixedFee In EngFixedFees
                Try
                    FixedFee = Nothing
                    ' On an update, a fee tied to a different engagement is skipped with warning
                    ' -848; And is not short-circuiting, so CompareGuid runs even when
                    ' EngagementId is empty.
                    If (Me.mAction = CPObjectAction.UpdateBO And Me.EngagementId <> "" And Not COMUtility.CompareGuid(objFixedFee.Engagement.Id, Me.EngagementId)) Then
                        mCloneEx.SetWarnings(-848, "")
                        Continue For
                    End If
                    If (Me.mAction = CPObjectAction.NewBO) Then
                        objFixedFee.Engagement.Id = Me.EngagementId
                    End If

                    ' An empty FixedFeeId marks a new fee; the action chosen here steers what
                    ' validateMe checks.
                    If objFixedFee.FixedFeeId.Length = 0 Then
                        objFixedFee.mAction = CPObjectAction.NewBO
                    Else
                        objFixedFee.mAction = CPObjectAction.UpdateBO
                    End If
                    objFixedFee.CPConnection = Me.mCPCon
                    If objFixedFee.validateMe() Then
                        If objFixedFee.FixedFeeId.Length = 0 Then
                            ' The fresh id is used both for the tracking list and for NewItem, so
                            ' a fee created in this pass is never removed by RemoveFixedFees.
                            Id = Guid.NewGuid.ToString()
                            If Not _bUpdateFromXML Then
                                FixedFeeList.Add(New Guid(COMUtility.ValidatedId(Id, False, False)))
                            End If
                            FixedFee = mFixedFeeList.NewItem(New Guid(Me.Customer.Id), New Guid(Me.EngagementId), New Guid(Id))
                            bCreate = True
                        Else
                            If Not _bUpdateFromXML Then
                                FixedFeeList.Add(New Guid(COMUtility.ValidatedId(objFixedFee.FixedFeeId, False, False)))
                            End If
                            ' If the list is empty or the id is not found, FixedFee stays Nothing
                            ' and no fields are copied; an unknown id does not create a new fee.
                            If Not mFixedFeeList Is Nothing AndAlso mFixedFeeList.Count > 0 Then
                                FixedFee = mFixedFeeList.FindFixedFeeItem(New Guid(COMUtility.ValidatedId(objFixedFee.FixedFeeId, False, False)))
                            End If
                            bCreate = False
                        End If

                        If Not FixedFee Is Nothing Then
                            FixedFee.ExternalClient = True
                            FixedFee.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)
                            FixedFee.Billed = objFixedFee.Billed
                            ' Decimal.MinValue and Date.MinValue mean the value was not supplied,
                            ' so the entity keeps its current amount or date.
                            If objFixedFee.BillingAmount <> Decimal.MinValue Then
                                FixedFee.BillingAmount = objFixedFee.BillingAmount
                            End If
                            If objFixedFee.BillingDate <> Date.MinValue Then
                                FixedFee.BillingDate = objFixedFee.BillingDate
                            End If
                            FixedFee.Deliverable = objFixedFee.Deliverable
                            FixedFee.Prepaid = objFixedFee.Prepaid
                            FixedFee.UserDefinedFixedFeeID = objFixedFee.UserDefinedFixedFeeId
                            ' An empty id leaves the existing reference unchanged; a string that
                            ' is not a GUID makes New Guid throw, which the Catch below reports as
                            ' a failure for this fee only.
                            If Not String.IsNullOrEmpty(objFixedFee.ParentFixedFeeId) Then
                                FixedFee.ParentFixedFeeId = New IdentityField(Of Guid)(New Guid(objFixedFee.ParentFixedFeeId))
                            End If
                            If Not String.IsNullOrEmpty(objFixedFee.WorkCodeCategory.Id) Then
                                FixedFee.WorkCodeCategoryID = New IdentityField(Of Guid)(New Guid(objFixedFee.WorkCodeCategory.Id))
                            End If
                            If Not String.IsNullOrEmpty(objFixedFee.WorkCode.Id) Then
                                FixedFee.WorkCodeID = New IdentityField(Of Guid)(New Guid(objFixedFee.WorkCode.Id))
                            End If
                            If Not String.IsNullOrEmpty(objFixedFee.WorkLocationGroup.Id) Then
                                FixedFee.WorkLocationGroupId = New IdentityField(Of Guid)(New Guid(objFixedFee.WorkLocationGroup.Id))
                            End If
                            If Not String.IsNullOrEmpty(objFixedFee.WorkLocation.Id) Then
                                FixedFee.WorkLocationId = New IdentityField(Of Guid)(New Guid(objFixedFee.WorkLocation.Id))
                            End If
                            ' On an update, the stored DoNotInvoice value is kept and still
                            ' decides the branch below.
                            If bCreate Then ' Only set DoNotInvoice on Create
                                FixedFee.DoNotInvoice = COMUtility.DBNull2Nothing(objFixedFee.DoNotInvoice)
                            End If
                            ' When DoNotInvoice is True, the invoice fields are left unchanged and
                            ' the warning is raised, even if the request left those fields empty.
                            ' Otherwise an empty InvoiceGLAId clears the account, unlike the other
                            ' id fields, which stay unchanged when empty.
                            If FixedFee.DoNotInvoice Then
                                mCloneEx.SetWarnings("InvoiceWhenTaskCompleted and InvoiceGLAId fields can not be set when DoNotInvoice is True")
                            Else
                                FixedFee.InvoiceWhenTaskCompleted = COMUtility.DBNull2Nothing(objFixedFee.InvoiceWhenTaskCompleted)
                                If String.IsNullOrEmpty(objFixedFee.InvoiceGLAId.Id) Then
                                    FixedFee.InvoiceGLAId = New IdentityField(Of Guid?)(Nothing)
                                Else
                                    FixedFee.InvoiceGLAId = New IdentityField(Of Guid?)(New Guid(objFixedFee.InvoiceGLAId.Id))
                                End If
                            End If
                            FixedFee.AllowTaskLink = COMUtility.DBNull2Nothing(objFixedFee.AllowTaskLink)
                        End If
                    Else
                        ' A fee that fails validation but has an id is still recorded, so the
                        ' later removal pass does not delete it.
                        If Not _bUpdateFromXML AndAlso objFixedFee.FixedFeeId.Length <> 0 Then
                            FixedFeeList.Add(New Guid(COMUtility.ValidatedId(objFixedFee.FixedFeeId, False, False)))
                        End If
                        mCloneEx.SetWarnings(-14, "Validation failed for engagement fixed fee.")
                        ' The logs are written and cleared per fee, so one fee's entries are not
                        ' carried into later writes.
                        mCloneEx.WriteLogs(False)
                        mCloneEx.Logs.Clear()
                    End If
                Catch ex As Exception
                    mCloneEx.SetWarnings(-14, "Create/Update engagement fixed fee failed.")
                    mCloneEx.WriteLogs(False)
                    mCloneEx.Logs.Clear()
                End Try
            Next
            ' Removal waits until the loop has finished because FixedFeeList must be complete. It
            ' only runs when EngFixedFees has items, so an update that sends no fees deletes
            ' nothing here.
            If mAction = CPObjectAction.UpdateBO AndAlso Not _bUpdateFromXML Then ' Validate for delete occurs here.
                Me.RemoveFixedFees(FixedFeeList, mFixedFeeList)
            End If
        End If
        ' On the XML path, deletions are explicit elements. This block sits outside the
        ' EngFixedFees check, so it runs even when no fees were sent.
        If mAction = CPObjectAction.UpdateBO AndAlso _bUpdateFromXML AndAlso Not delFFElementList Is Nothing AndAlso delFFElementList.Count > 0 Then
            For Each item As XElement In delFFElementList
                FixedFee = Nothing
                If (item.HasElements) Then
                    ' GetSubItemId is called before fixedfeeid is read from the element.
                    GetSubItemId(item, "FF", "")
                    If Not item.Element("fixedfeeid") Is Nothing Then
                        FixedFee = mFixedFeeList.FindFixedFeeItem(New Guid(COMUtility.ValidatedId(item.Element("fixedfeeid").Value, False, False)))
                        If Not FixedFee Is Nothing AndAlso ValidateFixedFeeForDelete(FixedFee) Then
                            mFixedFeeList.Remove(FixedFee)
                        End If
                    End If
                End If
            Next
        End If
        ' Cleared so a later call does not process the same delete elements again.
        delFFElementList = Nothing

        mCloneEx.WriteLogs(False)
        mCloneEx = Nothing
    End Sub

    ''' <summary>
    ''' All three checks always run, and each failure logs its own error, so the caller sees every
    ''' reason together. It returns True only when the fee has no RevRec value, is not billed, and
    ''' has no linked task.
    ''' </summary>
    Private Function ValidateFixedFeeForDelete(ByRef fixedFee As FixedFeeEntity) As Boolean
        Dim objStackFrame As New StackFrame
        Dim mCloneEx As ApiException = mCPEx.Clone
        Dim result As Boolean = True

        mCloneEx.SetSource(objStackFrame)
        objStackFrame = Nothing
        If fixedFee.RevRec.HasValue Then
            mCloneEx.SetError(-287, "[RevRec]", False, "")
            result = False
        End If
        If fixedFee.Billed Then
            mCloneEx.SetError(-286, "[Billed]", False, "")
            result = False
        End If
        If fixedFee.CheckTaskByFixedFeeId Then
            mCloneEx.SetError(-288, "[checkTask]", False, "")
            result = False
        End If
        mCloneEx.WriteLogs(False)
        mCloneEx = Nothing
        Return result
    End Function
    ''' <summary>
    ''' RemoveFixedFees removes each fee whose FixedFeeID is missing from EntityList, but only when
    ''' ValidateFixedFeeForDelete allows it. If EntityList is empty (for example, every supplied fee
    ''' was skipped for a mismatched engagement), every deletable fee is removed.
    ''' </summary>
    Private Sub RemoveFixedFees(ByVal EntityList As MobileList(Of Guid), ByRef mList As Albezo.BusinessServices.Engagement.FixedFeeEntityList)
        Dim intCount As Short = 0
        intCount = CShort(mList.Count)
        ' It walks from the last index down so that RemoveAt never shifts an item not yet visited.
        ' Example: with list [A,B,C] and EntityList {B}, index 2 removes C, index 1 keeps B, and
        ' index 0 removes A, leaving [B] if both deletions pass validation.
        Do While (intCount >= 1)
            If EntityList.Count > 0 Then
                If Not EntityList.Contains(mList(intCount - 1).FixedFeeID) Then
                    If ValidateFixedFeeForDelete(mList(intCount - 1)) Then
                        mList.RemoveAt(intCount - 1)
                    End If
                End If
            Else
                If ValidateFixedFeeForDelete(mList(intCount - 1)) Then
                    mList.RemoveAt(intCount - 1)
                End If
            End If
            intCount = intCount - 1S
        Loop
    End Sub
    ''' <summary>
    ''' Nothing happens unless EngRevRec is set, and the engagement is only changed when validation
    ''' passes and mEngagement is not Nothing.
    ''' </summary>
    Private Sub PopulateRevRec(ByRef mEngagement As Albezo.BusinessServices.Engagement.EngagementEntity)
        Dim objStackFrame As New StackFrame
        Dim mCloneEx As ApiException = mCPEx.Clone

        mCloneEx.SetSource(objStackFrame)
        objStackFrame = Nothing
        If Not EngRevRec Is Nothing Then
            ' A mismatched engagement id ends the method early with warning -848, after writing
            ' the logs.
            If (Me.mAction = CPObjectAction.UpdateBO And Me.EngagementId <> "" And Not COMUtility.CompareGuid(Me.EngRevRec.EngagementId, Me.EngagementId)) Then
                mCloneEx.SetWarnings(-848, "")
                mCloneEx.WriteLogs(False)
                Exit Sub
            End If
            If (Me.mAction = CPObjectAction.NewBO) Then
                EngRevRec.EngagementId = Me.EngagementId
                EngRevRec._mAction = CPObjectAction.NewBO
            Else
                EngRevRec._mAction = CPObjectAction.UpdateBO
                ' On an update, the original revenue-recognition values are passed along so
                ' validateMe can compare against them.
                If Not Me.objOriginal Is Nothing AndAlso Not Me.objOriginal.EngRevRec Is Nothing Then
                    EngRevRec.objOriginal = Me.objOriginal.EngRevRec
                End If
            End If
            Try

                If EngRevRec.validateMe() Then
                    If Not mEngagement Is Nothing Then
                        ' The method decides which single charge flag is set. For example, Expense
                        ' gives RRChg False, RRExpChg True and RRTimeChg False, while Task clears
                        ' all three. Any other method keeps the flags EngRevRec already holds.
                        If EngRevRec.RevRecMethod = CPRevRecMethod.Transaction Then
                            EngRevRec.RRChg = True
                            EngRevRec.RRExpChg = False
                            EngRevRec.RRTimeChg = False
                        End If
                        If EngRevRec.RevRecMethod = CPRevRecMethod.Expense Then
                            EngRevRec.RRChg = False
                            EngRevRec.RRExpChg = True
                            EngRevRec.RRTimeChg = False
                        End If
                        If EngRevRec.RevRecMethod = CPRevRecMethod.EngagementTime Then
                            EngRevRec.RRChg = False
                            EngRevRec.RRExpChg = False
                            EngRevRec.RRTimeChg = True
                        End If
                        If EngRevRec.RevRecMethod = CPRevRecMethod.Task Then
                            EngRevRec.RRChg = False
                            EngRevRec.RRExpChg = False
                            EngRevRec.RRTimeChg = False
                        End If
                        ' Decimal.MinValue means no value was supplied, so the engagement keeps
                        ' its current Rraf; TotRev, RRAfterDate and LM below follow the same rule.
                        If Not EngRevRec.RRAF = Decimal.MinValue Then
                            mEngagement.Rraf = EngRevRec.RRAF
                        End If
                        mEngagement.RRChg = EngRevRec.RRChg
                        mEngagement.RROn = EngRevRec.RROn
                        mEngagement.RRDel = EngRevRec.RRDel
                        mEngagement.RRExpChg = EngRevRec.RRExpChg
                        mEngagement.RRTimeChg = EngRevRec.RRTimeChg

                        If EngRevRec.TotRev <> Decimal.MinValue Then
                            mEngagement.TotRev = EngRevRec.TotRev
                        End If

                        If EngRevRec.RRAfterDate <> Date.MinValue Then
                            mEngagement.RRAfterDate = EngRevRec.RRAfterDate
                        End If
                        If EngRevRec.LM <> Decimal.MinValue Then
                            mEngagement.Lm = EngRevRec.LM
                        End If
                        ' Empty GL ids leave the engagement's accounts unchanged; a string that is
                        ' not a GUID throws and is reported by the Catch below.
                        If Not String.IsNullOrEmpty(EngRevRec.CRGLTime) Then
                            mEngagement.CrGLTime = New IdentityField(Of Guid)(New Guid(EngRevRec.CRGLTime))
                        End If
                        If Not String.IsNullOrEmpty(EngRevRec.DRGLTime) Then
                            mEngagement.DrGLTime = New IdentityField(Of Guid)(New Guid(EngRevRec.DRGLTime))
                        End If
                        mEngagement.CostCenterType = EngRevRec.CostCenterType
                        ' Marks the engagement as changed; this flag is only set on this
                        ' successful path.
                        bUpdateEng = True
                    End If
                Else
                    mCloneEx.SetWarnings(-14, "Validation failed for engagement revenue recognition.")
                End If
            Catch ex As Exception
                ' Any exception, such as a malformed GUID, becomes a warning instead of
                ' propagating, and the logs are still written below.
                mCloneEx.SetWarnings(-14, "Create/Update engagement revenue recognition failed.")
            End Try
        End If
        mCloneEx.WriteLogs(False)
        mCloneEx = Nothing
    End Sub
#End Region
#End Region
#Region "Properties"
#End Region
End Class
