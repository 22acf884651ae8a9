' Applies a caller's lists of opportunity fixed fees and products to working records of the
' opportunity, one entity per list item, and chooses insert, partial update or delete from each
' item's Action. Both methods follow the same path. First they seed working rows for the
' opportunity and billing office through a list-level call. Next they report ids that occur more
' than once, or that an Add reuses from a record already on mOpportunity. Then they build or fetch
' an entity per item and save it when its validation rules pass. Errors and warnings gather in a
' clone of the shared mCPEx, which is copied back and logged at the end.
Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements Base.BusinessBase.IOpportunityBase
#Region " contructor "
    ''' <summary>
    ''' Works on OppFixedFees; bFPChanged is used only by the seeding call, and mOpportunity
    ''' supplies the existing FixedFees for the duplicate check and receives the bSaveFixedFees
    ''' flag.
    ''' </summary>
    Private Sub PopulateFixedFees(ByRef mOpportunity As BusinessServices.Opportunity.OpportunityEntity, ByVal bFPChanged As Boolean)
        Dim aOppFixedFee As BusinessServices.Opportunity.WrkFixedFeesEntity = Nothing
        Dim NewGUID As Guid
        Dim FFGUID As Guid
        Dim NewList As List(Of ApiOppFixedFee)
        Dim GroupedList As List(Of ApiOppFixedFee)
        Dim dups As New List(Of ApiOppFixedFee)
        Dim newFF As ApiOppFixedFee
        Dim sMsg As Text.StringBuilder = New Text.StringBuilder()
        ' Errors reach mCPEx only through CopyError at the end of the method, and that call runs
        ' even when OppFixedFees is empty and nothing else happens.
        Dim nEx As ApiException = mCPEx.Clone()
        nEx.SetSource(New StackFrame())
        If OppFixedFees.Count > 0 Then
            ' The billing office id is passed only when it is non-empty, not the empty GUID and
            ' accepted by IsValidId; in every other case Guid.Empty is sent instead. Seeding runs
            ' once, before any item is processed.
            If (FPBillingOffice.Id.Length > 0 AndAlso New Guid(FPBillingOffice.Id) <> Guid.Empty AndAlso COMUtility.IsValidId(FPBillingOffice.Id, False)) Then
                BusinessServices.Opportunity.WrkFFFiscalPeriodsEntityList.InsertTmpFixedFeeFromGrid(COMUtility.GetGUID(OpportunityId), COMUtility.GetGUID(FPBillingOffice.Id), COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged)
            Else
                BusinessServices.Opportunity.WrkFFFiscalPeriodsEntityList.InsertTmpFixedFeeFromGrid(COMUtility.GetGUID(OpportunityId), Guid.Empty, COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged)
            End If

            ' in case newley added FFs reference by OppFixedFeeID property, with value as a fixed fee id,, we need to 
            ' make sure we add the bridging fixed fees onto the list to handle warnings and errors with indexes
            NewList = (From ff As ApiOppFixedFee In OppFixedFees.ToList() Where Not String.IsNullOrEmpty(ff.OpportunityFixedFeeId) AndAlso ff.OpportunityFixedFeeId <> Guid.Empty.ToString() AndAlso ff.OpportunityFixedFeeId <> "{" & Guid.Empty.ToString() & "}" Select ff).ToList()
            For Each ff As ApiOppFixedFee In NewList
                dups.Add(ff)
                ' An Add whose id already names a fixed fee on mOpportunity gets a twin in dups,
                ' so that single item forms a group of two and is reported as a duplicate. Update
                ' and Remove items get no twin, so naming an existing record is allowed for them.
                If ff.Action = Base.BusinessBase.CPObjectAction.Add AndAlso Guid.TryParse(ff.OpportunityFixedFeeId, NewGUID) AndAlso mOpportunity.FixedFees.Where(Function(t) t.OpportunityFixedFeeId = NewGUID).Any() Then
                    ' just in case there are less or different fixed fee ids on the caller's list
                    newFF = New ApiOppFixedFee
                    newFF.OpportunityFixedFeeId = COMUtility.ValidatedId(NewGUID.ToString(), False, False)
                    dups.Add(newFF)
                End If
            Next
            ' Grouping compares the id strings as text. Example: an Add and an Update both
            ' carrying id X make a group of two, and X is reported once with -2811, however many
            ' times it appears.
            GroupedList = dups.GroupBy(Function(b) b.OpportunityFixedFeeId).Where(Function(c) c.Count() > 1).Select(Function(grp) New ApiOppFixedFee With {.OpportunityFixedFeeId = grp.Key}).ToList()
            For Each gff As ApiOppFixedFee In GroupedList
                ' Keys that do not parse as GUIDs raise no duplicate error here; an Add carrying
                ' such an id is reported as -7 further down.
                If Guid.TryParse(gff.OpportunityFixedFeeId, NewGUID) Then
                    nEx.SetError(-2811, "The OpportunityFixedFeeId cannot be duplicated: " & NewGUID.ToString(), True, "")
                End If
            Next

            ' Duplicate errors do not stop processing: each item still goes through its branch and
            ' the save step.
            For Each FF As ApiOppFixedFee In OppFixedFees


                If FF.Action = Base.BusinessBase.CPObjectAction.Add Then
                    ' A supplied id that parses becomes the key of the new working record, so the
                    ' caller chooses it. With no id, or the empty GUID, a fresh GUID is generated
                    ' instead.
                    If Not String.IsNullOrEmpty(FF.OpportunityFixedFeeId) AndAlso FF.OpportunityFixedFeeId <> Guid.Empty.ToString() AndAlso FF.OpportunityFixedFeeId <> "{" & Guid.Empty.ToString() & "}" Then
                        If (Guid.TryParse(FF.OpportunityFixedFeeId, NewGUID)) Then
                            FFGUID = NewGUID
                            GoTo ADD
                        Else
                            ' An unparseable id is recorded as error -7, yet the item still goes
                            ' on to be built and saved.
                            nEx.SetError(-7, String.Format("Invalid OpportunityFixedFeeId: {0} ", FF.OpportunityFixedFeeId), True, "")
                            GoTo ADD
                        End If
                    End If
                    FFGUID = Guid.NewGuid()
ADD:
                    ' The new record takes each field from the item in full, unlike the Update
                    ' branch, which changes only the supplied fields.
                    aOppFixedFee = BusinessServices.Opportunity.WrkFixedFeesEntity.NewWrkFixedFees(COMUtility.GetGUID(OpportunityId), FFGUID)
                    aOppFixedFee.ExternalClient = True
                    aOppFixedFee.SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.BypassAll)

                    aOppFixedFee.EditPastFiscal = True
                    aOppFixedFee.OpportunityId = mOpportunity.OpportunityId

                    aOppFixedFee.UserResourceId = COMUtility.GetGUID(mCPCon.LoginUser.UserId)
                    aOppFixedFee.FixedFeeAmount = FF.FixedFeeAmount
                    ' A FixedFeeDate of Date.MinValue counts as not supplied, so the new entity
                    ' keeps its own default date.
                    If FF.FixedFeeDate <> Date.MinValue Then aOppFixedFee.FixedFeeDate = FF.FixedFeeDate
                    If Not String.IsNullOrEmpty(FPBillingOffice.Id) Then
                        aOppFixedFee.FPBillingOfficeId = COMUtility.GetGUID(FPBillingOffice.Id)
                    End If
                    aOppFixedFee.Description = FF.Description
                    aOppFixedFee.Capital = FF.Capital
                    aOppFixedFee.Comments = FF.Comments
                    aOppFixedFee.ManualRecord = False
                    aOppFixedFee.UserAction = "I"
                    aOppFixedFee.DistributeEvenly = True
                ElseIf FF.Action = Base.BusinessBase.CPObjectAction.Update Then
                    ' Update is partial: a field changes only when supplied, that is a date other
                    ' than Date.MinValue, a non-empty Description or Comments, an amount above
                    ' zero, or Capital True. So Capital cannot be cleared and the amount cannot be
                    ' set to zero here. If no record is found, aOppFixedFee becomes Nothing and
                    ' nothing is saved for the item, with no error.
                    aOppFixedFee = BusinessServices.Opportunity.WrkFixedFeesEntity.GetWrkFixedFees(New Guid(COMUtility.ValidatedId(FF.OpportunityFixedFeeId, False, False)))

                    If Not aOppFixedFee Is Nothing Then
                        aOppFixedFee.ExternalClient = True
                    aOppFixedFee.SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.BypassAll)
                        aOppFixedFee.EditPastFiscal = True
                        ' DistributeEvenly is raised only when the date or amount really differs
                        ' from the stored value; otherwise the stored setting is kept. Example: a
                        ' stored amount of 1000 with 1000 sent leaves it alone, while 1200 sent
                        ' sets DistributeEvenly True and stores 1200.
                        If FF.FixedFeeDate <> Date.MinValue Then
                            If aOppFixedFee.FixedFeeDate <> FF.FixedFeeDate Then
                                aOppFixedFee.DistributeEvenly = True
                            End If
                            aOppFixedFee.FixedFeeDate = FF.FixedFeeDate
                        End If
                        If Not String.IsNullOrEmpty(FF.Description) Then aOppFixedFee.Description = FF.Description
                        If FF.FixedFeeAmount > 0 Then
                            If aOppFixedFee.FixedFeeAmount <> FF.FixedFeeAmount Then
                                aOppFixedFee.DistributeEvenly = True
                            End If
                            aOppFixedFee.FixedFeeAmount = FF.FixedFeeAmount
                        End If
                        If Not String.IsNullOrEmpty(FPBillingOffice.Id) Then
                            aOppFixedFee.FPBillingOfficeId = COMUtility.GetGUID(FPBillingOffice.Id)
                        End If
                        If FF.Capital = True Then aOppFixedFee.Capital = FF.Capital
                        If Not String.IsNullOrEmpty(FF.Comments) Then aOppFixedFee.Comments = FF.Comments
                        aOppFixedFee.UserAction = "U"
                        aOppFixedFee.ManualRecord = False
                        aOppFixedFee.UserResourceId = COMUtility.GetGUID(mCPCon.LoginUser.UserId)

                    End If
                ElseIf FF.Action = Base.BusinessBase.CPObjectAction.Remove Then
                    ' Remove only marks the record with D; the Save below applies it, provided
                    ' IsSavable holds.
                    aOppFixedFee = BusinessServices.Opportunity.WrkFixedFeesEntity.GetWrkFixedFees(New Guid(COMUtility.ValidatedId(FF.OpportunityFixedFeeId, False, False)))
                    If Not aOppFixedFee Is Nothing Then
                        mOpportunity.bSaveFixedFees = True
                        aOppFixedFee.UserAction = "D"
                    End If
                End If
                ' Savable entities are saved, and bSaveFixedFees is set on mOpportunity. Otherwise
                ' each broken rule's name and description goes into a warning on nEx instead of
                ' the entity being saved.
                If Not aOppFixedFee Is Nothing Then
                    If aOppFixedFee.IsSavable Then
                        mOpportunity.bSaveFixedFees = True
                        aOppFixedFee.Save()
                    Else
                        sMsg.AppendFormat("The opportunity fixed fee can not be added/updated.")
                        sMsg.AppendLine()
                        For Each aBroken As Csla.Rules.BrokenRule In aOppFixedFee.GetAllBrokenRules()
                            sMsg.AppendFormat("RuleName: {0} Description: {1}", aBroken.RuleName, aBroken.Description)
                            sMsg.AppendLine()
                        Next
                        nEx.SetWarnings(sMsg.ToString())
                    End If
                End If
            Next
        End If
        ' Errors and warnings gathered in nEx go back into the shared mCPEx before the logs are
        ' written.
        mCPEx.CopyError(nEx, False)
        nEx.WriteLogs(False)
    End Sub

    ''' <summary>
    ''' Same flow as PopulateFixedFees, applied to OppProducts against mOpportunity.Details.
    ''' Duplicates are reported with -2812 on OpportunityDetailId, and bSaveProducts is the flag set
    ''' on mOpportunity.
    ''' </summary>
    Private Sub PopulateProducts(ByRef mOpportunity As BusinessServices.Opportunity.OpportunityEntity, ByVal bFPChanged As Boolean)
        Dim aOppProd As BusinessServices.Opportunity.WrkDetailEntity = Nothing
        Dim NewGUID As Guid
        Dim ProdGUID As Guid
        Dim NewList As List(Of ApiOppProduct)
        Dim GroupedList As List(Of ApiOppProduct)
        Dim dups As New List(Of ApiOppProduct)
        Dim newP As ApiOppProduct
        Dim sMsg As Text.StringBuilder = New Text.StringBuilder()
        Dim nEx As ApiException = mCPEx.Clone()
        nEx.SetSource(New StackFrame())
        ' Declared once for the whole method, so the Update branch resets it for each record it
        ' finds.
        Dim bNeedRedistr As Boolean = False
        If OppProducts.Count > 0 Then
            If (FPBillingOffice.Id.Length > 0 AndAlso New Guid(FPBillingOffice.Id) <> Guid.Empty AndAlso COMUtility.IsValidId(FPBillingOffice.Id, False)) Then
                BusinessServices.Opportunity.WrkDetailFiscalPeriodEntityList.InsertTmpDetailsForGrid(COMUtility.GetGUID(OpportunityId), COMUtility.GetGUID(FPBillingOffice.Id), COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged)
            Else
                BusinessServices.Opportunity.WrkDetailFiscalPeriodEntityList.InsertTmpDetailsForGrid(COMUtility.GetGUID(OpportunityId), Guid.Empty, COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged)
            End If
            ' Items with no detail id, or with the empty GUID in plain or braced form, stay out of
            ' the duplicate check, just as for fixed fees.
            NewList = (From p As ApiOppProduct In OppProducts.ToList() Where Not String.IsNullOrEmpty(p.OpportunityDetailId) AndAlso p.OpportunityDetailId <> Guid.Empty.ToString() AndAlso p.OpportunityDetailId <> "{" & Guid.Empty.ToString() & "}" Select p).ToList()
            For Each p As ApiOppProduct In NewList
                dups.Add(p)
                ' An Add reusing a detail id already in mOpportunity.Details gets a twin, so it
                ' alone counts as a duplicate.
                If p.Action = Base.BusinessBase.CPObjectAction.Add AndAlso Guid.TryParse(p.OpportunityDetailId, NewGUID) AndAlso mOpportunity.Details.Where(Function(t) t.OpportunityDetailId = NewGUID).Any() Then
                    ' just in case there are less or different detail ids on the caller's list
                    newP = New ApiOppProduct
                    newP.OpportunityDetailId = COMUtility.ValidatedId(NewGUID.ToString(), False, False)
                    dups.Add(newP)
                End If
            Next
            ' Groups of two or more identical id strings are collapsed to one entry each, so every
            ' duplicated id is reported once.
            GroupedList = dups.GroupBy(Function(b) b.OpportunityDetailId).Where(Function(c) c.Count() > 1).Select(Function(grp) New ApiOppProduct With {.OpportunityDetailId = grp.Key}).ToList()
            For Each gp As ApiOppProduct In GroupedList
                If Guid.TryParse(gp.OpportunityDetailId, NewGUID) Then
                    nEx.SetError(-2812, "The OpportunityDetailId cannot be duplicated: " & NewGUID.ToString(), True, "")
                End If
            Next
            For Each p As ApiOppProduct In OppProducts
                If p.Action = Base.BusinessBase.CPObjectAction.Add Then
                    If Not String.IsNullOrEmpty(p.OpportunityDetailId) AndAlso p.OpportunityDetailId <> Guid.Empty.ToString() AndAlso p.OpportunityDetailId <> "{" & Guid.Empty.ToString() & "}" Then
                        ' A supplied parseable id becomes the new detail key; with no id or the
                        ' empty GUID a fresh GUID is generated, and an unparseable id records -7
                        ' but the item continues.
                        If (Guid.TryParse(p.OpportunityDetailId, NewGUID)) Then
                            ProdGUID = NewGUID
                            GoTo ADD
                        Else
                            nEx.SetError(-7, String.Format("Invalid OpportunityDetailId: {0} ", p.OpportunityDetailId), True, "")
                            GoTo ADD
                        End If
                    End If
                    ProdGUID = Guid.NewGuid()
