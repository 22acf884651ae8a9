' Applies incoming split-bill overrides to an engagement's fixed fees and products, adding,
' updating and removing override entities in the lists found under each parent item. Each Populate
' method first groups the supplied overrides by parent id. It fills new or matching override
' entities and registers each new one as a split billing rule through AddSplitBillingRule. On an
' update it then prunes overrides in one of two ways, chosen by _bUpdateFromXML: removing the
' explicit delete elements held in the del…ElementList fields, or, through the Remove… helpers,
' dropping every override whose split engagement id was not seen in this call. The del…ElementList
' fields are cleared at the end of each Populate call.
Imports Albezo.CommonServices.BO
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.Localization
Imports Albezo.Base.BusinessBase

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "Properties"

#End Region

    ''' <summary>
    ''' Works per distinct fixed fee id: it finds the fixed fee entity and its override list, then
    ''' creates or updates one override entity per supplied override. When no overrides are supplied
    ''' at all, the method only applies the XML delete elements.
    ''' </summary>
    Private Sub PopulateFixedFeeSplitBillings(ByRef mFixedFeeList As Engagement.FixedFeeEntityList, ByRef mSplitBillingRuleEntityList As Engagement.SplitBillingRuleEntityList)
        Dim mFixedFee As Engagement.FixedFeeEntity = Nothing
        Dim mSplitBill As Engagement.FixedFeeSplitBillOverrideEntity
        Dim mList As Engagement.FixedFeeSplitBillOverrideEntityList = Nothing
        Dim mSBFList As Engagement.FixedFeeSplitBillOverrideEntityList = Nothing
        Dim sCmpCode, sCmpInPer As String
        Dim bAmtInput As Boolean = False
        sCmpCode = String.Empty
        sCmpInPer = String.Empty
        Dim lstFFSplitBill As List(Of ApiEngFixedFeeSplitBillOverride)
        Dim lstUniqueFFSplitIds As IEnumerable(Of String)
        Dim lstUniqueFFIds As IEnumerable(Of String)
        Dim sNewGuid As String = String.Empty
        Dim lstFFsplitBillID As New Csla.Core.MobileList(Of Guid)
        Dim delFFSplitBillElement As IEnumerable(Of XElement)
        Dim _newAdd As Boolean = False

        ' A clone of the shared mCPEx logger is tagged with this method's stack frame and written
        ' out at the end. There is no Try/Finally, so an exception raised below skips the
        ' WriteLogs call.
        Dim oStackFrame As New StackFrame()
        Dim mCPExClone As ApiException = Nothing
        mCPExClone = mCPEx.Clone()
        mCPExClone.SetSource(oStackFrame)
        oStackFrame = Nothing

        ' Any supplied override routes to the add/update path; the Else branch at the bottom
        ' handles a pure-delete request.
        If Not EngFFSplitBillOverrides Is Nothing AndAlso EngFFSplitBillOverrides.Count > 0 Then
            bUpdateEng = True
            ' Distinct runs on the raw ids, so two spellings of one id, differing only in case,
            ' give two groups.
            lstUniqueFFSplitIds = EngFFSplitBillOverrides.Select(Function(newItem) newItem.EngagementFixedFee.Id).Distinct
            '
            ' loop through Engagement Fixed Fee Split Bill Overrides list for each unique Fixed Fee reference
            If lstUniqueFFSplitIds.Count > 0 Then
                For Each sUniqueFFId In lstUniqueFFSplitIds
                    ' The id is normalized and lower-cased here, and the FindAll below is an exact
                    ' string comparison against this normalized form.
                    sUniqueFFId = COMUtility.ValidatedId(sUniqueFFId, False, False).ToLower
                    '
                    ' select all Engagement Fixed Fee Split Bill Overrides for current Fixed Fee reference
                    lstFFSplitBill = EngFFSplitBillOverrides.FindAll(Function(x As ApiEngFixedFeeSplitBillOverride) x.EngagementFixedFee.Id = sUniqueFFId).ToList
                    If Not (lstFFSplitBill Is Nothing) AndAlso mFixedFeeList IsNot Nothing AndAlso mFixedFeeList.Count > 0 Then
                        '
                        ' locate the Engagement Fixed Fee split bill items entity list
                        mFixedFee = mFixedFeeList.FindFixedFeeItem(New Guid(COMUtility.ValidatedId(sUniqueFFId, False, False)))
                        ' The override list is looked up by the same fixed fee id. When it returns
                        ' Nothing, none of the supplied overrides for this fee are applied.
                        mList = mFixedFeeList.FindFixedFeeSplitBillOverrideList(New Guid(sUniqueFFId))
                        If mList IsNot Nothing Then
                            '
                            ' process each Engagement Fixed Fee Split Bill
                            For Each sFFSplitBill As ApiEngFixedFeeSplitBillOverride In lstFFSplitBill
                                ' Reset per item so a failed lookup below cannot reuse the
                                ' previous item's entity.
                                mSplitBill = Nothing
                                sCmpCode = sFFSplitBill.Customer.Id.ToString
                                ' An empty SplitEngagementId marks a new override. It gets a
                                ' freshly generated split engagement id and is stamped with the
                                ' acting person as creator. A non-empty id means an existing
                                ' override, found by fixed fee id plus customer id.
                                If sFFSplitBill.SplitEngagementId Is Nothing OrElse sFFSplitBill.SplitEngagementId.Length = 0 Then
                                    sNewGuid = Guid.NewGuid.ToString
                                    mSplitBill = mList.NewItem
                                    mSplitBill.SplitEngagementId = New Guid(sNewGuid)
                                    If Not String.IsNullOrEmpty(sFFSplitBill.Customer.Id) Then
                                        mSplitBill.CustomerId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(sFFSplitBill.Customer.Id))
                                    End If
                                    If Not String.IsNullOrEmpty(sFFSplitBill.MainContact.Id) Then
                                        mSplitBill.MainContactId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(sFFSplitBill.MainContact.Id))
                                    End If
                                    ' _UpdatedBy.ActionPerson.Id must hold a valid Guid string, or
                                    ' the Guid constructor throws while creating the item.
                                    mSplitBill.CreatedBy = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(_UpdatedBy.ActionPerson.Id))
                                    _newAdd = True
                                Else
                                    ' The lookup key is fixed fee id and customer id, not the
                                    ' split engagement id. If no override for that customer
                                    ' exists, mSplitBill stays Nothing and this input item is
                                    ' skipped silently.
                                    mSplitBill = mList.FindSplitBillOverride(New Guid(sUniqueFFId), New Guid(sCmpCode))
                                    If Not mSplitBill Is Nothing Then
                                        mSplitBill.SplitEngagementId = New Guid(sFFSplitBill.SplitEngagementId)
                                    End If
                                End If

                                If Not mSplitBill Is Nothing Then
                                    mSplitBill.ExternalClient = True
                                    ' The parent fixed fee is flagged as well, not only the
                                    ' override.
                                    mFixedFee.ExternalClient = True
                                    mSplitBill.SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.CheckAll)
                                    If Not String.IsNullOrEmpty(sFFSplitBill.EngagementFixedFee.Id) Then
                                        mSplitBill.EngagementFixedFeeId = New Guid(sFFSplitBill.EngagementFixedFee.Id)
                                    End If
                                    ' For a new item the input id is empty, so the generated Guid
                                    ' set above is kept. For an existing item the id is reassigned
                                    ' with the same value.
                                    If Not String.IsNullOrEmpty(sFFSplitBill.SplitEngagementId) Then
                                        mSplitBill.SplitEngagementId = New Guid(sFFSplitBill.SplitEngagementId)
                                    End If

                                    ' Decimal.MinValue in Percentage is treated as "not supplied".
                                    ' Note that the Amount copy in the amount branch is also gated
                                    ' on Percentage, not on Amount.
                                    bAmtInput = sFFSplitBill.SplitByAmount
                                    mSplitBill.SplitByAmount = bAmtInput
                                    If bAmtInput Then
                                        If sFFSplitBill.Percentage <> Decimal.MinValue Then
                                            mSplitBill.Amount = sFFSplitBill.Amount
                                        End If
                                        mSplitBill.Percentage = 0
                                    Else
                                        If sFFSplitBill.Percentage <> Decimal.MinValue Then
                                            mSplitBill.Percentage = sFFSplitBill.Percentage
                                        End If
                                        mSplitBill.Amount = 0
                                    End If
                                    ' Runs after the mode branch, so a supplied percentage always
                                    ' wins. For example, SplitByAmount True, Amount 500,
                                    ' Percentage 25 ends with Amount 500 and Percentage 25, not 0.
                                    ' With Percentage at MinValue, Amount is not copied and
                                    ' Percentage stays 0.
                                    If sFFSplitBill.Percentage <> Decimal.MinValue Then
                                        mSplitBill.Percentage = sFFSplitBill.Percentage
                                    End If
                                    '
                                    ' Add parent Fixed Fee (Split Bill Rule) split bill in order to mark it as bill on originating engagement.
                                    If _newAdd Then
                                        ' Only newly created overrides are registered as rules.
                                        ' The fixed fee override goes in the second argument and
                                        ' the product slot is Nothing.
                                        AddSplitBillingRule(mSplitBillingRuleEntityList, mSplitBill, Nothing)
                                        _newAdd = False
                                    End If
                                    ' Only in the non-XML path, every override touched here is
                                    ' recorded by split engagement id. RemoveFFSplitBillings later
                                    ' keeps exactly these ids.
                                    If Not _bUpdateFromXML Then lstFFsplitBillID.Add(New Guid(COMUtility.ValidatedId(mSplitBill.SplitEngagementId.ToString, False, False)))
                                End If
                            Next
                        End If
                    End If
                    ' remove any remaining Fixed Fee split bill items if not provided
                    If Not mFixedFee Is Nothing AndAlso mAction = CPObjectAction.Update Then
                        ' XML updates delete only what is explicitly listed in
                        ' delFFSplitBillElementList. Other updates replace the set, removing any
                        ' override for this fee that was not in the input.
                        If _bUpdateFromXML Then
                            If Not (Me.delFFSplitBillElementList Is Nothing) AndAlso Me.delFFSplitBillElementList.Count > 0 AndAlso _bUpdateFromXML Then
                                ' Delete elements are matched to the current fee by comparing
                                ' their normalized, lower-cased fixed fee id with sUniqueFFId.
                                delFFSplitBillElement = Me.delFFSplitBillElementList.Where(Function(x As XElement) COMUtility.ValidatedId(x.Element("engagementfixedfee").Element("id").Value, False, False).ToLower = sUniqueFFId).Select(Function(newItem) newItem)
                                If Not (delFFSplitBillElement Is Nothing) AndAlso delFFSplitBillElement.Count > 0 Then
                                    For Each delFFSplitBill As XElement In delFFSplitBillElement
                                        mSplitBill = Nothing
                                        If delFFSplitBill.HasElements Then
                                            ' GetSubItemId is called with the "SBF" tag and
                                            ' sEngagementIdForSBF before the override is looked
                                            ' up.
                                            Call GetSubItemId(delFFSplitBill, "SBF", sEngagementIdForSBF)
                                            ' The delete element must contain
                                            ' engagementfixedfee/id and customer/id children. The
                                            ' plain And evaluates both Value checks.
                                            If delFFSplitBill.Element("engagementfixedfee").Element("id").Value IsNot Nothing And _
                                            delFFSplitBill.Element("customer").Element("id").Value IsNot Nothing Then
                                                ' The same fixed fee plus customer key used for
                                                ' updates identifies the override to delete.
                                                ' Elements with no matching override are ignored.
                                                mSplitBill = mList.FindSplitBillOverride(New Guid(delFFSplitBill.Element("engagementfixedfee").Element("id").Value), New Guid(delFFSplitBill.Element("customer").Element("id").Value))
                                            End If

                                            If Not (mSplitBill Is Nothing) Then
                                                mList.Remove(mSplitBill)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            If Not mList Is Nothing Then
                                ' Prunes this fee's override list against the ids recorded above
                                ' for this fee.
                                RemoveFFSplitBillings(lstFFsplitBillID, mList)
                            End If
                            ' Cleared per fee, so the ids kept for one fixed fee do not carry over
                            ' to the next fee's pruning.
                            lstFFsplitBillID.Clear()
                        End If
                    End If
                Next
            End If

        Else
            ' With no overrides supplied, deletions happen only for an XML update that carries
            ' delete elements.
            If Not (Me.delFFSplitBillElementList Is Nothing) AndAlso Me.delFFSplitBillElementList.Count > 0 AndAlso _bUpdateFromXML Then
                bUpdateEng = True
                ' Groups delete elements by their raw fixed fee id value.
                lstUniqueFFIds = Me.delFFSplitBillElementList.Select(Function(newItem) newItem.Element("engagementfixedfee").Element("id").Value).Distinct
                If lstUniqueFFIds.Count > 0 Then
                    For Each sFFId As String In lstUniqueFFIds
                        ' The override list is looked up directly, without the check that the
                        ' fixed fee list is non-empty used in the add/update path.
                        mSBFList = mFixedFeeList.FindFixedFeeSplitBillOverrideList(New Guid(sFFId))
                        ' Elements are selected when their normalized, lower-cased id equals the
                        ' raw group value, so a group only matches if its raw id is already in
                        ' that form.
                        delFFSplitBillElement = Me.delFFSplitBillElementList.Where(Function(x As XElement) COMUtility.ValidatedId(x.Element("engagementfixedfee").Element("id").Value, False, False).ToLower = sFFId).Select(Function(newItem) newItem)
                        If Not (delFFSplitBillElement Is Nothing) AndAlso delFFSplitBillElement.Count > 0 Then
                            For Each delFFSplitBill As XElement In delFFSplitBillElement
                                mSplitBill = Nothing
                                If delFFSplitBill.HasElements Then
                                    Call GetSubItemId(delFFSplitBill, "SBF", sEngagementIdForSBF)
                                    If delFFSplitBill.Element("engagementfixedfee").Element("id").Value IsNot Nothing And _
                                    delFFSplitBill.Element("customer").Element("id").Value IsNot Nothing Then
                                        mSplitBill = mSBFList.FindSplitBillOverride(New Guid(delFFSplitBill.Element("engagementfixedfee").Element("id").Value), New Guid(delFFSplitBill.Element("customer").Element("id").Value))
                                    End If

                                    If Not (mSplitBill Is Nothing) Then
                                        mSBFList.Remove(mSplitBill)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If
        ' Cleared so the same delete elements are not applied again on a later call.
        Me.delFFSplitBillElementList = Nothing
        mCPExClone.WriteLogs(False)
        mCPExClone = Nothing

    End Sub
    ''' <summary>
    ''' Keeps in mList only the overrides whose SplitEngagementId appears in EntityList. An empty
    ''' EntityList removes every item.
    ''' </summary>
    Private Sub RemoveFFSplitBillings(ByVal EntityList As Csla.Core.MobileList(Of Guid), ByRef mList As Engagement.FixedFeeSplitBillOverrideEntityList)
        Dim iCTR As Int16 = 0
        iCTR = mList.Count

        ' Walks from the last index down, so RemoveAt never shifts an item that has not been
        ' visited yet. For example, ids A, B, C with EntityList {A, C}: index 2 keeps C, index 1
        ' removes B, index 0 keeps A, leaving A and C.
        While iCTR >= 1
            If EntityList.Count > 0 Then
                If Not EntityList.Contains(mList.Item(iCTR - 1).SplitEngagementId) Then
                    mList.RemoveAt(iCTR - 1)
                End If
            Else
                ' No ids were recorded, meaning no supplied override survived processing for this
                ' parent, so the whole list is emptied.
                mList.RemoveAt(iCTR - 1)
            End If
            iCTR -= 1
        End While
    End Sub

    ''' <summary>
    ''' Mirrors PopulateFixedFeeSplitBillings for engagement products: it groups supplied overrides
    ''' by product id, creates or updates override entities, registers new ones as rules, and prunes
    ''' on update.
    ''' </summary>
    Private Sub PopulateProductSplitBillings(ByRef mProductList As Engagement.ProductEntityList, ByRef mSplitBillingRuleEntityList As Engagement.SplitBillingRuleEntityList)
        Dim mProduct As Engagement.ProductEntity = Nothing
        Dim mSplitBill As Engagement.ProductSplitBillOverrideEntity
        Dim mList As Engagement.ProductSplitBillOverrideEntityList = Nothing
        Dim mSBPList As Engagement.ProductSplitBillOverrideEntityList = Nothing
        Dim sCmpCode As String
        Dim bAmtInput As Boolean = False
        sCmpCode = String.Empty
        Dim lstSPSplitBill As List(Of ApiEngProductSplitBillOverride)
        Dim lstUniquePRSplitIds As IEnumerable(Of String)
        Dim lstUniquePRIds As IEnumerable(Of String)
        Dim sNewGuid As String = String.Empty
        Dim lstSPsplitBillID As New Csla.Core.MobileList(Of Guid)
        Dim delProSplitBillElement As IEnumerable(Of XElement)
        Dim _newAdd As Boolean = False

        ' Same per-method logger clone as the fixed fee path; it is written only on normal
        ' completion.
        Dim oStackFrame As New StackFrame()
        Dim mCPExClone As ApiException = Nothing
        mCPExClone = mCPEx.Clone()
        mCPExClone.SetSource(oStackFrame)
        oStackFrame = Nothing

        If Not EngProductSplitBillOverrides Is Nothing AndAlso EngProductSplitBillOverrides.Count > 0 Then
            bUpdateEng = True
            ' Distinct runs on raw product ids; normalization happens per group below.
            lstUniquePRSplitIds = EngProductSplitBillOverrides.Select(Function(newItem) newItem.EngagementProduct.Id).Distinct
            '
            ' loop through Engagement Product Split Bill Overrides list for each unique product reference
            If lstUniquePRSplitIds.Count > 0 Then
                For Each sUniquePRId In lstUniquePRSplitIds
                    ' Normalized and lower-cased, and the FindAll below compares
                    ' EngagementProduct.Id to this value as an exact string.
                    sUniquePRId = COMUtility.ValidatedId(sUniquePRId, False, False).ToLower
                    '
                    ' select all Engagement Product Split Bill Overrides for current Product reference
                    lstSPSplitBill = EngProductSplitBillOverrides.FindAll(Function(x As ApiEngProductSplitBillOverride) x.EngagementProduct.Id = sUniquePRId).ToList
                    If Not (lstSPSplitBill Is Nothing) AndAlso mProductList IsNot Nothing AndAlso mProductList.Count > 0 Then
                        '
                        ' locate the Engagement Product split bill items entity list
                        mProduct = mProductList.FindProductItem(New Guid(sUniquePRId))
                        ' When no override list exists for the product, the supplied overrides for
                        ' it are not applied.
                        mList = mProductList.FindProductSplitBillOverrideList(New Guid(COMUtility.ValidatedId(sUniquePRId, False, False)))
                        If mList IsNot Nothing Then
                            '
                            ' process each Engagement Product Split Bill
                            For Each sProductSplitBill As ApiEngProductSplitBillOverride In lstSPSplitBill
                                mSplitBill = Nothing
                                sCmpCode = sProductSplitBill.Customer.Id.ToString
                                ' An empty SplitEngagementId creates a new override with a
                                ' generated split engagement id and the acting person as creator.
                                ' Otherwise the existing override is located by product id plus
                                ' customer id.
                                If sProductSplitBill.SplitEngagementId Is Nothing OrElse sProductSplitBill.SplitEngagementId.Length = 0 Then
                                    sNewGuid = Guid.NewGuid.ToString
                                    mSplitBill = mList.NewItem
                                    mSplitBill.SplitEngagementId = New Guid(sNewGuid)
                                    If Not String.IsNullOrEmpty(sProductSplitBill.Customer.Id) Then
                                        mSplitBill.CustomerId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(sProductSplitBill.Customer.Id))
                                    End If
                                    If Not String.IsNullOrEmpty(sProductSplitBill.MainContact.Id) Then
                                        mSplitBill.MainContactId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(sProductSplitBill.MainContact.Id))
                                    End If
                                    mSplitBill.CreatedBy = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(_UpdatedBy.ActionPerson.Id))
                                    _newAdd = True
                                Else
                                    ' An unmatched customer leaves mSplitBill Nothing, and the
                                    ' input item is skipped.
                                    mSplitBill = mList.FindSplitBillOverride(New Guid(sUniquePRId), New Guid(sCmpCode))
                                    If Not mSplitBill Is Nothing Then
                                        mSplitBill.SplitEngagementId = New Guid(sProductSplitBill.SplitEngagementId)
                                    End If
                                End If

                                ' Unlike the fixed fee path, SplitEngagementId is not reassigned
                                ' here, so a new item keeps its generated id.
                                If Not mSplitBill Is Nothing Then
                                    mSplitBill.ExternalClient = True
                                    mProduct.ExternalClient = True
                                    mSplitBill.SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.CheckAll)
                                    If Not String.IsNullOrEmpty(sProductSplitBill.EngagementProduct.Id) Then
                                        mSplitBill.EngagementProductID = New Guid(sProductSplitBill.EngagementProduct.Id)
                                    End If

                                    ' Same rules as for fixed fees: Decimal.MinValue in Percentage
                                    ' means "not supplied" and also gates the Amount copy, and the
                                    ' Percentage assignment after the branch overrides the zero
                                    ' set in amount mode.
                                    bAmtInput = sProductSplitBill.SplitByAmount
                                    mSplitBill.SplitByAmount = bAmtInput
                                    If bAmtInput Then
                                        If sProductSplitBill.Percentage <> Decimal.MinValue Then
                                            mSplitBill.Amount = sProductSplitBill.Amount
                                        End If
                                        mSplitBill.Percentage = 0
                                    Else
                                        If sProductSplitBill.Percentage <> Decimal.MinValue Then
                                            mSplitBill.Percentage = sProductSplitBill.Percentage
                                        End If
                                        mSplitBill.Amount = 0
                                    End If
                                    If sProductSplitBill.Percentage <> Decimal.MinValue Then
                                        mSplitBill.Percentage = sProductSplitBill.Percentage
                                    End If
                                    '
                                    ' Add parent Product (Split Bill Rule) split bill in order to mark it as bill on originating engagement.
                                    If _newAdd Then
                                        ' The product override goes in the third argument of
                                        ' AddSplitBillingRule, with the fixed fee slot Nothing.
                                        AddSplitBillingRule(mSplitBillingRuleEntityList, Nothing, mSplitBill)
                                        _newAdd = False
                                    End If
                                    ' Records the split engagement ids kept for the current
                                    ' product, used only by the non-XML pruning below.
                                    If Not _bUpdateFromXML Then lstSPsplitBillID.Add(New Guid(COMUtility.ValidatedId(mSplitBill.SplitEngagementId.ToString, False, False)))
                                End If
                            Next
                        End If
                    End If
                    ' remove any remaining any split bill item list if not provided
                    If Not mProduct Is Nothing AndAlso mAction = CPObjectAction.Update Then
                        ' XML updates remove only the listed delete elements. Other updates drop
                        ' any override for this product that was not supplied.
                        If _bUpdateFromXML Then
                            If Not (Me.delProSplitBillElementList Is Nothing) AndAlso Me.delProSplitBillElementList.Count > 0 AndAlso _bUpdateFromXML Then
                                delProSplitBillElement = Me.delProSplitBillElementList.Where(Function(x As XElement) COMUtility.ValidatedId(x.Element("engagementproduct").Element("id").Value, False, False).ToLower = sUniquePRId).Select(Function(newItem) newItem)
                                If Not (delProSplitBillElement Is Nothing) AndAlso delProSplitBillElement.Count > 0 Then
                                    For Each delProSplitBill As XElement In delProSplitBillElement
                                        mSplitBill = Nothing
                                        If delProSplitBill.HasElements Then
                                            ' GetSubItemId is called with the "SBP" tag and
                                            ' sEngagementIdForSBP, then the override is found by
                                            ' product id plus customer id and removed.
                                            Call GetSubItemId(delProSplitBill, "SBP", sEngagementIdForSBP)
                                            If delProSplitBill.Element("engagementproduct").Element("id").Value IsNot Nothing And _
                                            delProSplitBill.Element("customer").Element("id").Value IsNot Nothing Then
                                                mSplitBill = mList.FindSplitBillOverride(New Guid(delProSplitBill.Element("engagementproduct").Element("id").Value), New Guid(delProSplitBill.Element("customer").Element("id").Value))
                                            End If

                                            If Not (mSplitBill Is Nothing) Then
                                                mList.Remove(mSplitBill)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            ' Prunes this product's override list, then clears the recorded ids so
                            ' the next product starts empty.
                            If Not mList Is Nothing Then
                                RemoveProSplitBillings(lstSPsplitBillID, mList)
                            End If
                            lstSPsplitBillID.Clear()
                        End If
                    End If
                Next
            End If

        Else
            ' Pure-delete path for products, taken only for an XML update that carries delete
            ' elements.
            If Not (Me.delProSplitBillElementList Is Nothing) AndAlso Me.delProSplitBillElementList.Count > 0 AndAlso _bUpdateFromXML Then
                bUpdateEng = True
                ' Groups delete elements by their raw product id. Each group is matched below
                ' against normalized, lower-cased element ids.
                lstUniquePRIds = Me.delProSplitBillElementList.Select(Function(newItem) newItem.Element("engagementproduct").Element("id").Value).Distinct
                If lstUniquePRIds.Count > 0 Then
                    For Each sProId As String In lstUniquePRIds
                        ' The lookup uses the raw product id from the delete element.
                        mSBPList = mProductList.FindProductSplitBillOverrideList(New Guid(sProId))
                        delProSplitBillElement = Me.delProSplitBillElementList.Where(Function(x As XElement) COMUtility.ValidatedId(x.Element("engagementproduct").Element("id").Value, False, False).ToLower = sProId).Select(Function(newItem) newItem)
                        If Not (delProSplitBillElement Is Nothing) AndAlso delProSplitBillElement.Count > 0 Then
                            For Each delProSplitBill As XElement In delProSplitBillElement
                                mSplitBill = Nothing
                                If delProSplitBill.HasElements Then
                                    Call GetSubItemId(delProSplitBill, "SBP", sEngagementIdForSBP)
                                    If delProSplitBill.Element("engagementproduct").Element("id").Value IsNot Nothing And _
                                    delProSplitBill.Element("customer").Element("id").Value IsNot Nothing Then
                                        mSplitBill = mSBPList.FindSplitBillOverride(New Guid(delProSplitBill.Element("engagementproduct").Element("id").Value), New Guid(delProSplitBill.Element("customer").Element("id").Value))
                                    End If

                                    If Not (mSplitBill Is Nothing) Then
                                        mSBPList.Remove(mSplitBill)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If
        ' Cleared so the product delete elements are consumed once per call.
        Me.delProSplitBillElementList = Nothing
        mCPExClone.WriteLogs(False)
        mCPExClone = Nothing
    End Sub
    ''' <summary>
    ''' Product counterpart of RemoveFFSplitBillings: it keeps only overrides whose
    ''' SplitEngagementId is in EntityList and empties the list when EntityList is empty.
    ''' </summary>
    Private Sub RemoveProSplitBillings(ByVal EntityList As Csla.Core.MobileList(Of Guid), ByRef mList As Engagement.ProductSplitBillOverrideEntityList)
        Dim iCTR As Int16 = 0
        iCTR = mList.Count

        ' Iterates backwards so each RemoveAt leaves the remaining lower indexes valid.
        While iCTR >= 1
            If EntityList.Count > 0 Then
                If Not EntityList.Contains(mList.Item(iCTR - 1).SplitEngagementId) Then
                    mList.RemoveAt(iCTR - 1)
                End If
            Else
                mList.RemoveAt(iCTR - 1)
            End If
            iCTR -= 1
        End While
    End Sub

End Class
