' Saves the API caller's opportunity services as work-service records and can override each saved
' service's fiscal-period distribution with generated XML. It also validates single fixed-fee,
' service, product and expense lines, and looks up an opportunity id by name or by a user-defined
' field. PopulateServices first rebuilds the temporary grid rows and flags duplicate service ids.
' It then maps each Add, Update or Delete request onto a WrkServiceEntity, saves it, and sends
' GetServiceFiscalPeriodXML output to the override command. PopulateServices and GetOpportunityId
' collect errors on a clone of the shared mCPEx holder and copy them back into mCPEx when done.
Imports System.EnterpriseServices
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.DataAccess
Imports System.Xml
Imports System.Text

Partial Public Class ApiOpportunity
  Inherits APIEntityBase
  Implements IOpportunityBase

#Region "Fields"

#End Region

#Region "Public Methods"

#Region "Private/Friend Methods"

  ''' <summary>
  ''' Sets mOpportunity.bSaveServices to True whenever a service is deleted or saved. bFPChanged is
  ''' only passed on to the temporary grid insert. When OppServices is empty, no service work is
  ''' done, but errors are still merged and logs written at the end.
  ''' </summary>
  Private Sub PopulateServices(ByRef mOpportunity As BusinessServices.Opportunity.OpportunityEntity, ByVal bFPChanged As Boolean)
    Dim WrkService As BusinessServices.Opportunity.WrkServiceEntity = Nothing
    Dim oServices As List(Of ApiOppService)
    Dim oServicesFPDeleted As List(Of ApiOppService)
    Dim ser1 As New List(Of ApiOppService)
    Dim oParentSvc As ApiOppService
    Dim sErrorMessage As New StringBuilder
    ' Errors found while looping are gathered on this clone and merged into mCPEx only after every
    ' service has been visited.
    Dim mAPICPEx As ApiException = mCPEx.Clone
    mAPICPEx.SetSource(New StackFrame)
    If OppServices.Count > 0 Then

      ' The short-circuit order matters here: an empty id never reaches New Guid. The FP billing
      ' office id is passed only if it is non-empty, is not the empty Guid and passes IsValidId.
      ' Otherwise Guid.Empty is sent.
      If Me.FPBillingOffice.Id.Length > 0 AndAlso New Guid(Me.FPBillingOffice.Id) <> Guid.Empty AndAlso COMUtility.IsValidId(Me.FPBillingOffice.Id, False) Then
        ' Rebuilds the temporary service fiscal-period rows for this opportunity and login user
        ' before any work service is loaded or saved in the loop below.
        BusinessServices.Opportunity.WrkServiceFiscalPeriodEntityList.InsertTmpServicesForGrid(COMUtility.GetGUID(OpportunityId), COMUtility.GetGUID(FPBillingOffice.Id), COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged, Me.BillingType.Id)
      Else
        BusinessServices.Opportunity.WrkServiceFiscalPeriodEntityList.InsertTmpServicesForGrid(COMUtility.GetGUID(OpportunityId), System.Guid.Empty, COMUtility.GetGUID(mCPCon.LoginUser.UserId), bFPChanged, Me.BillingType.Id)
      End If

      ' Only services that carry a real id take part in the duplicate check. Blank ids and the
      ' empty Guid, with or without braces, are left out, because an Add with such an id gets a
      ' freshly generated Guid later.
      oServicesFPDeleted = Me.OppServices.Where(Function(a) Not String.IsNullOrEmpty(a.ServiceId) AndAlso a.ServiceId <> Guid.Empty.ToString AndAlso a.ServiceId <> "{" & Guid.Empty.ToString & "}").ToList()
      For Each oServicesinloop As ApiOppService In oServicesFPDeleted
        ser1.Add(oServicesinloop)
        ' An added service whose id is already a parent of existing services gets an extra entry
        ' with that id, so the duplicate check below also catches an Add that reuses such a
        ' parent id. A stored service is the parent of its multiple services (they are saved
        ' with its OpportunityServiceId as ParentServiceId).
        If oServicesinloop.Action = CPObjectAction.Add Then
          Dim parentId As Guid
          If Guid.TryParse(oServicesinloop.ServiceId, parentId) Then
            If mOpportunity.Services.Where(Function(s) s.OpportunityServiceId = parentId).Any Then
              oParentSvc = New ApiOppService
              oParentSvc.ServiceId = COMUtility.ValidatedId(parentId.ToString, False, False)
              ser1.Add(oParentSvc)
            End If
          End If
        End If
      Next
      ' Groups by the exact ServiceId string. For example, two Adds with the same id form a group
      ' of 2 and give one error. An Add reusing a stored parent id adds its own entry plus the
      ' synthesized one, which also makes a group of 2.
      oServices = ser1.GroupBy(Function(b) b.ServiceId).Where(Function(c) c.Count > 1).[Select](Function(grp) New ApiOppService() With {
           .ServiceId = grp.Key
       }).ToList()

      For Each osrv As ApiOppService In oServices
        Dim newServiceId As Guid
        ' A key that does not parse as a Guid gets no duplicate error here. An Add with such an id
        ' is reported as invalid in the next loop.
        If Guid.TryParse(osrv.ServiceId, newServiceId) Then
          mAPICPEx.SetError(-2814, "The ServiceId cannot be duplicated: " & newServiceId.ToString, True, "")
        End If
      Next
      ' addServiceId is the key used both to create or load the work service and, after the save,
      ' to target the fiscal-period override for that same service.
      Dim addServiceId As Guid
      For Each oSvc As ApiOppService In OppServices
        If oSvc.Action = CPObjectAction.Add Then
          ' An Add that carries a real id keeps it as the new work-service key. A blank or
          ' empty-Guid id gets a new Guid instead.
          If Not String.IsNullOrEmpty(oSvc.ServiceId) AndAlso oSvc.ServiceId <> Guid.Empty.ToString AndAlso oSvc.ServiceId <> "{" & Guid.Empty.ToString & "}" Then
            Dim newServiceId As Guid
            If Guid.TryParse(oSvc.ServiceId, newServiceId) Then
              addServiceId = newServiceId
            Else
              mAPICPEx.SetError(-7, String.Format("Invalid ServiceId: {0} ", oSvc.ServiceId), True, "")
            End If
          Else
            addServiceId = Guid.NewGuid
          End If
          ' Copies the opportunity-level ids into the API service before its values are read into
          ' the work service.
          oSvc.SetAdditionalParameters(Me.OpportunityId, Me.BillingType.Id, Me.CostCenter.Id, Me.BillingOffice.Id, Me.OpportunityCurrency.Id, Me.FPBillingOffice.Id)
          WrkService = BusinessServices.Opportunity.WrkServiceEntity.NewWrkService(COMUtility.GetGUID(OpportunityId), addServiceId)
          WrkService.ExternalClient = True
          ' These three flags are set the same way for Add and Update.
          WrkService.SetMetaDataCheck(BO.CPMetadataCheck.BypassAll)
          WrkService.EditPastFiscal = True
          WrkService.OpportunityId = mOpportunity.OpportunityId
          WrkService.FixedFee = oSvc.IsFixedFee
          WrkService.EstimatedTime = CType(oSvc.EstimatedTime, Decimal)
          WrkService.BillingRoleId = COMUtility.Empty2IdentityField(oSvc.BillingRole.Id)
          WrkService.StandardBillingRate = oSvc.StandardBillingRate
          WrkService.NegotiatedBillingRate = oSvc.NegotiatedBillingRate
          WrkService.StandardCostRate = oSvc.StandardCostRate
          WrkService.NegotiatedCostRate = oSvc.NegotiatedCostRate
          ' In VB, Nothing for a Date is its default value. So a date is assigned only when the
          ' caller actually sent one, and otherwise the entity keeps its own value.
          If oSvc.StartDate <> Nothing Then WrkService.StartDate = oSvc.StartDate
          If oSvc.EndDate <> Nothing Then WrkService.EndDate = oSvc.EndDate
          WrkService.Comments = oSvc.Comments
          WrkService.FunctionId = COMUtility.GetGUID(oSvc.OSFunction.Id)
          WrkService.ResourceId = COMUtility.Empty2IdentityField(oSvc.Resource.Id)
          WrkService.Cost = oSvc.Cost
          WrkService.ServiceTotal = oSvc.ServiceTotal
          WrkService.Capital = oSvc.IsCapital
          WrkService.ResourceCostRate = oSvc.ResourceCostRate
          WrkService.RoleCostRate = oSvc.RoleCostRate
          WrkService.BillingOfficeId = COMUtility.Empty2IdentityField(oSvc.BillingOffice.Id)
          WrkService.BOBillRate = oSvc.BOBillingRate
          WrkService.BORoleCostRate = oSvc.BORoleCostRate
          WrkService.BOResCostRate = oSvc.BOResourceCostRate
          WrkService.BOBillCurr = New BO.DataTypes.IdentityField(Of String)(oSvc.BOBillingCurrency.Id)
          WrkService.Discount = oSvc.Discount
          WrkService.FixedFeeId = COMUtility.Empty2IdentityFieldNullable(oSvc.FixedFee.Id)
          'Pass values to generate XML for sp to overwrite WSFP.
          Dim mUserId As Guid = COMUtility.GetGUID(mCPCon.LoginUser.UserId)
          WrkService.UserResourceId = mUserId
          If Not String.IsNullOrEmpty(Me.FPBillingOffice.Id) Then
            WrkService.FPBillingOfficeId = COMUtility.Empty2IdentityFieldNullable(Me.FPBillingOffice.Id)
          End If
          ' This method only ever sets RateToUse to True. It does so when the caller entered
          ' neither negotiated rate and the FP billing office id is non-blank and differs from
          ' _NULLGUID.
          If Not oSvc._UserEnteredNegotiatedCostRate AndAlso Not oSvc._UserEnteredNegotiatedBillingRate AndAlso Trim(Me.FPBillingOffice.Id).Length > 0 _
                    AndAlso Trim(Me.FPBillingOffice.Id) <> _NULLGUID Then
            WrkService.RateToUse = True
          End If
          WrkService.StaffingWorkgroupId = mOpportunity.StaffingWorkgroupId.DBValue
          WrkService.ManualRecord = False

          ' Records the requested operation as I, U or D on the entity before it is saved.
          WrkService.UserAction = "I"
        ElseIf oSvc.Action = CPObjectAction.Update Then
          ' Update loads the existing work service by the caller's id. If the id is unknown, the
          ' service is skipped without any error.
          WrkService = BusinessServices.Opportunity.WrkServiceEntity.GetWrkService(New Guid(COMUtility.ValidatedId(oSvc.ServiceId, False, False)))
          If WrkService Is Nothing Then
            Continue For
          End If
          addServiceId = New Guid(oSvc.ServiceId)
          WrkService.ExternalClient = True
          WrkService.SetMetaDataCheck(BO.CPMetadataCheck.BypassAll)
          WrkService.EditPastFiscal = True
          ' Update copies a field only when the caller supplied it: a True fixed-fee flag, a
          ' positive estimate or rate, or a non-empty id. So an Update cannot set these rates to 0
          ' or clear FixedFee. Comments, Cost, ServiceTotal, Capital, resource and role cost
          ' rates, BO rates and Discount are always overwritten.
          If oSvc.IsFixedFee Then
            WrkService.FixedFee = oSvc.IsFixedFee
          End If
          If oSvc.EstimatedTime > 0 Then
            WrkService.EstimatedTime = CType(oSvc.EstimatedTime, Decimal)
          End If
          If Not String.IsNullOrEmpty(oSvc.BillingRole.Id) Then
            WrkService.BillingRoleId = COMUtility.Empty2IdentityField(oSvc.BillingRole.Id)
          End If
          If oSvc.StandardBillingRate > 0 Then
            WrkService.StandardBillingRate = oSvc.StandardBillingRate
          End If
          If oSvc.NegotiatedBillingRate > 0 Then
            WrkService.NegotiatedBillingRate = oSvc.NegotiatedBillingRate
          End If
          If oSvc.StandardCostRate > 0 Then
            WrkService.StandardCostRate = oSvc.StandardCostRate
          End If
          If oSvc.NegotiatedCostRate > 0 Then
            WrkService.NegotiatedCostRate = oSvc.NegotiatedCostRate
          End If
          If oSvc.StartDate <> Nothing Then WrkService.StartDate = oSvc.StartDate
          If oSvc.EndDate <> Nothing Then WrkService.EndDate = oSvc.EndDate
          WrkService.Comments = oSvc.Comments
          If Not String.IsNullOrEmpty(oSvc.OSFunction.Id) Then
            WrkService.FunctionId = COMUtility.GetGUID(oSvc.OSFunction.Id)
          End If
          If Not String.IsNullOrEmpty(oSvc.Resource.Id) Then
            WrkService.ResourceId = COMUtility.Empty2IdentityField(oSvc.Resource.Id)
          End If
          WrkService.Cost = oSvc.Cost
          WrkService.ServiceTotal = oSvc.ServiceTotal
          WrkService.Capital = oSvc.IsCapital
          WrkService.ResourceCostRate = oSvc.ResourceCostRate
          WrkService.RoleCostRate = oSvc.RoleCostRate
          If Not String.IsNullOrEmpty(oSvc.BillingOffice.Id) Then
            WrkService.BillingOfficeId = COMUtility.Empty2IdentityField(oSvc.BillingOffice.Id)
          End If
          WrkService.BOBillRate = oSvc.BOBillingRate
          WrkService.BORoleCostRate = oSvc.BORoleCostRate
          WrkService.BOResCostRate = oSvc.BOResourceCostRate
          If Not String.IsNullOrEmpty(oSvc.BOBillingCurrency.Id) Then
            WrkService.BOBillCurr = New BO.DataTypes.IdentityField(Of String)(oSvc.BOBillingCurrency.Id)
          End If
          WrkService.Discount = oSvc.Discount
          If Not String.IsNullOrEmpty(oSvc.FixedFee.Id) Then
            WrkService.FixedFeeId = COMUtility.Empty2IdentityFieldNullable(oSvc.FixedFee.Id)
          End If
          Dim mUserId As Guid = COMUtility.GetGUID(mCPCon.LoginUser.UserId)
          WrkService.UserResourceId = mUserId
          If Not String.IsNullOrEmpty(Me.FPBillingOffice.Id) Then
            WrkService.FPBillingOfficeId = COMUtility.Empty2IdentityFieldNullable(Me.FPBillingOffice.Id)
          End If
          If Not oSvc._UserEnteredNegotiatedCostRate AndAlso Not oSvc._UserEnteredNegotiatedBillingRate AndAlso Trim(Me.FPBillingOffice.Id).Length > 0 _
                   AndAlso Trim(Me.FPBillingOffice.Id) <> _NULLGUID Then
            WrkService.RateToUse = True
          End If
          WrkService.StaffingWorkgroupId = mOpportunity.StaffingWorkgroupId.DBValue
          WrkService.UserAction = "U"
        ElseIf oSvc.Action = CPObjectAction.Delete Then
          ' Delete also loads the service by id and skips unknown ids. It marks the opportunity
          ' for saving services before the IsSavable check.
          WrkService = BusinessServices.Opportunity.WrkServiceEntity.GetWrkService(New Guid(COMUtility.ValidatedId(oSvc.ServiceId, False, False)))
          If WrkService Is Nothing Then
            Continue For
          End If
          mOpportunity.bSaveServices = True
          WrkService.UserAction = "D"
        End If
        ' This save path is shared by all three actions.
        If Not WrkService Is Nothing Then
          If WrkService.IsSavable Then

            ' Both values are read before Save. With a discount-based calculation, the
            ' fiscal-period XML uses this negotiated billing rate for every period.
            Dim bDistributionBasedOnDiscount As Boolean = (oSvc.CalculationBase = ApiOppService.ServiceCalculationBase.Discount)
            Dim billingRatePer1 As Decimal = WrkService.NegotiatedBillingRate

            mOpportunity.bSaveServices = True
            WrkService.Save()
            ' Overrides apply only to added or updated services that have a non-empty
            ' distribution. They also need an FP billing office that is a non-empty Guid; without
            ' one, warning -2810 is raised instead.
            If Not oSvc.Action = CPObjectAction.Delete Then
              If oSvc.FPDistribution IsNot Nothing AndAlso oSvc.FPDistribution.Count > 0 Then

                If Me.FPBillingOffice.Id.Length > 0 AndAlso New Guid(Me.FPBillingOffice.Id) <> System.Guid.Empty Then
                  Dim xmlAPODoc As XmlDocument = GetServiceFiscalPeriodXML(oSvc.FPDistribution, bDistributionBasedOnDiscount, billingRatePer1)
                  Dim overrideErrors As BusinessServices.Opportunity.OpportunityCommand.OverrideErrorsResultObject
                  ' Each error flag returned by the override maps to its own code, from -2805 to
                  ' -2809. Several of them can be set for one service.
                  overrideErrors = BusinessServices.Opportunity.OpportunityCommand.OverrideWrkFiscalPeriods(New Guid(FPBillingOffice.Id), mOpportunity.StaffingWorkgroupId.Id, addServiceId, xmlAPODoc.OuterXml).OverrideErrorsResult
                  If overrideErrors.BillingRateError Then mAPICPEx.SetError(-2805, String.Empty, True, "")
                  If overrideErrors.CostRateError Then mAPICPEx.SetError(-2806, String.Empty, True, "")
                  If overrideErrors.TotalEffortError Then mAPICPEx.SetError(-2807, String.Empty, True, "")
                  If overrideErrors.DiscountError Then mAPICPEx.SetError(-2808, String.Empty, True, "")
                  If overrideErrors.FiscalPeriodCountError Then mAPICPEx.SetError(-2809, String.Empty, True, "")
                Else
                  mAPICPEx.SetWarnings(-2810, String.Empty)
                End If
              End If
            End If
          Else
            ' An unsavable service is reported as a warning listing its broken rules, and the loop
            ' moves on to the next service.
            sErrorMessage.AppendFormat("The opportunity service can not be added/updated.")
            sErrorMessage.AppendLine()
            For Each b As Csla.Rules.BrokenRule In WrkService.GetAllBrokenRules()
              sErrorMessage.AppendFormat("RuleName: {0} Description: {1}", b.RuleName, b.Description)
              sErrorMessage.AppendLine()
            Next
            mAPICPEx.SetWarnings(sErrorMessage.ToString)
          End If
        End If
      Next
    End If
    ' Merges this method's errors into mCPEx without stopping, then writes the logs.
    mCPEx.CopyError(mAPICPEx, False)
    mAPICPEx.WriteLogs(False)
  End Sub

  ''' <summary>
  ''' Builds a root element with one fp element per distribution entry, each holding effort,
  ''' billingrate, costrate and startdate attributes. Numbers and dates are written with ToString,
  ''' so they follow the current culture. For example, Effort 10, BillingRate 150, CostRate 80 with
  ''' discount base and service rate 120 gives effort=10 billingrate=120 costrate=80.
  ''' </summary>
  Private Function GetServiceFiscalPeriodXML(ByVal distribution As List(Of ApiOppServiceFiscalPeriod), ByVal calculationBasedOnDiscount As Boolean, ByVal serviceBillingRate As Decimal) As XmlDocument
    Dim xmlDoc As New XmlDocument
    xmlDoc.LoadXml("<root/>")
    For Each fp As ApiOppServiceFiscalPeriod In distribution
      Dim xmlNode As XmlElement = xmlDoc.CreateElement("fp")

      ' A deleted period sends zeros for all three figures but keeps its startdate, so the period
      ' it refers to is still identified.
      If fp.Delete Then
        Dim xmlAttr As XmlAttribute = xmlDoc.CreateAttribute("effort")
        xmlAttr.Value = "0"
        xmlNode.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("billingrate")
        xmlAttr.Value = "0"
        xmlNode.Attributes.Append(xmlAttr)

        xmlAttr = xmlDoc.CreateAttribute("costrate")
        xmlAttr.Value = "0"
        xmlNode.Attributes.Append(xmlAttr)

      Else
        Dim xmlAttr As XmlAttribute = xmlDoc.CreateAttribute("effort")
        xmlAttr.Value = fp.Effort.ToString
        xmlNode.Attributes.Append(xmlAttr)

        ' With discount-based calculation, each period takes the service's billing rate instead of
        ' its own.
        If calculationBasedOnDiscount Then
          xmlAttr = xmlDoc.CreateAttribute("billingrate")
          xmlAttr.Value = serviceBillingRate.ToString
          xmlNode.Attributes.Append(xmlAttr)
        Else
          xmlAttr = xmlDoc.CreateAttribute("billingrate")
          xmlAttr.Value = fp.BillingRate.ToString
          xmlNode.Attributes.Append(xmlAttr)
        End If

        xmlAttr = xmlDoc.CreateAttribute("costrate")
        xmlAttr.Value = fp.CostRate.ToString
        xmlNode.Attributes.Append(xmlAttr)
      End If

      Dim xmlAttrSt As XmlAttribute = xmlDoc.CreateAttribute("startdate")
      xmlAttrSt.Value = fp.StartDate.ToString
      xmlNode.Attributes.Append(xmlAttrSt)

      xmlDoc.DocumentElement.AppendChild(xmlNode)
    Next
    Return xmlDoc
  End Function

  ''' <summary>
  ''' Attaches the connection to the fixed fee. For Add or Update, it runs the fee's own validation,
  ''' passing the original fee when one is given. For Delete, a fee still associated with this
  ''' opportunity raises -939. Errors are recorded on a local clone of mCPEx.
  ''' </summary>
  Private Function ValidateOppFixedFee(oOppFixedFee As ApiOppFixedFee, Optional origOppFixedFee As ApiOppFixedFee = Nothing) As Boolean
    Dim oAPICPEx As ApiException = mCPEx.Clone()
    oAPICPEx.SetSource(New StackFrame)
    Dim bRet As Boolean = False
    oAPICPEx.SetLogs(CPLogLevelType.VerboseNested, "ValidateOppFixedFee", "[ValidateOppFixedFee]")
    oOppFixedFee.CPConnection = mCPCon
    If (oOppFixedFee.Action = CPObjectAction.Add OrElse oOppFixedFee.Action = CPObjectAction.Update) Then
      If origOppFixedFee Is Nothing Then
        bRet = oOppFixedFee.ValidateMe(Me.BypassMetadataCheck(), Me.FPBillingOffice.Id, Nothing)
      Else
        bRet = oOppFixedFee.ValidateMe(Me.BypassMetadataCheck(), Me.FPBillingOffice.Id, origOppFixedFee)
      End If
      If Not bRet Then
        oAPICPEx.SetError(-9, "Validation failed.", True, "")
      End If
    ElseIf oOppFixedFee.Action = CPObjectAction.Delete Then
      If oOppFixedFee.IsAssociatedFixedFee(Me.OpportunityId) Then
        oAPICPEx.SetError(-939, "", True, "")
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' This is the only validator that calls SetAdditionalParameters before ValidateMe, so the
  ''' service is checked against the current opportunity ids. A Delete action gets no check here.
  ''' </summary>
  Private Function ValidateOppService(oOppService As ApiOppService, Optional origOppService As ApiOppService = Nothing) As Boolean
    Dim oAPICPEx As ApiException = mCPEx.Clone()
    oAPICPEx.SetSource(New StackFrame)
    oAPICPEx.SetLogs(CPLogLevelType.VerboseNested, "ValidateOppService", "[ValidateOppService]")
    oOppService.CPConnection = mCPCon
    If (oOppService.Action = CPObjectAction.Add OrElse oOppService.Action = CPObjectAction.Update) Then
      oOppService.SetAdditionalParameters(Me.OpportunityId, Me.BillingType.Id, Me.CostCenter.Id, Me.BillingOffice.Id, Me.OpportunityCurrency.Id, Me.FPBillingOffice.Id)

      If Not oOppService.ValidateMe(BypassMetadataCheck, origOppService) Then
        oAPICPEx.SetError(-9, "Validation failed.", True, "")
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' For Add or Update, the product first receives the metadata-bypass flag, the billing office ids
  ''' and the currency, then validates itself against the original if one is given.
  ''' </summary>
  Private Function ValidateOppProduct(oOppProduct As ApiOppProduct, Optional origOppProduct As ApiOppProduct = Nothing) As Boolean
    Dim oAPICPEx As ApiException = mCPEx.Clone()
    oAPICPEx.SetSource(New StackFrame)
    Dim bRet As Boolean = False
    oAPICPEx.SetLogs(CPLogLevelType.VerboseNested, "ValidateOppProduct", "[ValidateOppProduct]")
    oOppProduct.CPConnection = mCPCon
    If (oOppProduct.Action = CPObjectAction.Add OrElse oOppProduct.Action = CPObjectAction.Update) Then
      oOppProduct.setAdditionalParameters(Me.BypassMetadataCheck(), Me.FPBillingOffice.Id, Me.BillingOffice.Id, Me.OpportunityCurrency.Id)
      If origOppProduct Is Nothing Then
        bRet = oOppProduct.ValidateMe(Nothing)
      Else
        bRet = oOppProduct.ValidateMe(origOppProduct)
      End If
      If Not bRet Then
        oAPICPEx.SetError(-9, "Validation failed.", True, "")
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' Works like the fixed-fee validator for Add and Update, but has no Delete branch.
  ''' </summary>
  Private Function ValidateOppExpense(oOppExpense As ApiOppExpense, Optional origOppExpense As ApiOppExpense = Nothing) As Boolean
    Dim oAPICPEx As ApiException = mCPEx.Clone()
    oAPICPEx.SetSource(New StackFrame)
    Dim bRet As Boolean = False
    oAPICPEx.SetLogs(CPLogLevelType.VerboseNested, "ValidateOppExpense", "[ValidateOppExpense]")
    oOppExpense.CPConnection = mCPCon
    If (oOppExpense.Action = CPObjectAction.Add OrElse oOppExpense.Action = CPObjectAction.Update) Then
      If origOppExpense Is Nothing Then
        bRet = oOppExpense.ValidateMe(Me.BypassMetadataCheck(), Me.FPBillingOffice.Id, Nothing)
      Else
        bRet = oOppExpense.ValidateMe(Me.BypassMetadataCheck(), Me.FPBillingOffice.Id, origOppExpense)
      End If

      If Not bRet Then
        oAPICPEx.SetError(-9, "Validation failed.", True, "")
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' Resolves an opportunity id by UDF field and value when a field is given, and otherwise by
  ''' exact name among opportunities that are not deleted. On any failure it returns an empty string
  ''' and sets an error: -7 for missing input, -10 when no row is found, -11 when the name matches
  ''' several rows.
  ''' </summary>
  Private Function GetOpportunityId(ByVal sName As String, ByVal sUDFField As String, ByVal sUDFValue As String) As String
    Dim sr As New StackFrame
    Dim oAPICPEx As ApiException = Me.mCPEx.Clone
    Dim oDBConn As DBAccess = Nothing
    Dim aParam As New ArrayList
    Dim ds As New DataSet
    Dim sSQLQuery As String
    Dim sId As String = String.Empty
    Try
      oAPICPEx.SetSource(sr)
      sr = Nothing
      oAPICPEx.SetLogs(CPLogLevelType.Verbose, sName, "sName: ")
      oAPICPEx.SetLogs(CPLogLevelType.Verbose, sUDFField, "sUDFField: ")
      oAPICPEx.SetLogs(CPLogLevelType.Verbose, sUDFValue, "sUDFValue: ")
      ' When both name and field are empty, -7 is set and neither lookup below runs, so the empty
      ' id is returned.
      If Len(sName) = 0 And Len(sUDFField) = 0 Then
        oAPICPEx.SetError(-7, "", True, "")
      End If
      Me.validateConnection()
      oDBConn = New DBAccess(mCPCon.ConnectionString, "SqlClient")
      If Len(sUDFField) > 0 Then
        If Len(sUDFValue) > 0 Then
          sId = GetIdByUDFText(sUDFField, sUDFValue)
          ' GetIdByUDFText reports its errors through mCPEx directly. Those errors are pulled into
          ' the local clone, and the id is cleared.
          If mCPEx.HasError() Then
            sId = ""
            oAPICPEx.CopyError(mCPEx, True)
          End If
        Else
          sId = ""
          oAPICPEx.SetError(-7, "The UDF text is required.", True, "")
        End If
      ElseIf Len(Trim(sName)) > 0 Then
        ' The name is bound through the ? placeholder. NOLOCK lets the read see rows that are not
        ' yet committed.
        sSQLQuery = " SELECT OpportunityId FROM Opportunity WITH (NOLOCK) WHERE Name=? AND Deleted = CAST(0 AS BIT) "
        aParam.Add(New CPDBParameter("@Name", DbType.String, sName))

        ds = oDBConn.ExecuteDataSet(sSQLQuery, aParam, CommandType.Text, MissingSchemaAction.Add, 0)
        If Not ds Is Nothing And ds.Tables.Count > 0 Then
          If ds.Tables(0).Rows.Count = 0 Then
            sId = ""
            oAPICPEx.SetError(-10, "The opportunity cannot be found.", True, "")
          ElseIf ds.Tables(0).Rows.Count = 1 Then
            sId = ds.Tables(0).Rows(0).Item(0).ToString
          ElseIf ds.Tables(0).Rows.Count > 1 Then
            sId = ""
            oAPICPEx.SetError(-11, "The unique name is required.", True, "")
          Else
            sId = ""
            oAPICPEx.SetError(-7, "", True, "")
          End If
        Else
          sId = ""
          oAPICPEx.SetError(-7, "", True, "")
        End If
      End If
    Catch ex As Exception
      ' Any exception is turned into an error on the clone instead of being rethrown, so callers
      ' still receive sId.
      oAPICPEx.CopyError(ex, True)
    Finally
      ' Runs whether the lookup succeeded or failed: errors are merged into mCPEx, logs are
      ' written and the database objects are released.
      mCPEx.CopyError(oAPICPEx, False)
      mCPEx.WriteLogs(False)
      oAPICPEx = Nothing
      If Not oDBConn Is Nothing Then
        oDBConn.ReleaseObjects()
      End If
    End Try
    Return sId
  End Function

#End Region
#End Region

End Class