ADD:
                    ' The new product record copies price, quantity, adjusted price, product,
                    ' cost, capital, discount and comments in full. The billing office goes
                    ' through Empty2IdentityFieldNullable here rather than GetGUID.
                    aOppProd = BusinessServices.Opportunity.WrkDetailEntity.NewWrkDetail(COMUtility.GetGUID(OpportunityId), ProdGUID)
                    aOppProd.ExternalClient = True
                    aOppProd.SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.BypassAll)

                    aOppProd.EditPastFiscal = True
                    aOppProd.OpportunityId = mOpportunity.OpportunityId

                    aOppProd.UserResourceId = COMUtility.GetGUID(mCPCon.LoginUser.UserId)
                    aOppProd.Price = p.Price
                    aOppProd.Qty = p.Qty
                    aOppProd.AdjustedPrice = p.AdjustedPrice
                    aOppProd.ProductId = COMUtility.GetGUID(p.Product.Id)
                    aOppProd.Cost = p.Cost
                    aOppProd.Capital = p.Capital
                    aOppProd.Discount = p.Discount
                    aOppProd.Comments = p.Comments
                    ' A DetailDate of Date.MinValue counts as not supplied and leaves the new
                    ' entity's own date.
                    If p.DetailDate <> Date.MinValue Then aOppProd.DetailDate = p.DetailDate
                    If Not String.IsNullOrEmpty(FPBillingOffice.Id) Then
                        aOppProd.FPBillingOfficeId = COMUtility.Empty2IdentityFieldNullable(FPBillingOffice.Id)
                    End If
                    aOppProd.ManualRecord = False
                    aOppProd.UserAction = "I"
                    aOppProd.DistributeEvenly = True
                ElseIf p.Action = Base.BusinessBase.CPObjectAction.Update Then
                    ' Update is partial, as for fixed fees: a numeric field changes only when
                    ' above zero, text only when non-empty, Capital only when True and the product
                    ' only when Product.Id is non-empty. A missing record leaves aOppProd Nothing
                    ' and the item is skipped.
                    aOppProd = BusinessServices.Opportunity.WrkDetailEntity.GetWrkDetail(New Guid(COMUtility.ValidatedId(p.OpportunityDetailId, False, False)))
                    If Not aOppProd Is Nothing Then
                        bNeedRedistr = False
                        aOppProd.ExternalClient = True
                    aOppProd.SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.BypassAll)
                        aOppProd.EditPastFiscal = True
                        ' A date, quantity, price, cost or discount that differs from the stored
                        ' value sets bNeedRedistr. Example: stored Qty 5 and Price 10, caller
                        ' sends Qty 0 and Price 12; quantity stays 5, price becomes 12 and
                        ' DistributeEvenly is raised.
                        If p.DetailDate <> Date.MinValue Then
                            If aOppProd.DetailDate <> p.DetailDate Then
                                bNeedRedistr = True
                            End If
                            aOppProd.DetailDate = p.DetailDate
                        End If
                        If p.Qty > 0 Then
                            ' The stored quantity is converted with CDbl before comparison with
                            ' the caller's value.
                            If CDbl(aOppProd.Qty) <> p.Qty Then
                                bNeedRedistr = True
                            End If
                            aOppProd.Qty = p.Qty
                        End If
                        If p.Price > 0 Then
                            If (aOppProd.Price <> p.Price) Then
                                bNeedRedistr = True
                            End If
                            aOppProd.Price = p.Price
                        End If
                        ' A change of AdjustedPrice is stored but does not set bNeedRedistr.
                        If p.AdjustedPrice > 0 Then
                            aOppProd.AdjustedPrice = p.AdjustedPrice
                        End If
                        If p.Cost > 0 Then
                            If (aOppProd.Cost <> p.Cost) Then
                                bNeedRedistr = True
                            End If
                            aOppProd.Cost = p.Cost
                        End If
                        If Not String.IsNullOrEmpty(FPBillingOffice.Id) Then
                            aOppProd.FPBillingOfficeId = COMUtility.Empty2IdentityFieldNullable(FPBillingOffice.Id)
                        End If
                        If p.Capital = True Then aOppProd.Capital = p.Capital
                        If Not String.IsNullOrEmpty(p.Comments) Then aOppProd.Comments = p.Comments
                        If Not String.IsNullOrEmpty(p.Product.Id) Then aOppProd.ProductId = COMUtility.GetGUID(p.Product.Id)
                        If p.Discount > 0 Then
                            If (aOppProd.Discount <> p.Discount) Then
                                bNeedRedistr = True
                            End If
                            aOppProd.Discount = p.Discount
                        End If

                        aOppProd.UserAction = "U"
                        aOppProd.ManualRecord = False
                        aOppProd.UserResourceId = COMUtility.GetGUID(mCPCon.LoginUser.UserId)
                        ' DistributeEvenly is only ever raised here, never cleared, so a record
                        ' already marked keeps its mark.
                        If bNeedRedistr Then aOppProd.DistributeEvenly = True
                    End If
                ElseIf p.Action = Base.BusinessBase.CPObjectAction.Remove Then
                    ' Remove marks the found record with D and sets bSaveProducts; the Save below
                    ' applies it.
                    aOppProd = BusinessServices.Opportunity.WrkDetailEntity.GetWrkDetail(New Guid(COMUtility.ValidatedId(p.OpportunityDetailId, False, False)))
                    If Not aOppProd Is Nothing Then
                        mOpportunity.bSaveProducts = True
                        aOppProd.UserAction = "D"
                    End If
                End If
                ' Savable records are saved and set bSaveProducts; otherwise the broken rules are
                ' listed in a warning on nEx.
                If Not aOppProd Is Nothing Then
                    If aOppProd.IsSavable() Then
                        mOpportunity.bSaveProducts = True
                        aOppProd.Save()
                    Else
                        sMsg.AppendFormat("The opportunity product can not be added/updated.")
                        sMsg.AppendLine()
                        For Each aBroken As Csla.Rules.BrokenRule In aOppProd.GetAllBrokenRules()
                            sMsg.AppendFormat("RuleName: {0} Description: {1}", aBroken.RuleName, aBroken.Description)
                            sMsg.AppendLine()
                        Next
                        nEx.SetWarnings(sMsg.ToString())
                    End If
                End If
            Next
        End If
        ' Collected errors and warnings are copied into mCPEx and logged, also when OppProducts is
        ' empty.
        mCPEx.CopyError(nEx, False)
        nEx.WriteLogs(False)
    End Sub
#End Region
End Class
