/*
 * Represents one working-copy expense row of an opportunity, stored in OpportunityWrkExpenses, as
 * a CSLA business object with validation rules and its own data access. Static factories route
 * through the DataPortal to create a blank object, copy an existing row in the database, fetch one
 * row by id, or delete one. Fetching loads the row, works out CurrentStartDate from billing office
 * dates, checks rules and keeps a clone in OriginalExpenseEntity so the data-change rule can
 * compare against it. PropertyHasChanged raises a private flag that makes that rule run its checks
 * at all. Inserting and copying first shift RowNum of the same opportunity and user up by one to
 * open a slot, and each root save, copy or delete runs its SQL inside one transaction that is
 * rolled back and rethrown on any exception.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq.Expressions;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.MetaDataV2;
using Albezo.WebApi.Models.Opportunity;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Opportunity
{
	/// <summary> 
	/// This is a generated <see cref="WrkExpenseEntity"/> business object.
	/// This class is a root business object.
	/// </summary>
	[Serializable]
	public class WrkExpenseEntity : CPBusinessBase<WrkExpenseEntity>, IMetadata
	{
		// We need this to force the metadata to load
		public MetaDataEntityList MetaData => new MetadataCache().Get("WrkExpenseEntity");

		/// <summary>
		/// Registered with a default of true, so new objects save fiscal periods unless told
		/// otherwise; it gates SaveExpenseFiscalPeriods on insert and update and the first date
		/// check in CheckDates.
		/// </summary>
		public bool SaveFiscalPeriod
		{
			get
			{
				return this.GetProperty(SaveFiscalPeriodProperty);
			}
			set
			{
				this.SetProperty(SaveFiscalPeriodProperty, value);
			}
		}

		/// <summary>
		/// Set only at the end of DataPortal_Fetch to a clone of the freshly loaded object; objects
		/// made by the create paths leave it null, which makes CheckDates pass without checking
		/// anything.
		/// </summary>
		public WrkExpenseEntity OriginalExpenseEntity
		{
			get
			{
				return this.GetProperty(OriginalExpenseEntityProperty);
			}
			set
			{
				this.SetProperty(OriginalExpenseEntityProperty, value);
			}
		}

		/// <summary>
		/// Lower date boundary used by CheckDates; filled by LoadCurrentStartDate from either the
		/// billing office start or the current fiscal period start.
		/// </summary>
		public SmartDate CurrentStartDate
		{
			get
			{
				return this.GetProperty(CurrentStartDateProperty);
			}
			set
			{
				this.SetProperty(CurrentStartDateProperty, value);
			}
		}

		public bool EditPastFiscal
		{
			get
			{
				return this.GetProperty(EditPastFiscalProperty);
			}
			set
			{
				this.SetProperty(EditPastFiscalProperty, value);
			}
		}

		/// <summary>
		/// Filled only by LoadCurrentStartDate from the billing office date range; CurrentStartDate
		/// copies it when EditPastFiscal is true.
		/// </summary>
		public SmartDate BillingOfficeStartDate
		{
			get
			{
				return this.GetProperty(BillingOfficeStartDateProperty);
			}
			set
			{
				this.SetProperty(BillingOfficeStartDateProperty, value);
			}
		}

		/// <summary>
		/// Comes from the joined Opportunity row at fetch time; when it is empty the date range
		/// rule passes and no fiscal periods are saved on insert or update.
		/// </summary>
		public IdentityField<Guid?> FPBillingOfficeId
		{
			get
			{
				return this.GetProperty(FPBillingOfficeIdProperty);
			}
			set
			{
				this.SetProperty(FPBillingOfficeIdProperty, value);
			}
		}



		/// <summary>
		/// Gets the OpportunityExpensesId.
		/// </summary>
		public Guid OpportunityExpensesId
		{
			get
			{
				return this.GetProperty(OpportunityExpensesIdProperty);
			}
			// This id is the key used in the WHERE clauses of fetch, update and the delete
			// procedure.
			set
			{
				this.SetProperty(OpportunityExpensesIdProperty, value);
			}
		}

		/// <summary>
		/// Gets the OpportunityId.
		/// </summary>
		public Guid OpportunityId
		{
			get
			{
				return this.GetProperty(OpportunityIdProperty);
			}
			set
			{
				this.SetProperty(OpportunityIdProperty, value);
			}
		}

		/// <summary>
		/// Gets the CategoryId.
		/// </summary>
		public Guid CategoryId
		{
			get
			{
				return this.GetProperty(CategoryIdProperty);
			}
			set
			{
				this.SetProperty(CategoryIdProperty, value);
			}
		}

		/// <summary>
		/// Gets the CategoryDescription.
		/// </summary>
		public string CategoryDescription
		{
			get
			{
				return this.GetProperty(CategoryDescriptionProperty);
			}
			set
			{
				this.SetProperty(CategoryDescriptionProperty, value);
			}
		}

		/// <summary>
		/// Gets the ExpenseTypeId.
		/// </summary>
		public Guid? ExpenseTypeId
		{
			get
			{
				return this.GetProperty(ExpenseTypeIdProperty);
			}
			set
			{
				this.SetProperty(ExpenseTypeIdProperty, value);
			}
		}


		/// <summary>
		/// Gets the ExpenseTypeDescription.
		/// </summary>
		public string ExpenseTypeDescription
		{
			get
			{
				return this.GetProperty(ExpenseTypeDescriptionProperty);
			}
			set
			{
				this.SetProperty(ExpenseTypeDescriptionProperty, value);
			}
		}

		/// <summary>
		/// Gets the ExpenseDate.
		/// </summary>
		public SmartDate ExpenseDate
		{
			get
			{
				return this.GetProperty(ExpenseDateProperty);
			}
			// Setting it through SetProperty reruns ExpenseDateWithinBODateRangeRule and, via
			// PropertyHasChanged, arms the data-change rule.
			set
			{
				this.SetProperty(ExpenseDateProperty, value);
			}
		}

		/// <summary>
		/// Gets the Quantity.
		/// </summary>
		public decimal Quantity
		{
			get
			{
				return this.GetProperty(QuantityProperty);
			}
			// Changing Quantity arms the data-change rule; a negative Quantity is rejected only
			// when UnitCost is negative too.
			set
			{
				this.SetProperty(QuantityProperty, value);
			}
		}


		/// <summary>
		/// Gets the UnitCost.
		/// </summary>
		public decimal UnitCost
		{
			get
			{
				return this.GetProperty(UnitCostProperty);
			}
			// Changing UnitCost arms the data-change rule; see CheckDates for the sign check it
			// takes part in.
			set
			{
				this.SetProperty(UnitCostProperty, value);
			}
		}


		/// <summary>
		/// Gets the Billable
		/// </summary>
		public bool Billable
		{
			get
			{
				return this.GetProperty(BillableProperty);
			}
			set
			{
				this.SetProperty(BillableProperty, value);
			}
		}



		/// <summary>
		/// Gets the ExpenseMultiplier.
		/// </summary>
		public decimal ExpenseMultiplier
		{
			get
			{
				return this.GetProperty(ExpenseMultiplierProperty);
			}
			// A MinValueRule with 0.00 rejects any negative multiplier, so -0.5 fails while 0
			// passes.
			set
			{
				this.SetProperty(ExpenseMultiplierProperty, value);
			}
		}


		public bool Capital
		{
			get
			{
				return this.GetProperty(CapitalProperty);
			}
			set
			{
				this.SetProperty(CapitalProperty, value);
			}
		}

		public bool ManualRecord
		{
			get
			{
				// A copied row always gets 0 here, whatever the source row held.
				return this.GetProperty(ManualRecordProperty);
			}
			set
			{
				this.SetProperty(ManualRecordProperty, value);
			}
		}

		public bool DistributeEvenly
		{
			get
			{
				// Update saves fiscal periods only when this is true; a copied row always gets 0.
				return this.GetProperty(DistributeEvenlyProperty);
			}
			set
			{
				this.SetProperty(DistributeEvenlyProperty, value);
			}
		}

		/// <summary>
		/// Gets the UserAction.
		/// </summary>
		public string UserAction
		{
			get
			{
				return this.GetProperty(UserActionProperty);
			}
			// Insert ignores this value and always writes "I"; the copy also writes 'I'; only
			// Child_Update writes the value held here.
			set
			{
				this.SetProperty(UserActionProperty, value);
			}
		}

		/// <summary>
		/// Gets the UserResourceId.
		/// </summary>
		public Guid UserResourceId
		{
			get
			{
				return this.GetProperty(UserResourceIdProperty);
			}
			// Together with OpportunityId this scopes the RowNum shift on insert, and it is part
			// of the update WHERE, so an update only touches a row owned by this user.
			set
			{
				this.SetProperty(UserResourceIdProperty, value);
			}
		}



		/// <summary>
		/// Gets the RowNum.
		/// </summary>
		public int RowNum
		{
			get
			{
				return this.GetProperty(RowNumProperty);
			}
			// Position among the rows of the same opportunity and user; inserting at RowNum n
			// pushes every row at n or above up by one.
			set
			{
				this.SetProperty(RowNumProperty, value);
			}
		}

		public  string Comments
		{
			get
			{
				// Limited to 255 characters and checked by ValidateSpecialCharRule, both captioned
				// from page content "79884".
				return this.GetProperty(CommentsProperty);
			}
			set
			{
				this.SetProperty(CommentsProperty, value);
			}
		}

		public  bool IsLinkedToFundingSource
		{
			get
			{
				// Read from the row and written back on insert and update, but the copy SQL does
				// not list this column.
				return this.GetProperty(IsLinkedToFundingSourceProperty);
			}
			set
			{
				this.SetProperty(IsLinkedToFundingSourceProperty, value);
			}
		}

		/// <summary>
		/// Base rules are added first, then the rules loaded for this entity name and the listed
		/// page content keys.
		/// </summary>
		protected override void AddBusinessRules()
		{
			// allow our base object to add any rules
			base.AddBusinessRules();

			// add any rules for this business object below
			//use base.BusinessRules.AddRule in order to add rules defined via metadata and perform special add processing

			var pageContentIds = new MobileList<string> { "70013", "79878", "79874", "79884", "79875", "79877", "79883", "79879", "79882" };
			// The loader returns the page content strings used as rule captions and the metadata
			// used for metadata-driven rules; both may be null.
			var ruleResults = BusinessRulesLoaderCommand.Execute(pageContentIds, "WrkExpenseEntity");
			AddRules(ruleResults.PageContent, ruleResults.MetaData);
		}

		/// <summary>
		/// Add the backend validation rule
		/// </summary>
		/// <param name="pc">Page content resource strings</param>
		/// <param name="metaData">The metadata collection</param>
		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
		{
			// set the rules from the metadata
			if (metaData != null)
			{
				// Metadata rules are added in backend validation mode before the hand-written
				// rules below.
				metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager, CPMetadataMode.BackendValidation);
			}

			// With no page content none of the rules below are added, including the two custom
			// rules defined in this class.
			if (pc != null)
			{
				// The three Guid required rules pass the same third argument "60055"; captions
				// come from the page content keys given.
				this.BusinessRules.AddRule(new GuidRequiredRule(OpportunityIdProperty, pc.GetPageContentValue("X-OpportunityId"), "60055"));
				this.BusinessRules.AddRule(new GuidRequiredRule(CategoryIdProperty, pc.GetPageContentValue("79874"), "60055"));
				this.BusinessRules.AddRule(new GuidRequiredRule(UserResourceIdProperty, pc.GetPageContentValue("X-UserResourceId"), "60055"));
				this.BusinessRules.AddRule(new DateRequiredRule(ExpenseDateProperty, pc.GetPageContentValue("79878")));
				this.BusinessRules.AddRule(new StringMaxLengthRule(CommentsProperty, pc.GetPageContentValue("79884"), 255));
				this.BusinessRules.AddRule(new ValidateSpecialCharRule(CommentsProperty, pc.GetPageContentValue("79884"), "96211"));
				// The caption is an empty string here, and "70013" is the key passed alongside it.
				this.BusinessRules.AddRule(new MinValueRule<decimal>(ExpenseMultiplierProperty, string.Empty, "70013", 0.00m));
				// The two-argument constructor is used, so "79878" is the field caption and the
				// message key is fixed at "70162".
				this.BusinessRules.AddRule(new ExpenseDateWithinBODateRangeRule(ExpenseDateProperty, "79878"));
				// No primary property is given, so the errors this rule adds are not bound to any
				// single property.
				this.BusinessRules.AddRule(new ExpenseEntityDataChangeRule(null, string.Empty));
			}
		}
		public WrkExpenseEntity()
        {
			// Switches off the IEditableObject handling, so data binding does not drive BeginEdit
			// and CancelEdit on this object.
			this.DisableIEditableObject = true;
		}
		/// <summary> 
		/// Gets the <see cref="WrkExpenseEntity"/> List child from the user object.
		/// </summary>
		internal static WrkExpenseEntity GetItem(CPSafeDataReader reader)
		{
			// FetchChild leads to Child_Fetch, which reads the row the caller's reader is
			// currently positioned on.
			return DataPortal.FetchChild<WrkExpenseEntity>(reader);
		}

		public static WrkExpenseEntity NewWrkExpense(Guid opportunityId)
		{
			// A new random expense id is generated; otherwise this is the same as the two-id
			// overload.
			var criteria = new CriteriaCreateExpenseEntity(opportunityId, Guid.NewGuid());
			// Routes to the CriteriaCreateExpenseEntity overload of DataPortal_Create, which only
			// loads the two ids and checks rules without touching the database.
			return DataPortal.Create<WrkExpenseEntity>(criteria);
		}

		/// <summary>
		/// Lets the caller choose the expense id so it is known before the object exists.
		/// </summary>
		public  static WrkExpenseEntity NewWrkExpense(Guid opportunityId, Guid newWrkExpenseId)
		{
			var criteria = new CriteriaCreateExpenseEntity(opportunityId, newWrkExpenseId);
			return DataPortal.Create<WrkExpenseEntity>(criteria);
		}

		/// <summary>
		/// Copies an existing expense entity into a new one.
		/// </summary>
		public static WrkExpenseEntity CopyWrkExpense(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, Guid opportunityExpenseId, Guid newOpportunityExpenseId, int rowNum, bool copyAssociation)
		{
			// The copy SQL takes the user from the LoggedInUser entry of GlobalContext, not from
			// resourceId.
			var criteria = new CriteriaCopyExpense(opportunityId, fpBillingOfficeId, resourceId, opportunityExpenseId, newOpportunityExpenseId, rowNum, copyAssociation);
			// Routes to the CriteriaCopyExpense overload of DataPortal_Create, which performs the
			// whole copy in one transaction before returning.
			return DataPortal.Create<WrkExpenseEntity>(criteria);
		}

		/// <summary>
		/// Gets an existing expense entity.
		/// </summary>
		public static WrkExpenseEntity GetWrkExpense(Guid id)
		{
			// Throws RecordNotFoundException when no row has this id.
			return DataPortal.Fetch<WrkExpenseEntity>(new SingleCriteria<WrkExpenseEntity, Guid>(id));
		}

		/// <summary>
		/// Deletes an expenses.
		/// </summary>
		public static void DeleteWrkExpense(Guid opportunityId, Guid expenseId,Guid userId)
		{
			// Routes to DataPortal_Delete, which loads the three keys and then runs the same
			// delete as DataPortal_DeleteSelf.
			DataPortal.Delete<WrkExpenseEntity>(new CriteriaDeleteExpense(opportunityId, expenseId, userId));
		}


		/// <summary>
		/// The third argument is the default value, so SaveFiscalPeriod starts as true.
		/// </summary>
		public static readonly PropertyInfo<bool> SaveFiscalPeriodProperty = RegisterProperty<bool>(c => c.SaveFiscalPeriod, string.Empty, true);
		public static readonly PropertyInfo<WrkExpenseEntity> OriginalExpenseEntityProperty = RegisterProperty<WrkExpenseEntity>(c => c.OriginalExpenseEntity);
		public static readonly PropertyInfo<SmartDate> CurrentStartDateProperty = RegisterProperty<SmartDate>(c => c.CurrentStartDate);
		public static readonly PropertyInfo<bool> EditPastFiscalProperty = RegisterProperty<bool>(c => c.EditPastFiscal);
		public static readonly PropertyInfo<SmartDate> BillingOfficeStartDateProperty = RegisterProperty<SmartDate>(c => c.BillingOfficeStartDate);		
		/// <summary>
		/// The wrapper exposes IsEmpty, Id and DBValue, which the rules and fiscal period save use
		/// instead of the raw Guid.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> FPBillingOfficeIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.FPBillingOfficeId);
		/// <summary>
		/// The _opportunity expenses identifier property
		/// </summary>
		public static readonly PropertyInfo<Guid> OpportunityExpensesIdProperty =
			RegisterProperty<Guid>(p => p.OpportunityExpensesId);

		/// <summary>
		/// The _opportunity identifier property
		/// </summary>
		public static readonly PropertyInfo<Guid> OpportunityIdProperty =
			RegisterProperty<Guid>(p => p.OpportunityId);

		/// <summary>
		/// The _category resource identifier property
		/// </summary>
		public static readonly PropertyInfo<Guid> CategoryIdProperty =
			RegisterProperty<Guid>(p => p.CategoryId);

		/// <summary>
		/// The _category name property
		/// </summary>
		public static readonly PropertyInfo<string> CategoryDescriptionProperty =
			RegisterProperty<string>(p => p.CategoryDescription);

		/// <summary>
		/// The _expense type resource identifier property
		/// </summary>
		public static readonly PropertyInfo<Guid?> ExpenseTypeIdProperty =
			RegisterProperty<Guid?>(p => p.ExpenseTypeId);

		/// <summary>
		/// The _expense type name property
		/// </summary>
		public static readonly PropertyInfo<string> ExpenseTypeDescriptionProperty =
			RegisterProperty<string>(p => p.ExpenseTypeDescription);

		/// <summary>
		/// The _expense date property
		/// </summary>
		public static readonly PropertyInfo<SmartDate> ExpenseDateProperty =
			RegisterProperty<SmartDate>(p => p.ExpenseDate);

		/// <summary>
		/// The _quantity property
		/// </summary>
		public static readonly PropertyInfo<decimal> QuantityProperty =
			RegisterProperty<decimal>(p => p.Quantity);

		/// <summary>
		/// The _unit cost property
		/// </summary>
		public static readonly PropertyInfo<decimal> UnitCostProperty =
			RegisterProperty<decimal>(p => p.UnitCost);

		/// <summary>
		/// The _billable property property
		/// </summary>
		public static readonly PropertyInfo<bool> BillableProperty =
			RegisterProperty<bool>(p => p.Billable);

		/// <summary>
		/// The _expense multiplier property
		/// </summary>
		public static readonly PropertyInfo<decimal> ExpenseMultiplierProperty =
			RegisterProperty<decimal>(p => p.ExpenseMultiplier);

		/// <summary>
		/// The _capital property
		/// </summary>
		public static readonly PropertyInfo<bool> CapitalProperty =
			RegisterProperty<bool>(p => p.Capital);

		public static readonly PropertyInfo<bool> ManualRecordProperty =
			RegisterProperty<bool>(p => p.ManualRecord);

		public static readonly PropertyInfo<bool> DistributeEvenlyProperty =
			RegisterProperty<bool>(p => p.DistributeEvenly);

		/// <summary>
		/// The _user action property
		/// </summary>
		public static readonly PropertyInfo<string> UserActionProperty =
			RegisterProperty<string>(p => p.UserAction);

		/// <summary>
		/// The _user resource identifier property
		/// </summary>
		public static readonly PropertyInfo<Guid> UserResourceIdProperty =
			RegisterProperty<Guid>(p => p.UserResourceId);

		/// <summary>
		/// The _row number property
		/// </summary>
		public static readonly PropertyInfo<int> RowNumProperty =
			RegisterProperty<int>(p => p.RowNum);

		/// <summary>
		/// The _comments property
		/// </summary>
		public static readonly PropertyInfo<string> CommentsProperty =
			RegisterProperty<string>(p => p.Comments);

		/// <summary>
		/// The _is linked to funding source property
		/// </summary>
		public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty =
			RegisterProperty<bool>(p => p.IsLinkedToFundingSource);

		/// <summary>
		/// Expenses entry rule
		/// </summary>
		private class ExpenseDateWithinBODateRangeRule : CPBusinessRule
		{
			/// <summary>
			/// The message key is fixed at "70162"; listing the primary property as input makes the
			/// rule rerun whenever ExpenseDate changes.
			/// </summary>
			public ExpenseDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string fieldCaption)
				: base(primaryProperty, "70162", fieldCaption)
			{
				// This is a default behavior...
				this.InputProperties = new List<IPropertyInfo> { primaryProperty };
			}

			/// <summary>
			/// Lets the caller pick the message key and API error code instead of the fixed
			/// "70162".
			/// </summary>
			public ExpenseDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
				: base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				// This is a default behavior...
				this.InputProperties = new List<IPropertyInfo> { primaryProperty };
			}

			private const string DEFAULT_PAGECONTENTID = "70162";

			/// <summary>
			/// An expense passes when no billing office is set or its date lies inside the office's
			/// start and end dates, both ends included.
			/// </summary>
			protected override void Execute(IRuleContext context)
			{
			
                WrkExpenseEntity wrkExpenseObj = (WrkExpenseEntity)context.Target;
                bool isWithinDateRange = false;
                // With no billing office there is no range to check, so the date is accepted.
                if (!wrkExpenseObj.FPBillingOfficeId.IsEmpty)
                {
                    // Billing office dates are looked up each time the rule runs, so every
                    // ExpenseDate change costs one lookup.
                    var dates = OpportunityCommand.GetBillingOfficeDates(wrkExpenseObj.FPBillingOfficeId.Id.Value);
                    var startDate = dates.StartDate;
                    var endDate = dates.EndDate;
                    // Inclusive on both ends: with a range from day 1 to day 30, an expense on day
                    // 30 passes and one on day 31 fails.
                    isWithinDateRange = wrkExpenseObj.ExpenseDate >= startDate && wrkExpenseObj.ExpenseDate <= endDate ? true : false;
                }
                else
                {
                    isWithinDateRange = true;
                }

                if (!isWithinDateRange)
				{
					// The message text is resolved from the rule's page content key at the time of
					// failure.
					var resource = PageContentNameValueList.GetStrings(base.PageContentId);
					string validationMessage = resource.GetPageContentValue(base.PageContentId);
                    // The error is attached to ExpenseDate, the rule's primary property.
                    context.AddErrorResult(this.PrimaryProperty,validationMessage);
				}
			}
		}

		/// <summary>
		/// Expenses entry rule
		/// </summary>
		private class ExpenseEntityDataChangeRule : CPBusinessRule
		{
			/// <summary>
			/// Fixes the message key at "70163"; AddRules passes null as the primary property.
			/// </summary>
			public ExpenseEntityDataChangeRule(IPropertyInfo primaryProperty, string fieldCaption)
				: base(primaryProperty, "70163", fieldCaption)
			{
			}

			public ExpenseEntityDataChangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
				: base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
			}

			private const string DEFAULT_PAGECONTENTID = "70163";

			/// <summary>
			/// Validates whether the item is within the start and end date for completed fiscal periods
			/// and that the quantity and unit cost are not both negative
			/// </summary>
			/// <param name="obj">The expense entity</param>
			/// <param name="pageContentId">The message to return as output parameter</param>
			/// <returns>Whether the expense entity is valid</returns>
			private bool CheckDates(WrkExpenseEntity obj, ref string pageContentId)
			{
				var startDate = obj.CurrentStartDate;
				// Objects that were not fetched have no original, so even the negative amount
				// check is skipped for them.
				if (obj.OriginalExpenseEntity == null) {
					return true;
				}
				//If the expense date is in the last completed period and it does not allow editing previous periods
				if (obj.ExpenseDate < startDate && !obj.EditPastFiscal && obj.SaveFiscalPeriod) {
					pageContentId = DEFAULT_PAGECONTENTID;
					return false;
				}

				//If the expense entry is editing an existing item and the date has been changed then validate
				//that the date is within or to the right of the current fiscal period
				if (obj.OriginalExpenseEntity.ExpenseDate != obj.ExpenseDate && obj.ExpenseDate < startDate && !obj.EditPastFiscal) {
					pageContentId = "70015";
					return false;
				}

				// Only both negative fails: Quantity -2 with UnitCost 5 passes, Quantity -2 with
				// UnitCost -5 fails.
				if (obj.UnitCost < 0.00m && obj.Quantity < 0.00m) {
					pageContentId = "70012";
					return false;
				}

				return true;
			}
			/// <summary>
			/// Runs the checks only after PropertyHasChanged has set the flag; nothing in this
			/// class clears it, so after the first qualifying edit every later run checks.
			/// </summary>
			protected override void Execute(IRuleContext context)
			{
				var target = (WrkExpenseEntity)context.Target;
				if (target.changeRule_Changed)
				{
					string validationMessage = string.Empty;
					if (CheckDates(target, ref validationMessage) == false)
					{
						// The ref string holds a page content key, not text; it is turned into the
						// message here.
						var resource = PageContentNameValueList.GetStrings(validationMessage);
						string ValidationMessage = resource.GetPageContentValue(validationMessage);
						// Added without a property, so the error belongs to the object as a whole.
						context.AddErrorResult(ValidationMessage);
					}
				}
			}
		}
		/// <summary>
		/// The _changeRuleChanged property
		/// </summary>
		private bool changeRule_Changed;

		#region Children

		/// <summary>
		/// Has no body, so the calls to it in the create and fetch paths do nothing.
		/// </summary>
		protected void InitializeLists()
		{
		}
		#endregion

		#region Static Factory Methods

		/// <summary>
		/// Creates a new <see cref="WrkExpenseEntity"/> session object.
		/// </summary>
		/// <param name="criteria">The opportunity criteria</param>
		[RunLocal]
		protected void Child_Create(SingleCriteria<WrkExpenseEntity, OpportunityEntity> criteria)
		{
			// Used when the object is created as a child of an opportunity; the opportunity id
			// comes from the entity in the criteria.
			this.InitializeIdentityFields();
			this.InitializeLists();
			this.LoadProperty(OpportunityIdProperty, criteria.Value.OpportunityId);
			// Each child create gets a fresh random expense id.
			this.LoadProperty(OpportunityExpensesIdProperty, Guid.NewGuid());

			//Check rules
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Copies the fiscal period rows of the source expense to the new id through a stored
		/// procedure, with item type "E".
		/// </summary>
		private void SaveExpenseFiscalPeriods(DbTransaction tx, CriteriaCopyExpense criteria)
		{
			var db = CPUtilities.CreateDatabase();
			using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_CopyItemsTmpFiscalPeriods"))
			{
				// Enlisting in the caller's transaction makes this step commit or roll back
				// together with the rest of the copy.
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;

				db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
				db.AddInParameter(cmd, "@SourceItemId", DbType.Guid, criteria.OpportunityExpenseId);
				db.AddInParameter(cmd, "@NewItemId", DbType.Guid, criteria.NewOpportunityExpenseId);
				db.AddInParameter(cmd, "@ItemType", DbType.String, "E"); // Expense

				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Saves fiscal periods for this object's own ids, billing office and user, in the caller's
		/// transaction.
		/// </summary>
		private void SaveExpenseFiscalPeriods(DbTransaction tx)
		{
			var db = CPUtilities.CreateDatabase();
			using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_SaveTmpExpFiscalPeriods"))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;
				db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, this.ReadProperty(OpportunityIdProperty));
				db.AddInParameter(cmd, "@OpportunityExpensesId", DbType.Guid, this.ReadProperty(OpportunityExpensesIdProperty));
				// DBValue turns the identity field into a value the parameter can carry when no
				// office is set.
				db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, this.ReadProperty(FPBillingOfficeIdProperty).DBValue);
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.ReadProperty(UserResourceIdProperty));
				// The boolean is sent as an Int32 parameter.
				db.AddInParameter(cmd, "@bAddPastFP", DbType.Int32, this.ReadProperty(EditPastFiscalProperty));
				cmd.ExecuteNonQuery();
			}
		}


		/// <summary>
		/// Creates a new <see cref="WrkExpenseEntity"/> session object.
		/// </summary>
		/// <param name="criteria">The opportunity and expense ids</param>
		[RunLocal]
		protected void DataPortal_Create(CriteriaCreateExpenseEntity criteria)
		{
			// Marked RunLocal and does no database work; it only loads the two ids and checks
			// rules.
			this.InitializeIdentityFields();
			this.InitializeLists();
			this.LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
			this.LoadProperty(OpportunityExpensesIdProperty, criteria.OpportunityExpenseId);

			//Check rules
			BusinessRules.CheckRules();
		}
		/// <summary>
		/// Inserts a new row by selecting the source row under the new id; ManualRecord and
		/// DistributeEvenly become 0, UserAction becomes 'I', the user becomes the logged-in user,
		/// and RowNum is taken from the source row.
		/// </summary>
		private void CopyOpportunityWrkExpense(DbTransaction tx, CriteriaCopyExpense criteria)
		{
			var db = CPUtilities.CreateDatabase();
			var sql = new StringBuilder();
			sql.Append("INSERT INTO OpportunityWrkExpenses(OpportunityExpensesId, OpportunityId, CategoryId, ");
			sql.Append("    ExpenseTypeId, ExpenseDate, Quantity, UnitCost, Billable, ExpenseMultiplier, Capital, ");
			sql.Append("    ManualRecord, DistributeEvenly, UserAction, UserResourceId, RowNum, Comments) ");
			sql.Append("    SELECT @NewOpportunityExpensesId, OpportunityId, CategoryId, ExpenseTypeId, ExpenseDate, Quantity, UnitCost, ");
			sql.Append("        Billable, ExpenseMultiplier, Capital, 0, 0, 'I', @UserResourceId, RowNum, Comments ");
			// The source is read with NOLOCK.
			sql.Append("        FROM dbo.OpportunityWrkExpenses WITH (NOLOCK) ");
			// The source must belong to the logged-in user; if it does not, no row is inserted and
			// no error is raised.
			sql.Append("        WHERE OpportunityExpensesId = @OpportunityExpensesId and OpportunityId=@OpportunityId and UserResourceId=@UserResourceId");
			using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;


				db.AddInParameter(cmd, "@NewOpportunityExpensesId", DbType.Guid, criteria.NewOpportunityExpenseId);
				// If the LoggedInUser entry is missing, ToString throws; a value that is not a
				// Guid makes the Guid constructor throw, and either aborts the copy.
				db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
				db.AddInParameter(cmd, "@RowNum", DbType.Int32, criteria.RowNum);
				db.AddInParameter(cmd, "@OpportunityExpensesId", DbType.Guid, criteria.OpportunityExpenseId);
				db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);

				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Copies the associations of the source expense to the new id through a stored procedure,
		/// with item "E".
		/// </summary>
		private void CopyExpenseAssociation(DbTransaction tx, CriteriaCopyExpense criteria)
		{
			var db = CPUtilities.CreateDatabase();
			using (var cmd = CPUtilities.GetStoredProcCommand(db, "IP_CopyOppItemsAssociation"))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;

				db.AddInParameter(cmd, "@OldId", DbType.Guid, criteria.OpportunityExpenseId);
				db.AddInParameter(cmd, "@NewId", DbType.Guid, criteria.NewOpportunityExpenseId);
				db.AddInParameter(cmd, "@Item", DbType.String, "E");// Item is expense = E

				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Copies a new <see cref="WrkExpenseEntity"/> session object.
		/// </summary>
		/// <param name="criteria">The ids of the source and new expense and the copy options</param>
		protected void DataPortal_Create(CriteriaCopyExpense criteria)
		{
			// Performs the copy in the database: shift RowNum, copy the row, optionally copy
			// fiscal periods, optionally copy associations, all in one transaction.
			this.InitializeIdentityFields();
			this.InitializeLists();
			var db = CPUtilities.CreateDatabase();
			using (var conn = (SqlConnection)db.CreateConnection())
			{
				conn.Open();
				// One transaction covers all four steps so a failure in any step leaves none of
				// them applied.
				var tx = conn.BeginTransaction();
				try
				{
					var sql = new StringBuilder();
					// Opens a slot at criteria.RowNum: for rows numbered 1, 2, 3 and RowNum 2 they
					// become 1, 3, 4.
					sql.Append("UPDATE OpportunityWrkExpenses SET RowNum = RowNum + 1 ");
					sql.Append("WHERE OpportunityId  =@OpportunityId ");
					sql.Append("AND UserResourceId = @UserResourceId AND RowNum >= @RowNum");
					using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
					{
						cmd.Connection = tx.Connection;
						cmd.Transaction = tx;

						db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
						db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
						db.AddInParameter(cmd, "@RowNum", DbType.Int32, criteria.RowNum);

						cmd.ExecuteNonQuery();
					}
					CopyOpportunityWrkExpense(tx, criteria);
					// Guid.Empty here means no billing office, so no fiscal periods are copied.
					if (!criteria.FPBillingOfficeId.Equals(Guid.Empty))
					{
						SaveExpenseFiscalPeriods(tx, criteria);
					}
					// Associations are copied only when the caller asked for them.
					if (criteria.CopyAssociation)
					{
						CopyExpenseAssociation(tx, criteria);
					}
					// Committed only after every step has succeeded.
					tx.Commit();
				}
				catch (Exception)
				{
					// Any failure rolls back every step and the exception is rethrown unchanged.
					tx.Rollback();
					throw;
				}
				conn.Close();
			}

			//Check rules
			BusinessRules.CheckRules();
		}
		#endregion

		#region Data Access

		/// <summary> 
		/// Loads a <see cref="WrkExpenseEntity"/> object from the database, based on given criteria.
		/// </summary>
		/// <param name="reader">The data reader positioned on the expense row.</param>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Loads from the reader's current row, then checks rules; unlike DataPortal_Fetch it
			// sets no CurrentStartDate or OriginalExpenseEntity.
			this.InitializeIdentityFields();
			this.InitializeLists();
			this.Fetch(reader);
			//Check rules
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Column names must match the reader's columns, including the aliases CategoryDesc and
		/// ExpenseTypeDesc used by the fetch query.
		/// </summary>
		private void Fetch(CPSafeDataReader reader)
		{
			LoadProperty(OpportunityExpensesIdProperty, reader.GetGuid("OpportunityExpensesId"));
			LoadProperty(OpportunityIdProperty, reader.GetGuid("OpportunityId"));
			LoadProperty(CategoryIdProperty, reader.GetGuid("CategoryId"));
			LoadProperty(CategoryDescriptionProperty, reader.GetString("CategoryDesc"));
			LoadProperty(ExpenseTypeIdProperty, reader.GetNullableGuid("ExpenseTypeId"));
			LoadProperty(ExpenseTypeDescriptionProperty, reader.GetString("ExpenseTypeDesc"));
			LoadProperty(ExpenseDateProperty, reader.GetSmartDate("ExpenseDate"));
			LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
			LoadProperty(UnitCostProperty, reader.GetDecimal("UnitCost"));
			LoadProperty(BillableProperty, reader.GetBoolean("Billable"));
			LoadProperty(ExpenseMultiplierProperty, reader.GetDecimal("ExpenseMultiplier"));
			LoadProperty(CapitalProperty, reader.GetBoolean("Capital"));
			LoadProperty(ManualRecordProperty, reader.GetBoolean("ManualRecord"));
			LoadProperty(DistributeEvenlyProperty, reader.GetBoolean("DistributeEvenly"));
			LoadProperty(UserActionProperty, reader.GetString("UserAction"));
			LoadProperty(UserResourceIdProperty, reader.GetGuid("UserResourceId"));
			LoadProperty(RowNumProperty, reader.GetInt32("RowNum"));
			LoadProperty(CommentsProperty, reader.GetString("Comments"));
			LoadProperty(IsLinkedToFundingSourceProperty, reader.GetBoolean("IsLinkedToFundingSource"));
			// The billing office id comes from the joined Opportunity table and may be absent,
			// hence the nullable identity field.
			LoadProperty(FPBillingOfficeIdProperty, reader.GetNullableIdentityField("FPBillingOfficeId"));
		}

		/// <summary> 
		/// Loads a <see cref="WrkExpenseEntity"/> object from the database, based on given criteria.
		/// </summary>
		/// <param name="criteria">The opportunity expense Id.</param>
		protected void DataPortal_Fetch(SingleCriteria<WrkExpenseEntity, Guid> criteria)
		{
			
			// Reads the row with its category and type names, computes the fiscal start date,
			// checks rules and keeps a snapshot for change checks.
			this.InitializeIdentityFields();
			this.InitializeLists();

			var db = CPUtilities.CreateDatabase();
			var sql = new StringBuilder();
			sql.Append("SELECT  e.OpportunityExpensesId, ");
			sql.Append("		e.OpportunityId, ");
			sql.Append("		e.CategoryId, ");
			sql.Append("        ec.Name AS CategoryDesc, ");
			sql.Append("		e.ExpenseTypeId, ");
			sql.Append("        et.Description AS ExpenseTypeDesc, ");
			sql.Append("		e.ExpenseDate, ");
			sql.Append("		e.Quantity, ");
			sql.Append("		e.UnitCost, ");
			sql.Append("		e.Billable, ");
			sql.Append("		e.ExpenseMultiplier, ");
			sql.Append("		e.Capital, ");
			sql.Append("		e.ManualRecord, ");
			sql.Append("		e.DistributeEvenly, ");
			sql.Append("		e.UserAction, ");
			sql.Append("		e.UserResourceId, ");
			sql.Append("		e.RowNum, ");
			sql.Append("		e.Comments, ");
			sql.Append("		e.IsLinkedToFundingSource, ");
			sql.Append("		o.FPBillingOfficeId ");
			sql.Append("FROM OpportunityWrkExpenses e WITH(NOLOCK) ");
			// Outer joins keep the expense row even when the opportunity, category or type row is
			// missing; those columns then come back null.
			sql.Append("LEFT OUTER JOIN Opportunity o WITH(NOLOCK) ON e.OpportunityId = o.OpportunityId ");
			sql.Append("LEFT OUTER JOIN ExpenseCategory ec WITH (NOLOCK) ON e.CategoryId = ec.Id ");
			sql.Append("LEFT OUTER JOIN ExpenseType et WITH (NOLOCK) ON e.ExpenseTypeId = et.ExpenseTypeId ");
			sql.Append("WHERE e.OpportunityExpensesId = @OpportunityExpensesId ");

			using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
			{
				db.AddInParameter(cmd, "@OpportunityExpensesId", DbType.Guid, criteria.Value);

				using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					// Only the first row is read.
					if (reader.Read())
					{
						this.Fetch(reader);
					}
					else
					{
						// No row for the id ends the fetch with RecordNotFoundException.
						throw new RecordNotFoundException();
					}
				}
			}
			// Must run after Fetch because it needs FPBillingOfficeId; EditPastFiscal is not
			// loaded by Fetch, so here it is still false and the current fiscal period start is
			// used.
			LoadCurrentStartDate();
			//Check rules
			BusinessRules.CheckRules();
			// The snapshot is taken after rules are checked and loaded without rules or change
			// notification, so CheckDates can compare the edited ExpenseDate against it.
			this.LoadProperty(OriginalExpenseEntityProperty, this.Clone());
		}

		/// <summary>
		/// Needs a billing office: if FPBillingOfficeId holds no Id value, reading Id.Value throws.
		/// </summary>
		private void LoadCurrentStartDate()
		{
			LoadProperty(BillingOfficeStartDateProperty,OpportunityCommand.GetBillingOfficeDates(FPBillingOfficeId.Id.Value).StartDate);
			if (this.ReadProperty(EditPastFiscalProperty))
			{
				// With past editing allowed the boundary moves back to the billing office start,
				// so older dates pass CheckDates.
				this.LoadProperty(CurrentStartDateProperty, ReadProperty(BillingOfficeStartDateProperty));
			}
			else
			{
				// Otherwise the boundary is the start of the current fiscal period of the billing
				// office.
				LoadProperty(CurrentStartDateProperty, OpportunityCommand.GetCurrentFiscalDates(FPBillingOfficeId.Id.Value).CurrentFPStartDate);

			}
		}

		/// <summary>
		/// Inserts a new <see cref="WrkExpenseEntity"/> object in the database.
		/// </summary>
		protected void Child_Insert(DbTransaction tx)
		{
			// Shifts the rows at or above this RowNum, inserts the row, saves fiscal periods when
			// asked, then saves children, all on the caller's transaction.
			var db = CPUtilities.CreateDatabase();

			// For rows 1, 2, 3 and a new RowNum of 2 the existing rows become 1, 3, 4 and the new
			// row takes 2.
			using (var cmd = CPUtilities.GetSqlStringCommand(db, "UPDATE OpportunityWrkExpenses SET RowNum = RowNum+1 " +
																 "WHERE OpportunityId= @OpportunityId AND UserResourceId = @UserResourceId AND RowNum >= @RowNum "))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;

				db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, this.ReadProperty(OpportunityIdProperty));
				db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, this.ReadProperty(UserResourceIdProperty));
				db.AddInParameter(cmd, "@RowNum", DbType.Int32, this.ReadProperty(RowNumProperty));
				cmd.ExecuteNonQuery();
			}

			// The shift must run before the insert, or the new row would share its RowNum with an
			// existing one and then be shifted itself.
			this.InsertOpportunityWrkExpense(tx);


			//If the item is linked to a billing office and SaveFiscalPeriod is true
			if (!this.ReadProperty(FPBillingOfficeIdProperty).IsEmpty && this.ReadProperty(SaveFiscalPeriodProperty))
			{
				this.SaveExpenseFiscalPeriods(tx);
			}

			// InsertOpportunityWrkExpense also calls UpdateChildren, so on insert it runs twice.
			FieldManager.UpdateChildren( tx );
		}

		private void InsertOpportunityWrkExpense(DbTransaction tx)
		{
			var db = CPUtilities.CreateDatabase();

			var sql = new StringBuilder();
			sql.Append("INSERT INTO  [OpportunityWrkExpenses] (");
			sql.Append("             OpportunityExpensesId ");
			sql.Append("            ,OpportunityId ");
			sql.Append("            ,CategoryId ");
			sql.Append("            ,ExpenseTypeId ");
			sql.Append("            ,ExpenseDate ");
			sql.Append("            ,Quantity ");
			sql.Append("            ,UnitCost ");
			sql.Append("            ,Billable ");
			sql.Append("            ,ExpenseMultiplier ");
			sql.Append("            ,Capital ");
			sql.Append("            ,ManualRecord ");
			sql.Append("            ,DistributeEvenly ");
			sql.Append("            ,UserAction ");
			sql.Append("            ,UserResourceId ");
			sql.Append("            ,RowNum ");
			sql.Append("            ,Comments ");
			sql.Append("            ,IsLinkedToFundingSource ");
			sql.Append(") VALUES (");
			sql.Append("             @OpportunityExpensesId ");
			sql.Append("            ,@OpportunityId ");
			sql.Append("            ,@CategoryId ");
			sql.Append("            ,@ExpenseTypeId ");
			sql.Append("            ,@ExpenseDate ");
			sql.Append("            ,@Quantity ");
			sql.Append("            ,@UnitCost ");
			sql.Append("            ,@Billable ");
			sql.Append("            ,@ExpenseMultiplier ");
			sql.Append("            ,@Capital ");
			sql.Append("            ,@ManualRecord ");
			sql.Append("            ,@DistributeEvenly ");
			sql.Append("            ,@UserAction ");
			sql.Append("            ,@UserResourceId ");
			sql.Append("            ,@RowNum ");
			sql.Append("            ,@Comments ");
			sql.Append("            ,@IsLinkedToFundingSource ");
			sql.Append(")");

			using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;

				db.AddInParameter(cmd, "@OpportunityExpensesId", DbType.Guid, this.ReadProperty(OpportunityExpensesIdProperty));
				db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, this.ReadProperty(OpportunityIdProperty));
				db.AddInParameter(cmd, "@CategoryId", DbType.Guid, this.ReadProperty(CategoryIdProperty));
				db.AddInParameter(cmd, "@ExpenseTypeId", DbType.Guid, this.ReadProperty(ExpenseTypeIdProperty));
				// DBValue turns an empty SmartDate into a database null.
				db.AddInParameter(cmd, "@ExpenseDate", DbType.DateTime, this.ReadProperty(ExpenseDateProperty).DBValue);
				db.AddInParameter(cmd, "@Quantity", DbType.Decimal, this.ReadProperty(QuantityProperty));
				db.AddInParameter(cmd, "@UnitCost", DbType.Decimal, this.ReadProperty(UnitCostProperty));
				db.AddInParameter(cmd, "@Billable", DbType.Boolean, this.ReadProperty(BillableProperty));
				db.AddInParameter(cmd, "@ExpenseMultiplier", DbType.Decimal, this.ReadProperty(ExpenseMultiplierProperty));
				db.AddInParameter(cmd, "@Capital", DbType.Boolean, this.ReadProperty(CapitalProperty));
				db.AddInParameter(cmd, "@ManualRecord", DbType.Boolean, this.ReadProperty(ManualRecordProperty));
				db.AddInParameter(cmd, "@DistributeEvenly", DbType.Boolean, this.ReadProperty(DistributeEvenlyProperty));
				// UserAction is always written as "I" on insert, whatever the property holds.
				db.AddInParameter(cmd, "@UserAction", DbType.AnsiString, "I");
				db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, this.ReadProperty(UserResourceIdProperty));
				db.AddInParameter(cmd, "@RowNum", DbType.Int32, this.ReadProperty(RowNumProperty));
				db.AddInParameter(cmd, "@Comments", DbType.String, this.ReadProperty(CommentsProperty));
				db.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, this.ReadProperty(IsLinkedToFundingSourceProperty));
				cmd.ExecuteNonQuery();
			}

			FieldManager.UpdateChildren( tx );

		}

		/// <summary>
		/// Inserts a new <see cref="WrkExpenseEntity"/> object in the database.
		/// </summary>
		protected override void DataPortal_Insert()
		{
			// Root save of a new object: opens its own connection and transaction and commits only
			// if Child_Insert succeeds.
			var db = CPUtilities.CreateDatabase();
			using (var conn = (SqlConnection)db.CreateConnection())
			{
				conn.Open();
				var tx = conn.BeginTransaction();
				try
				{
					this.Child_Insert(tx);
					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				conn.Close();
			}
		}

		/// <summary>
		/// Updates in the database all changes made to the <see cref="WrkExpenseEntity"/> object.
		/// </summary>
		protected void Child_Update(DbTransaction tx)
		{
			// Writes every editable column back; the WHERE also requires the same user, so a row
			// owned by another user is left untouched without error.
			var db = CPUtilities.CreateDatabase();

			var sql = new StringBuilder();
			sql.Append("UPDATE  [OpportunityWrkExpenses] ");
			sql.Append("SET     OpportunityId = @OpportunityId ");
			sql.Append("       ,CategoryId = @CategoryId ");
			sql.Append("       ,ExpenseTypeId = @ExpenseTypeId ");
			sql.Append("       ,ExpenseDate = @ExpenseDate ");
			sql.Append("       ,Quantity = @Quantity ");
			sql.Append("       ,UnitCost = @UnitCost ");
			sql.Append("       ,Billable = @Billable ");
			sql.Append("       ,ExpenseMultiplier = @ExpenseMultiplier ");
			sql.Append("       ,Capital = @Capital ");
			sql.Append("       ,ManualRecord = @ManualRecord ");
			sql.Append("       ,DistributeEvenly = @DistributeEvenly ");
			sql.Append("       ,UserAction = @UserAction ");
			sql.Append("       ,RowNum = @RowNum ");
			sql.Append("       ,Comments = @Comments ");
			sql.Append("       ,IsLinkedToFundingSource = @IsLinkedToFundingSource ");
			sql.Append("WHERE   OpportunityExpensesId = @OpportunityExpensesId ");
			sql.Append("AND     UserResourceId = @UserResourceId ");

			using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;

				db.AddInParameter(cmd, "@OpportunityExpensesId", DbType.Guid, this.ReadProperty(OpportunityExpensesIdProperty));
				db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, this.ReadProperty(OpportunityIdProperty));
				db.AddInParameter(cmd, "@CategoryId", DbType.Guid, this.ReadProperty(CategoryIdProperty));
				db.AddInParameter(cmd, "@ExpenseTypeId", DbType.Guid, this.ReadProperty(ExpenseTypeIdProperty));
				db.AddInParameter(cmd, "@ExpenseDate", DbType.DateTime, this.ReadProperty(ExpenseDateProperty).DBValue);
				db.AddInParameter(cmd, "@Quantity", DbType.Decimal, this.ReadProperty(QuantityProperty));
				db.AddInParameter(cmd, "@UnitCost", DbType.Decimal, this.ReadProperty(UnitCostProperty));
				db.AddInParameter(cmd, "@Billable", DbType.Boolean, this.ReadProperty(BillableProperty));
				db.AddInParameter(cmd, "@ExpenseMultiplier", DbType.Decimal, this.ReadProperty(ExpenseMultiplierProperty));
				db.AddInParameter(cmd, "@Capital", DbType.Boolean, this.ReadProperty(CapitalProperty));
				db.AddInParameter(cmd, "@ManualRecord", DbType.Boolean, this.ReadProperty(ManualRecordProperty));
				db.AddInParameter(cmd, "@DistributeEvenly", DbType.Boolean, this.ReadProperty(DistributeEvenlyProperty));
				// Unlike insert, update writes the UserAction value held by the object.
				db.AddInParameter(cmd, "@UserAction", DbType.AnsiString, this.ReadProperty(UserActionProperty));
				db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, this.ReadProperty(UserResourceIdProperty));
				db.AddInParameter(cmd, "@RowNum", DbType.Int32, this.ReadProperty(RowNumProperty));
				db.AddInParameter(cmd, "@Comments", DbType.String, this.ReadProperty(CommentsProperty));
				db.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, this.ReadProperty(IsLinkedToFundingSourceProperty));

				cmd.ExecuteNonQuery();
			}

			//If the item is linked to a billing office and DistributedEvenly and SaveFiscalPeriod is true
			if (!this.ReadProperty(FPBillingOfficeIdProperty).IsEmpty 
				&& this.ReadProperty(DistributeEvenlyProperty) && this.ReadProperty(SaveFiscalPeriodProperty))
			{
				this.SaveExpenseFiscalPeriods(tx);
			}
			FieldManager.UpdateChildren( tx );
		}

		/// <summary>
		/// Updates in the database all changes made to the <see cref="WrkExpenseEntity"/> object.
		/// </summary>
		protected override void DataPortal_Update()
		{
			// Root save of an existing object, with the same transaction handling as
			// DataPortal_Insert.
			var db = CPUtilities.CreateDatabase();
			using (var conn = (SqlConnection)db.CreateConnection())
			{
				conn.Open();
				var tx = conn.BeginTransaction();
				try
				{
					this.Child_Update(tx);
					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				conn.Close();
			}

		}

		/// <summary>
		/// Self deletes the <see cref="WrkExpenseEntity"/> object from database.
		/// </summary>
		protected void Child_DeleteSelf(DbTransaction tx)
		{
			// Deletes through a stored procedure keyed by opportunity, expense and user, on the
			// caller's transaction.
			var db = CPUtilities.CreateDatabase();

			using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_DeleteTmpExpenseTables"))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;
				db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, this.ReadProperty(OpportunityIdProperty));
				db.AddInParameter(cmd, "@OpportunityExpensesId", DbType.Guid, this.ReadProperty(OpportunityExpensesIdProperty));
				db.AddInParameter(cmd, "@UserId", DbType.Guid, this.ReadProperty(UserResourceIdProperty));
				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Self deletes the <see cref="WrkExpenseEntity"/> object from database.
		/// </summary>
		protected override void DataPortal_DeleteSelf()
		{
			// Root delete: wraps Child_DeleteSelf in its own connection and transaction.
			var db = CPUtilities.CreateDatabase();
			using (var conn = (SqlConnection)db.CreateConnection())
			{
				conn.Open();
				var tx = conn.BeginTransaction();
				try
				{
					this.Child_DeleteSelf(tx);
					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				conn.Close();
			}
		}

		/// <summary>
		/// Only the three keys are loaded; no row is fetched before the delete runs.
		/// </summary>
		protected void DataPortal_Delete(CriteriaDeleteExpense criteria)
		{
			this.LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
			this.LoadProperty(OpportunityExpensesIdProperty, criteria.ExpenseId);
			this.LoadProperty(UserResourceIdProperty, criteria.UserId);
			this.DataPortal_DeleteSelf();
		}
		#endregion
		/// <summary>
		/// Called after a property set through SetProperty, so LoadProperty in the data access code
		/// never sets the flag.
		/// </summary>
		protected override void PropertyHasChanged(IPropertyInfo property)
		{
			// The base call runs first so the usual change handling happens before the flag is
			// set.
			base.PropertyHasChanged(property);

			switch (property.Name)
			{
				case nameof(ExpenseDate):
				case nameof(Quantity):
				case "BillingAmount":
				case "CostAmount":
				case nameof(EditPastFiscal):
				case nameof(UnitCost):
					// Any of these names arms ExpenseEntityDataChangeRule for its next run.
					this.changeRule_Changed = true;
					break;
			}
		}
		#region Criteria

		/// <summary>
		/// Required parameters to do a copy.
		/// </summary>
		[Serializable]
		protected internal class CriteriaCopyExpense : CPCriteriaBase<CriteriaCopyExpense>
		{
			/// <summary>
			/// Criteria values are set with LoadProperty, so setting them runs no rules.
			/// </summary>
			internal Guid OpportunityId
			{
				get { return ReadProperty(OpportunityIdProperty); }
				set { LoadProperty(OpportunityIdProperty, value); }

			}
			public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);

			internal Guid OpportunityExpenseId
			{
				get { return ReadProperty(OpportunityExpenseIdProperty); }
				set { LoadProperty(OpportunityExpenseIdProperty, value); }

			}
			public static readonly PropertyInfo<Guid> OpportunityExpenseIdProperty = RegisterProperty<Guid>(c => c.OpportunityExpenseId);
			internal Guid NewOpportunityExpenseId
			{
				get { return ReadProperty(NewOpportunityExpenseIdProperty); }
				set { LoadProperty(NewOpportunityExpenseIdProperty, value); }

			}
			public static readonly PropertyInfo<Guid> NewOpportunityExpenseIdProperty = RegisterProperty<Guid>(c => c.NewOpportunityExpenseId);
			/// <summary>
			/// Holds the resourceId passed to CopyWrkExpense.
			/// </summary>
			internal Guid UserResourceIdd
			{
				get { return ReadProperty(UserResourceIddProperty); }
				set { LoadProperty(UserResourceIddProperty, value); }

			}
			public static readonly PropertyInfo<Guid> UserResourceIddProperty = RegisterProperty<Guid>(c => c.UserResourceIdd);
			internal int RowNum
			{
				get { return ReadProperty(RowNumProperty); }
				set { LoadProperty(RowNumProperty, value); }

			}
			public static readonly PropertyInfo<int> RowNumProperty = RegisterProperty<int>(c => c.RowNum);

			/// <summary>
			/// A plain Guid, where Guid.Empty means the expense has no billing office and fiscal
			/// period copying is skipped.
			/// </summary>
			internal Guid FPBillingOfficeId
			{
				get { return ReadProperty(FPBillingOfficeIdProperty); }
				set { LoadProperty(FPBillingOfficeIdProperty, value); }

			}
			public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);


			/// <summary>
			/// When true, the copy also duplicates the expense's associations.
			/// </summary>
			internal bool CopyAssociation
			{
				get { return ReadProperty(CopyAssociationProperty); }
				set { LoadProperty(CopyAssociationProperty, value); }

			}
			public static readonly PropertyInfo<bool> CopyAssociationProperty = RegisterProperty<bool>(c => c.CopyAssociation);

            internal CriteriaCopyExpense()
            {

            }

            /// <summary>
            /// Fills every criterion from the CopyWrkExpense arguments.
            /// </summary>
            internal CriteriaCopyExpense(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, Guid opportunityExpenseId, Guid newOpportunityExpenseId, int rowNum, bool copyAssociation)
            {
                OpportunityId = opportunityId;
                FPBillingOfficeId = fpBillingOfficeId;
                UserResourceIdd = resourceId;
                OpportunityExpenseId = opportunityExpenseId;
                NewOpportunityExpenseId = newOpportunityExpenseId;
                RowNum = rowNum;
                CopyAssociation = copyAssociation;
                
            }
		}

		/// <summary>
		/// Required parameters to do a delete.
		/// </summary>
		[Serializable]
		protected internal class CriteriaDeleteExpense : CPCriteriaBase<CriteriaDeleteExpense>
		{
			internal Guid UserId
			{
				get { return ReadProperty(UserIdProperty); }
				set { LoadProperty(UserIdProperty, value); }

			}
			public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);

			internal Guid ExpenseId
			{
				get { return ReadProperty(ExpenseIdProperty); }
				set { LoadProperty(ExpenseIdProperty, value); }

			}

			public static readonly PropertyInfo<Guid> ExpenseIdProperty = RegisterProperty<Guid>(c => c.ExpenseId);

			internal Guid OpportunityId
			{
				get { return ReadProperty(OpportunityIdProperty); }
				set { LoadProperty(OpportunityIdProperty, value); }

			}
			public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);

            internal CriteriaDeleteExpense()
            {

            }

            /// <summary>
            /// Fills the keys that DataPortal_Delete loads before deleting.
            /// </summary>
            internal CriteriaDeleteExpense(Guid opportunityId, Guid expenseId, Guid userId)
            {
                OpportunityId = opportunityId;
                ExpenseId = expenseId;
                UserId = userId;
            }
        }

		/// <summary>
		/// Required parameters to do a create.
		/// </summary>
		[Serializable]
		protected internal class CriteriaCreateExpenseEntity : CPCriteriaBase<CriteriaCreateExpenseEntity>
		{
			/// <summary>
			/// The opportunity the new expense belongs to.
			/// </summary>
			internal Guid OpportunityId
			{
				get { return ReadProperty(OpportunityIdProperty); }
				set { LoadProperty(OpportunityIdProperty, value); }

			}
			public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);

			internal Guid OpportunityExpenseId
			{
				get { return ReadProperty(OpportunityExpenseIdProperty); }
				set { LoadProperty(OpportunityExpenseIdProperty, value); }

			}
			public static readonly PropertyInfo<Guid> OpportunityExpenseIdProperty = RegisterProperty<Guid>(c => c.OpportunityExpenseId);

            internal CriteriaCreateExpenseEntity()
            {

            }

            /// <summary>
            /// Carries the two ids that DataPortal_Create loads into the new object.
            /// </summary>
            internal CriteriaCreateExpenseEntity(Guid opportunityId, Guid opportunityExpenseId)
            {
                OpportunityId = opportunityId;
                OpportunityExpenseId = opportunityExpenseId;
                
            }
        }
		#endregion
	}
}
