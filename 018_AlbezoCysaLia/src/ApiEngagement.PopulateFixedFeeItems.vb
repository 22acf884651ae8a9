' Applies an engagement's fixed fee schedule items, which are children of parent fixed fees, from
' the API object onto the business fixed fee entities passed in. PopulateFixedFeeItems groups
' incoming items by parent fixed fee id and checks each one with ValidateFixedFeeItem. It then
' either creates a schedule with a fresh Guid or updates the matching existing schedule. On
' update, schedules are removed either from the XML delete element list or through
' RemoveFixedFeeItems, and each removal is gated by ValidateFixedFeeItemForDelete. The methods
' share mCPEx, mAction, _bUpdateFromXML, delFixedFeeItemsElementList and objOriginal, and the
' method ends by recomputing each parent's billing amount.
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports System.EnterpriseServices
Imports System.Xml.XPath
Imports Albezo.APICommonModule
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.Utilities
Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Base.BusinessBase.IEngagementBase
#Region "Private Variables"

#End Region

#Region "Private Class Variables"
    ''' <summary>
    ''' Changes the entities in mFixedFeeList in place, both their schedule collections and their
    ''' billing amounts. Input comes from EngFixedFeeItems and, for XML updates, from
    ''' delFixedFeeItemsElementList.
    ''' </summary>
    Private Sub PopulateFixedFeeItems(ByRef mFixedFeeList As Albezo.BusinessServices.Engagement.FixedFeeEntityList)
        Dim mFixedFeeItems As IEnumerable(Of String)
        Dim mFixedFee As Albezo.BusinessServices.Engagement.FixedFeeEntity = Nothing
        Dim mFixedFeeScheduleAdapter As Albezo.BusinessServices.Engagement.FixedFeeScheduleEntity = Nothing
        Dim strUserDefinedFFID As String = String.Empty
        Dim fullNewFFItemsByFFID As List(Of ApiEngFixedFeeItem)
        Dim fullDeletedFFItemsByFFID As IEnumerable(Of XElement)
        Dim deletedPFFIDItems As IEnumerable(Of String)
        ' Holds the ids of schedules the payload keeps, whether new or matched existing. It is
        ' filled only when not updating from XML, passed to RemoveFixedFeeItems to decide what
        ' stays, and cleared after each parent.
        Dim FFItemIds As New Csla.Core.MobileList(Of Guid)
        Dim ffIDs As IEnumerable(Of XElement)
        ' The clone gives this method its own log holder, so its warnings are written separately
        ' from mCPEx.
        Dim mCPExSubMethod As ApiException = mCPEx.Clone()
        Dim PFFBillingAmt As Decimal = 0
        ' Set to true by either branch below so parent totals are recomputed at the end; it stays
        ' false when there are neither incoming items nor XML deletions.
        Dim SumPFFBill As Boolean = False
        ' Records whether the current item created a new schedule, which decides whether
        ' DoNotInvoice is defaulted further down.
        Dim isNewPFFItems As Boolean = False
        'function used to create the stack frame of the call and attach it to the exception
        Dim objStack As New StackFrame
        ' Begin execution tracing
        mCPExSubMethod.SetSource(objStack)
        objStack = Nothing

        ' loop thru the not deleted new FFItems of ffItemsNew.
        If Not Me.EngFixedFeeItems Is Nothing AndAlso Me.EngFixedFeeItems.Count > 0 Then
            SumPFFBill = True
            ' Distinct parent ids mean each parent is processed once; for example, items under
            ' parents A, A and B give two passes.
            mFixedFeeItems = (From newItem As ApiEngFixedFeeItem In Me.EngFixedFeeItems Select newItem.ParentFixedFeeId).Distinct
            If mFixedFeeItems.Count > 0 Then
                For Each mFixedFeeItem As String In mFixedFeeItems
                    ' Gathers every incoming item that belongs to the current parent id.
                    fullNewFFItemsByFFID = Me.EngFixedFeeItems.FindAll(Function(newItem)
                                                                           Return newItem.ParentFixedFeeId = mFixedFeeItem
                                                                       End Function).ToList()
                    If Not fullNewFFItemsByFFID Is Nothing AndAlso Not mFixedFeeList Is Nothing AndAlso mFixedFeeList.Count > 0 Then
                        ' The parent id string goes through COMUtility.ValidatedId before being
                        ' parsed into the Guid lookup key; when no parent matches, all of that
                        ' parent's items are skipped.
                        mFixedFee = mFixedFeeList.FindFixedFeeItem(New Guid(COMUtility.ValidatedId(mFixedFeeItem, False, False)))
                        If Not mFixedFee Is Nothing Then
                            For Each item As ApiEngFixedFeeItem In fullNewFFItemsByFFID
                                ' Reset for each item, so a schedule found for an earlier item is
                                ' never reused when this one has no match.
                                mFixedFeeScheduleAdapter = Nothing
                                ' The connection is assigned before ValidateFixedFeeItem runs on
                                ' the item.
                                item.CPConnection = mCPCon
                                If ValidateFixedFeeItem(item) Then
                                    ' adding a new ffitem to the ffid colleciton.
                                    If item.FixedFeeId.Length = 0 Then
                                        ' A fresh Guid becomes the new schedule's FixedFeeID.
                                        ' Outside XML updates it is also added to FFItemIds, so
                                        ' RemoveFixedFeeItems keeps the new row.
                                        strUserDefinedFFID = System.Guid.NewGuid.ToString()
                                        If Not _bUpdateFromXML Then
                                            FFItemIds.Add(New Guid(COMUtility.ValidatedId(strUserDefinedFFID, False, False)))
                                        End If
                                        mFixedFeeScheduleAdapter = mFixedFee.FixedFeeScheldules.NewItem()
                                        mFixedFeeScheduleAdapter.FixedFeeID = New Guid(strUserDefinedFFID)
                                        'if update existing business then update not create.
                                        If mAction = Base.BusinessBase.CPObjectAction.Update Then
                                            ' On update the creator is taken from the updating
                                            ' person; otherwise it is taken from the creating
                                            ' person.
                                            mFixedFeeScheduleAdapter.CreatedBy = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(_UpdatedBy.ActionPerson.Id))
                                        Else
                                            mFixedFeeScheduleAdapter.CreatedBy = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(_CreatedBy.ActionPerson.Id))
                                        End If
                                        isNewPFFItems = True
                                    Else
                                        ' For an existing item, the parent's schedule list is
                                        ' reloaded by the parent id before the item's own
                                        ' FixedFeeId is looked up. If either lookup fails, the
                                        ' adapter stays Nothing and the item's values are not
                                        ' applied.
                                        mFixedFee.FixedFeeScheldules = mFixedFeeList.FindFixedFeeScheduleList(New Guid(mFixedFee.FixedFeeID.ToString))
                                        If Not mFixedFee.FixedFeeScheldules Is Nothing Then
                                            mFixedFeeScheduleAdapter = mFixedFee.FixedFeeScheldules.FindFixedFeeScheduleItem(New Guid(item.FixedFeeId))
                                            If Not mFixedFeeScheduleAdapter Is Nothing Then
                                                If Not _bUpdateFromXML Then
                                                    ' Only ids that match an existing schedule are
                                                    ' recorded; an unknown id protects no row from
                                                    ' removal.
                                                    FFItemIds.Add(New Guid(COMUtility.ValidatedId(item.FixedFeeId, False, False)))
                                                End If
                                            End If
                                        End If
                                        isNewPFFItems = False
                                    End If
                                    If Not mFixedFeeScheduleAdapter Is Nothing Then
                                        'Set External client
                                        mFixedFeeScheduleAdapter.ExternalClient = True
                                        ' Defaulting the metadata bypass flag to execute the metadata checks.
                                        mFixedFeeScheduleAdapter.SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.CheckAll)
                                        ' Decimal.MinValue and Date.MinValue are treated as not
                                        ' supplied, so those fields keep their current values.
                                        ' Each id field is set only when its id string is
                                        ' non-empty.
                                        mFixedFeeScheduleAdapter.Billed = item.Billed
                                        If Not (item.BillingAmount = Decimal.MinValue) Then
                                            mFixedFeeScheduleAdapter.BillingAmount = item.BillingAmount
                                        End If
                                        If item.BillingDate <> Date.MinValue Then
                                            mFixedFeeScheduleAdapter.BillingDate = item.BillingDate
                                        End If
                                        mFixedFeeScheduleAdapter.Deliverable = item.Deliverable
                                        mFixedFeeScheduleAdapter.Prepaid = item.Prepaid
                                        mFixedFeeScheduleAdapter.UserDefinedFixedFeeID = item.UserDefinedFixedFeeId
                                        If Not String.IsNullOrEmpty(item.ParentFixedFeeId) Then
                                            mFixedFeeScheduleAdapter.ParentFixedFeeId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(item.ParentFixedFeeId))
                                        End If
                                        If Not String.IsNullOrEmpty(item.WorkCodeCategory.Id) Then
                                            mFixedFeeScheduleAdapter.WorkCodeCategoryID = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(item.WorkCodeCategory.Id))
                                        End If
                                        If Not String.IsNullOrEmpty(item.WorkCode.Id) Then
                                            mFixedFeeScheduleAdapter.WorkCodeID = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(item.WorkCode.Id))
                                        End If
                                        If Not String.IsNullOrEmpty(item.WorkLocationGroup.Id) Then
                                            mFixedFeeScheduleAdapter.WorkLocationGroupId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(item.WorkLocationGroup.Id))
                                        End If
                                        If Not String.IsNullOrEmpty(item.WorkLocation.Id) Then
                                            mFixedFeeScheduleAdapter.WorkLocationId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(item.WorkLocation.Id))
                                        End If
                                        If Not (item.RevRec = Decimal.MinValue) Then
                                            mFixedFeeScheduleAdapter.RevRec = item.RevRec
                                        End If
                                        ' DoNotInvoice is defaulted only for newly created
                                        ' schedules: the item's value is used when the parent is
                                        ' DoNotInvoice, otherwise it is forced to True. Existing
                                        ' schedules keep their stored value.
                                        If isNewPFFItems Then
                                            If mFixedFee.DoNotInvoice Then
                                                mFixedFeeScheduleAdapter.DoNotInvoice = COMUtility.DBNull2Nothing(item.DoNotInvoice)
                                            Else
                                                mFixedFeeScheduleAdapter.DoNotInvoice = True
                                            End If
                                        End If
                                        ' When DoNotInvoice ends up True, the item's
                                        ' InvoiceWhenTaskCompleted and InvoiceGLAId are not
                                        ' applied and a warning is logged instead. Otherwise an
                                        ' empty GL account id sets InvoiceGLAId to a null Guid.
                                        If mFixedFeeScheduleAdapter.DoNotInvoice Then
                                            mCPExSubMethod.SetWarnings("InvoiceWhenTaskCompleted and InvoiceGLAId fields can not be set when DoNotInvoice is True")
                                        Else
                                            mFixedFeeScheduleAdapter.InvoiceWhenTaskCompleted = COMUtility.DBNull2Nothing(item.InvoiceWhenTaskCompleted)
                                            If String.IsNullOrEmpty(item.InvoiceGLAId.Id) Then
                                                mFixedFeeScheduleAdapter.InvoiceGLAId = New CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Nothing)
                                            Else
                                                mFixedFeeScheduleAdapter.InvoiceGLAId = New CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(item.InvoiceGLAId.Id))
                                            End If
                                        End If
                                        mFixedFeeScheduleAdapter.AllowTaskLink = COMUtility.DBNull2Nothing(item.AllowTaskLink)
                                    End If
                                Else                                            'Validation of the fixed fee item fails
                                    ' A failed item is skipped, not fatal. Its two warnings are
                                    ' written immediately, and Logs is cleared so they are not
                                    ' written again at the end of the method.
                                    mCPExSubMethod.SetWarnings(-14, "Validation failed for engagement fixed fee item.")
                                    mCPExSubMethod.SetWarnings(-14, "Create/Update engagement fixed fee item failed.")

                                    mCPExSubMethod.WriteLogs(False)             'Write The logs into JSON object
                                    mCPExSubMethod.Logs.Clear()                   'Clear the warnings logs after write into the JSON object
                                End If
                            Next
                        End If
                    End If
                    ' Removal runs only for updates, after every item for this parent has been
                    ' applied.
                    If Not mFixedFee Is Nothing Then
                        If mAction = Base.BusinessBase.CPObjectAction.Update Then
                            If _bUpdateFromXML Then
                                If Not delFixedFeeItemsElementList Is Nothing AndAlso delFixedFeeItemsElementList.Count > 0 AndAlso _bUpdateFromXML Then
                                    ' Picks the deleted item elements whose parentfixedfee/id
                                    ' equals the current parent id.
                                    ffIDs = From newItem As XElement In delFixedFeeItemsElementList.Where(Function(newItem) (newItem.Element("parentfixedfee").Element("id").Value = mFixedFeeItem))
                                            Select newItem

                                    If Not ffIDs Is Nothing AndAlso ffIDs.Count > 0 Then
                                        For Each item As XElement In ffIDs
                                            mFixedFeeScheduleAdapter = Nothing
                                            If item.HasElements Then
                                                ' The element's fixedfeeid child is read only after
                                                ' GetSubItemId(item, "FFI", "") has run on it.
                                                GetSubItemId(item, "FFI", "")
                                                If Not item.Element("fixedfeeid") Is Nothing Then
                                                    mFixedFeeScheduleAdapter = mFixedFee.FixedFeeScheldules.FindFixedFeeScheduleItem(New Guid(item.Element("fixedfeeid").Value))
                                                    ' A schedule is removed only if it exists and passes
                                                    ' the delete checks. One that fails stays in place,
                                                    ' and its errors are logged by
                                                    ' ValidateFixedFeeItemForDelete.
                                                    If Not mFixedFeeScheduleAdapter Is Nothing AndAlso ValidateFixedFeeItemForDelete(mFixedFeeScheduleAdapter) Then
                                                        mFixedFee.FixedFeeScheldules.Remove(mFixedFeeScheduleAdapter)
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If

                                End If
                            Else
                                ' Outside XML updates, the payload replaces the full set of
                                ' schedules. For example, existing schedules {X,Y,Z} with a
                                ' payload that matched X and added N give FFItemIds {X,N}, so Y
                                ' and Z are removed if deletable. The list is cleared so the next
                                ' parent starts empty.
                                RemoveFixedFeeItems(FFItemIds, mFixedFee.FixedFeeScheldules)
                                FFItemIds.Clear()
                            End If
                        End If
                    End If
                Next
            End If
        ElseIf Not delFixedFeeItemsElementList Is Nothing AndAlso delFixedFeeItemsElementList.Count > 0 AndAlso _bUpdateFromXML Then
            ' Reached when there are no incoming items but an XML delete list is present; totals
            ' are still recomputed after the removals.
            SumPFFBill = True

            ' Each deleted element must contain parentfixedfee/id. If that child is missing,
            ' Element returns Nothing and the Value access throws.
            deletedPFFIDItems = (From newItem As XElement In delFixedFeeItemsElementList
                                 Select newItem.Element("parentfixedfee").Element("id").Value
            ).Distinct
            If deletedPFFIDItems.Count > 0 Then
                For Each mFixedFeeItem As String In deletedPFFIDItems
                    ' When no parent matches the id, the deletions listed under it are skipped.
                    mFixedFee = mFixedFeeList.FindFixedFeeItem(New Guid(COMUtility.ValidatedId(mFixedFeeItem, False, False)))
                    fullDeletedFFItemsByFFID = From newItem As XElement In delFixedFeeItemsElementList.Where(Function(newItem) newItem.Element("parentfixedfee").Element("id").Value = mFixedFeeItem)
                                               Select newItem

                    If Not mFixedFee Is Nothing AndAlso Not fullDeletedFFItemsByFFID Is Nothing AndAlso fullDeletedFFItemsByFFID.Count > 0 Then
                        For Each item As XElement In fullDeletedFFItemsByFFID
                            mFixedFeeScheduleAdapter = Nothing
                            'Make sure the element having child elements only.
                            If item.HasElements Then
                                ' As in the branch above, GetSubItemId runs on the element before
                                ' its fixedfeeid child is read.
                                GetSubItemId(item, "FFI", "")
                                If Not item.Element("fixedfeeid") Is Nothing Then
                                    mFixedFeeScheduleAdapter = mFixedFee.FixedFeeScheldules.FindFixedFeeScheduleItem(New Guid(item.Element("fixedfeeid").Value))
                                    If Not mFixedFeeScheduleAdapter Is Nothing AndAlso ValidateFixedFeeItemForDelete(mFixedFeeScheduleAdapter) Then
                                        mFixedFee.FixedFeeScheldules.Remove(mFixedFeeScheduleAdapter)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End If
        'Move proration amount sum into parent system provides fixed fee. Handle in both update and create case
        If Not mFixedFeeList Is Nothing AndAlso mFixedFeeList.Count > 0 Then

            ' Every parent's billing amount becomes the sum of BillingAmount over its schedules
            ' not flagged IsDeleted. For example, 100, 250 and a deleted 50 give 350. Parents with
            ' no schedules keep their current amount.
            If (SumPFFBill) Then
                PFFBillingAmt = 0D
                For Each parentFFItem As Albezo.BusinessServices.Engagement.FixedFeeEntity In mFixedFeeList
                    If Not parentFFItem.FixedFeeScheldules Is Nothing AndAlso parentFFItem.FixedFeeScheldules.Count > 0 Then
                        PFFBillingAmt = (From item As BusinessServices.Engagement.FixedFeeScheduleEntity In parentFFItem.FixedFeeScheldules.Where(Function(item) Not item.IsDeleted) Select item.BillingAmount).Sum
                        parentFFItem.BillingAmount = PFFBillingAmt
                    End If
                Next
            End If

        End If

        'dispose variables to optimize performance
        delFixedFeeItemsElementList = Nothing
        ' Writes any warnings still held, such as DoNotInvoice notices. The delete list was
        ' cleared just above, so a later call does not process the same deletions again.
        mCPExSubMethod.WriteLogs(False)
        ' End execution tracing
        mCPExSubMethod = Nothing
    End Sub

    ''' <summary>
    ''' Remove a badly created or updated fixedfee item from a fixedfee object
    ''' </summary>
    ''' <param name="fixedFeeItem">current FixedFee item attempting to be removed from a fixedfee object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateFixedFeeItemForDelete(ByRef fixedFeeItem As BusinessServices.Engagement.FixedFeeScheduleEntity) As Boolean
        ' All three checks run, so each failure logs its own error: a schedule with any RevRec
        ' value, one marked Billed, or one whose FixedFeeID is reported as Found by
        ' CheckFixedFeeItemIsUsed. The method returns True only when none of these apply.
        Dim mCPExSubMethod As ApiException = mCPEx.Clone()
        Dim fixedFeeItemValidation As Boolean = True

        ' Begin execution tracing
        mCPExSubMethod.SetSource(New StackFrame)

        ' Check Revrec
        If fixedFeeItem.RevRec.HasValue Then
            mCPExSubMethod.SetError(-287, "[RevRec]", False, "")
            fixedFeeItemValidation = False
        End If

        ' Check Billed
        If fixedFeeItem.Billed Then
            mCPExSubMethod.SetError(-286, "[Billed]", False, "")
            fixedFeeItemValidation = False
        End If

        ' Check Tasks
        If BusinessServices.Engagement.CheckCommand.CheckFixedFeeItemIsUsed(fixedFeeItem.FixedFeeID).Found Then
            mCPExSubMethod.SetError(-288, "[checkTask]", False, "")
            fixedFeeItemValidation = False
        End If

        ' Write logs to JSON object
        mCPExSubMethod.WriteLogs(False)

        ' End execution tracing
        mCPExSubMethod = Nothing

        ' Callers remove the schedule only when this returns True.
        Return fixedFeeItemValidation
    End Function
    ''' <summary>
    ''' Walks the list from the last index to the first, so RemoveAt never shifts an index still to
    ''' be visited; a count of 3 visits 2, 1, 0. With an empty keep list, every deletable schedule
    ''' is removed; otherwise only those whose FixedFeeID is absent from it.
    ''' </summary>
    Private Sub RemoveFixedFeeItems(ByVal EntityList As Csla.Core.MobileList(Of System.Guid), ByRef mList As Albezo.BusinessServices.Engagement.FixedFeeScheduleEntityList)
        Dim i As Int16 = 0
        i = mList.Count

        While i >= 1
            If EntityList.Count > 0 Then
                If Not EntityList.Contains(mList(i - 1).FixedFeeID) Then
                    If ValidateFixedFeeItemForDelete(mList(i - 1)) Then
                        mList.RemoveAt(i - 1)
                    End If
                End If
            Else
                If ValidateFixedFeeItemForDelete(mList(i - 1)) Then
                    mList.RemoveAt(i - 1)
                End If
            End If
            i -= 1
        End While
    End Sub

    ''' <summary>
    ''' Checks run in order: the validateFFItem error code first, then a metadata check for new
    ''' items (empty FixedFeeId), then for existing items a comparison against the matching item in
    ''' objOriginal. In Finally, errors are copied into mCPEx so they survive after the local clone
    ''' is released.
    ''' </summary>
    Private Function ValidateFixedFeeItem(ByRef mFixedFeeItem As ApiEngFixedFeeItem) As Boolean
        'Purpose of checks to determine the valid state of the item to be saved.
        Dim i As Int16

        Dim fixedfeeValidation As Boolean = True

        Dim cpMetadata As Albezo.CommonServices.DataTypes.CPLogs = Nothing
        Dim iErrCode As Integer = 0
        Dim objOriginalFFitem As ApiEngFixedFeeItem = Nothing
        Dim orgFixedFeeID As String = String.Empty

        Dim mCPExSubMethod As ApiException = mCPEx.Clone()
        'function used to create the stack frame of the call and attach it to the exception
        Dim objStack As New StackFrame
        ' Begin execution tracing
        mCPExSubMethod.SetSource(objStack)
        objStack = Nothing

        Try
            ' A non-zero return is used directly as the error code.
            iErrCode = mFixedFeeItem.validateFFItem(mFixedFeeItem)
            If iErrCode <> 0 Then
                mCPExSubMethod.SetError(iErrCode, "Validation failed for fixedfee item", False, "")
                fixedfeeValidation = False
            ElseIf mFixedFeeItem.FixedFeeId.Length = 0 Then
                If mFixedFeeItem.BypassMetadataCheck <> Base.UIBase.CPMetadataCheck.BypassAll Then
                    ' For new items there is no original, so Nothing is passed as the comparison
                    ' item.
                    cpMetadata = mFixedFeeItem.validateMetadata(mFixedFeeItem, Nothing)
                    If cpMetadata.Count > 0 Then
                        ' Each metadata log is added, then one -89 error with the count is set;
                        ' for example, 3 logs give "3 items failed.".
                        For i = 0 To CShort(cpMetadata.Count - 1)
                            mCPExSubMethod.AddLog(cpMetadata.Item(i))
                        Next
                        mCPExSubMethod.SetError(-89, cpMetadata.Count & " items failed.", False, "")
                        fixedfeeValidation = False
                    End If
                End If

            ElseIf Not objOriginal Is Nothing AndAlso Not objOriginal.EngFixedFeeItems Is Nothing AndAlso objOriginal.EngFixedFeeItems.Count > 0 Then
                orgFixedFeeID = mFixedFeeItem.FixedFeeId
                objOriginalFFitem = objOriginal.EngFixedFeeItems.Find(Function(x) x.FixedFeeId = orgFixedFeeID)

                ' Compares every member except CPException. Identical items pass without further
                ' checks, and any differences are collected in diffDetected.
                Dim objComparer = New ObjectsComparer.Comparer(Of ApiEngFixedFeeItem)()
                objComparer.IgnoreMember("CPException")
                Dim diffDetected As IEnumerable(Of ObjectsComparer.Difference) = New List(Of ObjectsComparer.Difference)
                If objComparer.Compare(mFixedFeeItem, objOriginalFFitem, diffDetected) Then
                    fixedfeeValidation = True
                    ' billed, so error check that everything matches
                ElseIf objOriginalFFitem.Billed Then
                    ' A billed original allows no changes at all, and the error lists each
                    ' difference found.
                    mCPExSubMethod.SetError(-351, "[FixedFeeId]: " & mFixedFeeItem.FixedFeeId & "Differences between passed in object and database record:" & String.Join(Environment.NewLine, diffDetected), False, "")
                    fixedfeeValidation = False
                    'not billed, so we can allow updates
                ElseIf mFixedFeeItem.BypassMetadataCheck <> Base.UIBase.CPMetadataCheck.BypassAll Then
                    ' An unbilled original allows changes, subject to metadata validation against
                    ' the original values.
                    cpMetadata = mFixedFeeItem.validateMetadata(mFixedFeeItem, objOriginalFFitem)
                    If cpMetadata.Count > 0 Then
                        For i = 0 To CShort(cpMetadata.Count - 1)
                            mCPExSubMethod.AddLog(cpMetadata.Item(i))
                        Next
                        mCPExSubMethod.SetError(-89, cpMetadata.Count & " items failed.", False, "")
                        fixedfeeValidation = False
                    End If
                End If
            End If
        Catch e As Exception
            ' Any exception makes the item fail without a specific error being set here.
            fixedfeeValidation = False
        Finally
            ' Copy the errors into the main exception and write logs to JSON object
            mCPEx.CopyError(mCPExSubMethod, False)
            mCPExSubMethod.WriteLogs(False)
            ' End execution tracing
            mCPExSubMethod = Nothing
        End Try

        Return fixedfeeValidation
    End Function
#End Region

End Class
