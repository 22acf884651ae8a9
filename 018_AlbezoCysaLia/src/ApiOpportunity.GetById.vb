' Loads one opportunity by its id into this API object. It checks the connection and the id,
' fetches the business entity with OpportunityEntity.GetOpportunity, then copies into the API-side
' properties and collections its scalar fields, its lookup references as Identity or Signature
' pairs, and its child lists (competitors, sales team, fixed fees, expenses, products, services).
' Services take one of two paths: a direct copy when the entity has no fiscal-period billing
' office, or a flat list of service and fiscal-period rows regrouped into services with their
' period distributions. Errors and logs collect in a local clone of mCPEx and are merged back into
' mCPEx in the Finally block, so callers read the outcome from mCPEx rather than from the returned
' integer, which is 0 on every path.
Imports Albezo.Base.BusinessBase
Imports Albezo.BusinessServices.Opportunity
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices

Partial Public Class ApiOpportunity
	Inherits APIEntityBase
	Implements Base.BusinessBase.IOpportunityBase


#Region " Member Variables "
#Region "Standard Properties"
#End Region		'Standard Properties
#End Region		'Member Variables

	''' <summary>
	''' Takes an opportunity id string, or an empty string to reuse the id already held in
	''' OpportunityId, and fills this object in place.
	''' </summary>
	Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer

#If DEBUG Then
			Dim st As New StackFrame
#End If
		' Works on a clone of the shared error object so that logs and errors from this call are
		' gathered locally; the Finally block copies them back into mCPEx and then writes the
		' logs.
		Dim mcpError As ApiException = mCPEx.Clone
		mcpError.SetSource(New StackFrame)

		Dim iRet As Integer = 0
		Dim iErr As Integer

		InitializeGlobalContext()
		Dim bSuccess As Boolean = Me.validateConnection()
		If Not bSuccess Then
			'return the error in msgID
			iErr = CPERR_CONNECTION_NOT_VALID
			' The connection failure is written straight to mCPEx with the shared
			' CPERR_CONNECTION_NOT_VALID code, not to the local clone.
			mCPEx.SetError(iErr, "", True, "")
		End If

		Dim sSql As String = String.Empty

		Try

			' Logs the incoming id at informational level before any defaulting, so an empty
			' argument shows in the log as empty.
			mcpError.SetLogs(CPLogLevelType.Informational, sId, "[sId]:")

			' An empty argument falls back to the id already on the object: GetById("") after
			' OpportunityId was set to a Guid string loads that Guid, and with both empty sId
			' stays empty and the validity check below decides.
			If sId = String.Empty AndAlso OpportunityId IsNot Nothing Then
				sId = OpportunityId
			End If

			' Only an id accepted by COMUtility.IsValidId reaches the load; any other id ends in
			' error -7 on mCPEx in the Else branch.
			If COMUtility.IsValidId(sId, True) Then

				If Not Exists(sId) Then
					' Error -10 marks an id that passes the format check but has no stored
					' opportunity; the message carries the id.
					iErr = -10
					mCPEx.SetError(iErr, "Opportunity: " & sId & " does not exist", True, "")
				End If

				' The lookup helper gets this object's connection here and uses it again at the
				' end for the user-defined field values.
				_oLookup.CPConnection = Me.mCPCon
				' New Guid(sId) throws a FormatException for a string that is not a Guid, and the
				' Catch block then records error -1. The loaded entity is kept in
				' _oOpportunityCSLA and read by every step below.
				_oOpportunityCSLA = OpportunityEntity.GetOpportunity(New Guid(sId), True, True, False, True)

				With _oOpportunityCSLA

					' The id is rewritten from the loaded entity, so OpportunityId ends up in the
					' Guid's standard string form whatever spelling came in.
					Me.OpportunityId = .OpportunityId.ToString
					Me.ActualClose = .ActualClose
					Me.AlternateName = .AlternateName
					Me.AvailableToAll = .AvailableToAll
					' Each lookup reference is copied only when DBNull2Nothing returns something;
					' otherwise the matching property on this object keeps the value it already
					' had.
					If COMUtility.DBNull2Nothing(.AwardedToCompetitorId) IsNot Nothing Then _
					   Me.AwardedToCompetitor = New Identity(.AwardedToCompetitorId.Id.ToString, .AwardedToCompetitorId.Name)

					If COMUtility.DBNull2Nothing(.BillingOfficeId) IsNot Nothing Then _
						Me.BillingOffice = New Identity(.BillingOfficeId.Id.ToString, .BillingOfficeId.Name)

					If COMUtility.DBNull2Nothing(.BillingType) IsNot Nothing Then _
							Me.BillingType = New Identity(.BillingType.Id.ToString, .BillingType.Name)

					If COMUtility.DBNull2Nothing(.CampaignId) IsNot Nothing Then _
						Me.Campaign = New Identity(.CampaignId.Id.ToString, .CampaignId.Name)

					If COMUtility.DBNull2Nothing(.CostCenterId) IsNot Nothing Then _
						Me.CostCenter = New Identity(.CostCenterId.Id.ToString, .CostCenterId.Name)

					' CreatedBy becomes a Signature that pairs the creator's id, name and
					' alternate name with the date part of CreatedOn, dropping the time.
					If COMUtility.DBNull2Nothing(.CreatedBy) IsNot Nothing Then _
							Me.CreatedBy = New Signature(.CreatedBy.Id.ToString, .CreatedBy.Name, .CreatedBy.AlternateName, .CreatedOn.Date)

					If COMUtility.DBNull2Nothing(.CustomerId) IsNot Nothing Then _
							Me.Customer = New Identity(.CustomerId.Id.ToString, .CustomerId.Name, .CustomerId.AlternateName)

					Me.Description = .Description

					If COMUtility.DBNull2Nothing(.FPBillingOfficeId) IsNot Nothing Then _
						Me.FPBillingOffice = New Identity(.FPBillingOfficeId.Id.ToString, .FPBillingOfficeId.Name)

					Me.IncludeInForecast = .IncludeInForecast
					Me.InitialClose = .InitialClose
					Me.LockBudget = .LockBudget
					Me.Name = .Name
					' The currency is copied without a null check, from the currency code and its
					' description.
					Me.OpportunityCurrency = New Identity(.OpportunityCurrency, .OpportunityCurrencyDescription)

					If COMUtility.DBNull2Nothing(.OpportunityPriority.Id) IsNot Nothing Then _
							Me.OpportunityPriority = New Identity(.OpportunityPriority.Id.ToString, .OpportunityPriority.Name)

					If COMUtility.DBNull2Nothing(.OpportunityType.Id) IsNot Nothing Then _
						Me.OpportunityType = New Identity(.OpportunityType.Id.ToString, .OpportunityType.Name)

					Me.OutcomeDescription = .OutcomeDescription
					Me.OutcomeLost = .OutcomeLost
					Me.OutcomeNoDecision = .OutcomeNoDecision
					Me.OutcomeOther = .OutcomeOther
					Me.OutcomeWon = .OutcomeWon

					If COMUtility.DBNull2Nothing(.PrimaryContactId) IsNot Nothing Then _
						Me.PrimaryContact = New Identity(.PrimaryContactId.Id.ToString, .PrimaryContactId.Name)

					' DBNull2Nothing turns a database null into Nothing, so an absent probability
					' or forecast arrives as Nothing.
					Me.Probability = COMUtility.DBNull2Nothing(.Probability)

					If COMUtility.DBNull2Nothing(.Product.Id) IsNot Nothing Then _
						Me.Product = New Identity(.Product.Id.ToString, .Product.Name)
					If COMUtility.DBNull2Nothing(.RequestId) IsNot Nothing Then _
						Me.Request = New Identity(.RequestId.Id.ToString, .RequestId.Name)

					Me.RevenueForecast = COMUtility.DBNull2Nothing(.RevenueForecast)
					Me.RevisedClose = .RevisedClose

					If COMUtility.DBNull2Nothing(.SalesRepId) IsNot Nothing Then _
						Me.SalesRep = New Identity(.SalesRepId.Id.ToString, .SalesRepId.Name, .SalesRepId.AlternateName)

					If COMUtility.DBNull2Nothing(.StaffingWorkgroupId) IsNot Nothing Then _
						Me.StaffingWorkgroup = New Identity(.StaffingWorkgroupId.Id.ToString, .StaffingWorkgroupId.Name, .StaffingWorkgroupId.AlternateName)

					If COMUtility.DBNull2Nothing(.Status.Id) IsNot Nothing Then _
						Me.Status = New Identity(.Status.Id.ToString, .Status.Name)

					' UpdatedBy follows the CreatedBy pattern, with the null test made on the Id
					' and the time dropped from UpdatedOn.
					If COMUtility.DBNull2Nothing(.UpdatedBy.Id) IsNot Nothing Then _
						Me.UpdatedBy = New Signature(.UpdatedBy.Id.ToString, .UpdatedBy.Name, .UpdatedBy.AlternateName, .UpdatedOn.Date)

					Dim iCntr As Integer = 0

					'COMPETITORS
					For iCntr = 0 To .Competitors.Count - 1
						' Competitors and sales-team members are appended in entity order to the
						' existing collections, one Identity per row.
						Competitors.Add(New Identity(.Competitors(iCntr).CompetitorId.Id.ToString, .Competitors(iCntr).CompetitorId.Name))
					Next

					'MEMBERS
					For iCntr = 0 To .SalesTeams.Count - 1
						SalesTeam.Add(New Identity(.SalesTeams(iCntr).ResourceId.Id.ToString, .SalesTeams(iCntr).ResourceId.Name, .SalesTeams(iCntr).ResourceId.AlternateName))
					Next

					'FIXED FEES
					Dim oFixedFee As WrkFixedFeesEntity
					Dim apiFixedFee As ApiOppFixedFee

					' Fixed fees are copied only for billing types F, MH or MD, read from this
					' object's BillingType set above; Or evaluates all three comparisons.
					If (BillingType.Id = "F") Or (BillingType.Id = "MH") Or (BillingType.Id = "MD") Then
						If _oOpportunityCSLA.FixedFees.Count > 0 Then
							For Each oFixedFee In _oOpportunityCSLA.FixedFees

								apiFixedFee = New ApiOppFixedFee
								With apiFixedFee
									' Each child id passes through COMUtility.ValidatedId before
									' it is stored.
									.OpportunityFixedFeeId = COMUtility.ValidatedId(oFixedFee.OpportunityFixedFeeId.ToString, False, False)
									If COMUtility.DBNull2Nothing(oFixedFee.FixedFeeAmount) IsNot Nothing Then _
										.FixedFeeAmount = oFixedFee.FixedFeeAmount
									.FixedFeeDate = oFixedFee.FixedFeeDate.Date
									.Description = COMUtility.DBNull2Nothing(oFixedFee.Description)
									.Capital = COMUtility.DBNull2Nothing(oFixedFee.Capital)
									.Comments = COMUtility.DBNull2Nothing(oFixedFee.Comments)
									' Each copied fee is flagged CPObjectAction.Added, as expenses
									' and products are below.
									.Action = CPObjectAction.Added
								End With

								If Not apiFixedFee Is Nothing Then OppFixedFees.Add(apiFixedFee)

							Next
						End If
					End If

					'EXPENSES

					If _oOpportunityCSLA.Expenses.Count > 0 Then

						' Expenses are copied whatever the billing type. The multiplier, quantity
						' and unit cost are set only when present, so absent ones keep their
						' initial values.
						For Each oExpense As WrkExpenseEntity In _oOpportunityCSLA.Expenses

							Dim oApiExpense As New ApiOppExpense

							With oApiExpense
								.OpportunityExpenseId = COMUtility.ValidatedId(oExpense.OpportunityExpensesId.ToString, False, False)
								' Category and expense type each pair the id text with its
								' description, both passed through DBNull2Nothing.
								.Category = New Identity(COMUtility.DBNull2Nothing(oExpense.CategoryId.ToString), COMUtility.DBNull2Nothing(oExpense.CategoryDescription))
								.ExpenseType = New Identity(COMUtility.DBNull2Nothing(oExpense.ExpenseTypeId.ToString), COMUtility.DBNull2Nothing(oExpense.ExpenseTypeDescription))
								.Billable = COMUtility.DBNull2Nothing(oExpense.Billable)
								.Capital = COMUtility.DBNull2Nothing(oExpense.Capital)
								.Comments = COMUtility.DBNull2Nothing(oExpense.Comments)
								.ExpenseDate = oExpense.ExpenseDate.Date
								If COMUtility.DBNull2Nothing(oExpense.ExpenseMultiplier) IsNot Nothing Then _
									.ExpenseMultiplier = oExpense.ExpenseMultiplier
								If COMUtility.DBNull2Nothing(oExpense.Quantity) IsNot Nothing Then _
							   .Quantity = oExpense.Quantity
								If COMUtility.DBNull2Nothing(oExpense.UnitCost) IsNot Nothing Then _
								   .UnitCost = oExpense.UnitCost
								.Action = CPObjectAction.Added
							End With

							If Not oApiExpense Is Nothing Then OppExpenses.Add(oApiExpense)

						Next
					End If


					' Opportunity detail rows become ApiOppProduct entries in OppProducts; price,
					' quantity, cost, adjusted price and discount are copied only when not null.
					If _oOpportunityCSLA.Details.Count > 0 Then

						For Each oWrkDetailEntity As WrkDetailEntity In _oOpportunityCSLA.Details

							Dim oApiOppProduct As New ApiOppProduct
							With oApiOppProduct
								.OpportunityDetailId = COMUtility.ValidatedId(oWrkDetailEntity.OpportunityDetailId.ToString, False, False)
								.Product = New Identity(COMUtility.DBNull2Nothing(oWrkDetailEntity.ProductId.ToString), COMUtility.DBNull2Nothing(oWrkDetailEntity.ProductName))
								.Capital = COMUtility.DBNull2Nothing(oWrkDetailEntity.Capital)
								.Comments = COMUtility.DBNull2Nothing(oWrkDetailEntity.Comments)
								.DetailDate = oWrkDetailEntity.DetailDate.Date
								If COMUtility.DBNull2Nothing(oWrkDetailEntity.Price) IsNot Nothing Then _
									   .Price = oWrkDetailEntity.Price
								If COMUtility.DBNull2Nothing(oWrkDetailEntity.Qty) IsNot Nothing Then _
									   .Qty = oWrkDetailEntity.Qty
								If COMUtility.DBNull2Nothing(oWrkDetailEntity.Cost) IsNot Nothing Then _
									   .Cost = oWrkDetailEntity.Cost
								If COMUtility.DBNull2Nothing(oWrkDetailEntity.AdjustedPrice) IsNot Nothing Then _
									   .AdjustedPrice = oWrkDetailEntity.AdjustedPrice
								If COMUtility.DBNull2Nothing(oWrkDetailEntity.Discount) IsNot Nothing Then _
							   .Discount = oWrkDetailEntity.Discount
								.Action = CPObjectAction.Added
							End With
							If Not oApiOppProduct Is Nothing Then OppProducts.Add(oApiOppProduct)
						Next
					End If


					' The entity's fiscal-period billing office picks the service path: Guid.Empty
					' means none is set, and each service row is then copied directly.
					If _oOpportunityCSLA.Services.Count > 0 Then
						If _oOpportunityCSLA.FPBillingOfficeId.Id = Guid.Empty Then
							For Each oWrkService As WrkServiceEntity In _oOpportunityCSLA.Services
								Dim oApiOppService As New ApiOppService
								With oApiOppService
									.ServiceId = COMUtility.ValidatedId(oWrkService.OpportunityServiceId.ToString, False, False)
									.IsFixedFee = COMUtility.DBNull2Nothing(oWrkService.FixedFee)
									' The fixed-fee Identity takes its text from
									' FixedFeeId.ToString and FixedFeeId.Name; the fiscal-period
									' path below takes the name from Deliverable instead.
									If COMUtility.DBNull2Nothing(oWrkService.FixedFeeId) IsNot Nothing Then _
										.FixedFee = New Identity(oWrkService.FixedFeeId.ToString, oWrkService.FixedFeeId.Name)
									If COMUtility.DBNull2Nothing(oWrkService.BillingRoleId) IsNot Nothing Then _
										.BillingRole = New Identity(oWrkService.BillingRoleId.Id.ToString, oWrkService.BillingRoleId.Name)
									If COMUtility.DBNull2Nothing(oWrkService.FunctionId) IsNot Nothing Then _
										.OSFunction = New Identity(oWrkService.FunctionId.ToString, oWrkService.FunctionName)
									If COMUtility.DBNull2Nothing(oWrkService.StandardBillingRate) IsNot Nothing Then _
										.mCPVars.SetProperty("StandardBillingRate", DbType.Decimal, oWrkService.StandardBillingRate, "", "", False)
									If COMUtility.DBNull2Nothing(oWrkService.NegotiatedBillingRate) IsNot Nothing Then _
										.NegotiatedBillingRate = oWrkService.NegotiatedBillingRate
									If COMUtility.DBNull2Nothing(oWrkService.StandardCostRate) IsNot Nothing Then _
										.StandardCostRate = oWrkService.StandardCostRate
									If COMUtility.DBNull2Nothing(oWrkService.NegotiatedCostRate) IsNot Nothing Then _
										.NegotiatedCostRate = oWrkService.NegotiatedCostRate
									.StartDate = COMUtility.DBNull2Nothing(oWrkService.StartDate.Date)
									.EndDate = COMUtility.DBNull2Nothing(oWrkService.EndDate.Date)
									If COMUtility.DBNull2Nothing(oWrkService.EstimatedTime) IsNot Nothing Then _
									   .EstimatedTime = oWrkService.EstimatedTime
									.Comments = COMUtility.DBNull2Nothing(oWrkService.Comments)
									If COMUtility.DBNull2Nothing(oWrkService.Cost) IsNot Nothing Then _
									   .Cost = oWrkService.Cost
									If COMUtility.DBNull2Nothing(oWrkService.ResourceId) IsNot Nothing Then _
										.Resource = New Identity(oWrkService.ResourceId.Id.ToString, oWrkService.ResourceId.Name, oWrkService.ResourceId.AlternateName)
									If COMUtility.DBNull2Nothing(oWrkService.ServiceTotal) IsNot Nothing Then _
										.ServiceTotal = oWrkService.ServiceTotal
									If COMUtility.DBNull2Nothing(oWrkService.ResourceCostRate) IsNot Nothing Then _
										.ResourceCostRate = oWrkService.ResourceCostRate
									If COMUtility.DBNull2Nothing(oWrkService.RoleCostRate) IsNot Nothing Then _
										.RoleCostRate = oWrkService.RoleCostRate
									If COMUtility.DBNull2Nothing(oWrkService.BillingOfficeId) IsNot Nothing Then _
								   .BillingOffice = New Identity(oWrkService.BillingOfficeId.Id.ToString, oWrkService.BillingOfficeId.Name)
									If COMUtility.DBNull2Nothing(oWrkService.BOBillRate) IsNot Nothing Then _
								   .BOBillingRate = oWrkService.BOBillRate
									If COMUtility.DBNull2Nothing(oWrkService.BORoleCostRate) IsNot Nothing Then _
								  .BORoleCostRate = oWrkService.BORoleCostRate
									If COMUtility.DBNull2Nothing(oWrkService.BOResCostRate) IsNot Nothing Then _
								   .BOResourceCostRate = oWrkService.BOResCostRate
									If COMUtility.DBNull2Nothing(oWrkService.BOBillCurr) IsNot Nothing Then _
								   .BOBillingCurrency = New Identity(oWrkService.BOBillCurr.Id.ToString, oWrkService.BOBillCurr.Name)
									If COMUtility.DBNull2Nothing(oWrkService.Discount) IsNot Nothing Then _
							   .Discount = oWrkService.Discount
									.IsCapital = COMUtility.DBNull2Nothing(oWrkService.Capital)
								End With
								If Not oApiOppService Is Nothing Then OppServices.Add(oApiOppService)
							Next

						Else ' triggered non-empty Fiscal Period billing office
							' InsertTmpServicesForGrid runs before GetList with the same
							' opportunity, fiscal-period office, user and billing type keys. The
							' user id string from the connection is parsed as a Guid, so a
							' malformed one throws and ends in the Catch block.
							WrkServiceFiscalPeriodEntityList.InsertTmpServicesForGrid(New Guid(sId), _oOpportunityCSLA.FPBillingOfficeId.Id, New Guid(mCPCon.AlbezoUserId), False, _oOpportunityCSLA.BillingType.Id)

							' GetList returns one flat sequence that mixes service rows and their
							' fiscal-period rows, told apart by Type; Services.Count is passed
							' alongside the starting 0.
							Dim _oList = Albezo.BusinessServices.Opportunity.WrkServiceFiscalPeriodEntityList.GetList(New Guid(sId), _oOpportunityCSLA.FPBillingOfficeId.Id, New Guid(mCPCon.AlbezoUserId), 0, _oOpportunityCSLA.Services.Count, False, True, _oOpportunityCSLA.BillingType.Id, "H", True)
							' oApiOppService holds the service being built. It is pushed to
							' OppServices only when the next service row starts or after the loop,
							' so its period rows can be attached first.
							Dim oApiOppService As ApiOppService = Nothing
							For Each oWrkService As WrkServiceFiscalPeriodEntity In _oList

								Dim iType As Integer = 0
								iType = oWrkService.Type
								' Example: rows S1, P1, P2, S2, P3 give S1 with periods P1 and P2,
								' added when S2 arrives, and S2 with P3, added after the loop.
								' Period rows attach to the most recent service row, so the list
								' order decides the grouping.
								Select Case iType
									Case 1 ' services
										If Not oApiOppService Is Nothing Then OppServices.Add(oApiOppService)
										oApiOppService = New ApiOppService
										With oApiOppService

											.ServiceId = COMUtility.ValidatedId(oWrkService.OpportunityServiceId.ToString, False, False)
											.IsFixedFee = COMUtility.DBNull2Nothing(oWrkService.FixedFee)

											If COMUtility.DBNull2Nothing(oWrkService.FixedFeeId) IsNot Nothing Then _
											.FixedFee = New Identity(oWrkService.FixedFeeId.ToString, oWrkService.Deliverable)

											If COMUtility.DBNull2Nothing(oWrkService.BillingRoleId) IsNot Nothing Then _
											.BillingRole = New Identity(oWrkService.BillingRoleId.Id.ToString, oWrkService.BillingRoleId.Name)

											If COMUtility.DBNull2Nothing(oWrkService.FunctionId) IsNot Nothing Then _
											.OSFunction = New Identity(oWrkService.FunctionId.ToString, oWrkService.FunctionId.Name)

											If COMUtility.DBNull2Nothing(oWrkService.StandardBillingRate) IsNot Nothing Then _
											.mCPVars.SetProperty("StandardBillingRate", DbType.Decimal, oWrkService.StandardBillingRate, "", "", False)

											' In this path the negotiated rates come from
											' BillingRate and CostRate, Cost from CostAmount and
											' ServiceTotal from BillingAmount, and the dates from
											' SStartDate and SEndDate.
											If COMUtility.DBNull2Nothing(oWrkService.BillingRate) IsNot Nothing Then _
											.NegotiatedBillingRate = oWrkService.BillingRate

											If COMUtility.DBNull2Nothing(oWrkService.StandardCostRate) IsNot Nothing Then _
											.StandardCostRate = oWrkService.StandardCostRate

											If COMUtility.DBNull2Nothing(oWrkService.CostRate) IsNot Nothing Then _
											.NegotiatedCostRate = oWrkService.CostRate

											.StartDate = COMUtility.DBNull2Nothing(oWrkService.SStartDate.Date)
											.EndDate = COMUtility.DBNull2Nothing(oWrkService.SEndDate.Date)

											If COMUtility.DBNull2Nothing(oWrkService.EstimatedTime) IsNot Nothing Then _
											.EstimatedTime = oWrkService.EstimatedTime

											.Comments = COMUtility.DBNull2Nothing(oWrkService.Comments)

											If COMUtility.DBNull2Nothing(oWrkService.CostAmount) IsNot Nothing Then _
											.Cost = oWrkService.CostAmount

											If COMUtility.DBNull2Nothing(oWrkService.ResourceId) IsNot Nothing Then _
											.Resource = New Identity(oWrkService.ResourceId.Id.ToString, oWrkService.ResourceId.Name, oWrkService.ResourceId.AlternateName)

											If COMUtility.DBNull2Nothing(oWrkService.BillingAmount) IsNot Nothing Then _
											.ServiceTotal = oWrkService.BillingAmount

											If COMUtility.DBNull2Nothing(oWrkService.ResourceCostRate) IsNot Nothing Then _
											.ResourceCostRate = oWrkService.ResourceCostRate

											If COMUtility.DBNull2Nothing(oWrkService.RoleCostRate) IsNot Nothing Then _
											.RoleCostRate = oWrkService.RoleCostRate

											If COMUtility.DBNull2Nothing(oWrkService.BillingOfficeId) IsNot Nothing Then _
											.BillingOffice = New Identity(oWrkService.BillingOfficeId.Id.ToString, oWrkService.BillingOfficeId.Name)

											If COMUtility.DBNull2Nothing(oWrkService.BOBillRate) IsNot Nothing Then _
											.BOBillingRate = oWrkService.BOBillRate

											If COMUtility.DBNull2Nothing(oWrkService.BORoleCostRate) IsNot Nothing Then _
											.BORoleCostRate = oWrkService.BORoleCostRate

											If COMUtility.DBNull2Nothing(oWrkService.BOResCostRate) IsNot Nothing Then _
											.BOResourceCostRate = oWrkService.BOResCostRate

											If COMUtility.DBNull2Nothing(oWrkService.BOBillCurr) IsNot Nothing Then _
											.BOBillingCurrency = New Identity(oWrkService.BOBillCurr.Id.ToString, oWrkService.BOBillCurr.Name)

											If COMUtility.DBNull2Nothing(oWrkService.Discount) IsNot Nothing Then _
											.Discount = oWrkService.Discount

											.IsCapital = COMUtility.DBNull2Nothing(oWrkService.Capital)

										End With

									' Each fiscal-period row carries the effort, rates, amounts
									' and margin for one period of the current service.
									Case 2 ' fiscal periods
										Dim oApiOppServiceFiscalPeriod As New ApiOppServiceFiscalPeriod
										oApiOppServiceFiscalPeriod.Effort = oWrkService.EstimatedTime
										oApiOppServiceFiscalPeriod.BillingRate = oWrkService.BillingRate
										oApiOppServiceFiscalPeriod.CostRate = oWrkService.CostRate
										oApiOppServiceFiscalPeriod.BillingAmount = oWrkService.BillingAmount
										oApiOppServiceFiscalPeriod.CostAmount = oWrkService.CostAmount
										oApiOppServiceFiscalPeriod.Margin = oWrkService.Margin
										With oApiOppServiceFiscalPeriod
											' StartDate and FPStartDate both receive the period's
											' start date, without the time.
											oApiOppServiceFiscalPeriod.StartDate = oWrkService.FPStartDate.Date
											.FPStartDate = oWrkService.FPStartDate.Date
											.FPEndDate = oWrkService.FPEndDate.Date
											' The period goes into FPDistribution of the service
											' built from the preceding service row.
											oApiOppService.FPDistribution.Add(oApiOppServiceFiscalPeriod)
										End With

								End Select

							Next
							' Adds the last service, which no following service row pushed;
							' skipped when the list held no service row.
							If Not oApiOppService Is Nothing Then OppServices.Add(oApiOppService)

						End If

					End If

					' User-defined field values for this opportunity and user are fetched as a
					' string into sxmlUDF through the lookup connected earlier, keyed by the id
					' just copied from the entity.
					sxmlUDF = _oLookup.GetUDF(CPEntity.Opportunity, CPUDFReturnType.Value, Me.OpportunityId, "", mCPCon.AlbezoUserId)

				End With
			Else
				iErr = -7
				mCPEx.SetError(iErr, "", False, "")
			End If

		Catch x As Exception
			' Any exception leaves the return value at 0 and sets error -1, and the exception
			' details go into the local error object.
			iRet = 0
			iErr = -1
			mcpError.CopyError(x, True)
		Finally
			' A nonzero code recorded along the way (-7, -10, -1 or the connection error) is set
			' on mCPEx again before the local errors and logs are merged in; the logs are then
			' written and the clone released.
			If iErr <> 0 Then mCPEx.SetError(iErr, "", False, "")
			Me.mCPEx.CopyError(mcpError, False)
			mcpError.WriteLogs(False)
			mcpError = Nothing
		End Try

		Return iRet

	End Function


End Class
