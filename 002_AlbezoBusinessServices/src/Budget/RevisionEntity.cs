/*
 * Holds one budget revision as a CSLA business object and moves it between callers and SQL Server
 * through the data portal. Static factory methods build a criteria object and pass it to
 * DataPortal, which runs the matching DataPortal_Create or DataPortal_Fetch here; saving runs
 * DataPortal_Insert or DataPortal_Update. Before a new revision is created, PopulateEnvironment
 * fills per-user work tables for the budget, and SaveChildrenItems later writes those items back
 * through a stored procedure inside the save transaction. Validation rules are built from
 * page-content strings and entity metadata loaded in one command. Each successful save resets the
 * Commited baseline that SetupPropertyTracking snapshots, which the next save compares against
 * when deciding whether to add a committed-history record.
 */
using System;
using System.IO;
using System.Text;
using System.Collections.Generic;
using System.Data;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Albezo.BusinessServices.Budget;

using Csla;
using Csla.Core;
using Csla.Rules;
using Csla.Data;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.Extensions;
using System.Linq;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Business object loaded and saved by its own data portal methods. Its properties are CSLA
    /// managed fields, so the public setters go through SetProperty, which runs rules and dirty
    /// tracking. The data-access code uses LoadProperty and ReadProperty instead, which bypass
    /// both. IMetadata is satisfied by the MetaData property.
    /// </summary>
    [Serializable()]
    public class RevisionEntity : CPBusinessBase<RevisionEntity>, IMetadata
    {
        /// <summary>
        /// The six bSave flags are sent to the work-item save procedure as switches for which item
        /// categories it writes. They are plain bools that neither create nor fetch loads, so they
        /// start false on every object. A caller must set the ones it wants before saving.
        /// </summary>
        public static readonly PropertyInfo<bool> bSaveServicesProperty = RegisterProperty<bool>(c => c.bSaveServices);
        public bool bSaveServices
        {
            get { return GetProperty(bSaveServicesProperty); }
            set { SetProperty(bSaveServicesProperty, value); }
        }

        public static readonly PropertyInfo<bool> bSaveFixedFeesProperty = RegisterProperty<bool>(c => c.bSaveFixedFees);
        public bool bSaveFixedFees
        {
            get { return GetProperty(bSaveFixedFeesProperty); }
            set { SetProperty(bSaveFixedFeesProperty, value); }
        }

        public static readonly PropertyInfo<bool> bSaveExpensesProperty = RegisterProperty<bool>(c => c.bSaveExpenses);
        public bool bSaveExpenses
        {
            get { return GetProperty(bSaveExpensesProperty); }
            set { SetProperty(bSaveExpensesProperty, value); }
        }

        public static readonly PropertyInfo<bool> bSaveProductsProperty = RegisterProperty<bool>(c => c.bSaveProducts);
        public bool bSaveProducts
        {
            get { return GetProperty(bSaveProductsProperty); }
            set { SetProperty(bSaveProductsProperty, value); }
        }

        public static readonly PropertyInfo<bool> bSaveAssociationsProperty = RegisterProperty<bool>(c => c.bSaveAssociations);
        public bool bSaveAssociations
        {
            get { return GetProperty(bSaveAssociationsProperty); }
            set { SetProperty(bSaveAssociationsProperty, value); }
        }

        public static readonly PropertyInfo<bool> bSaveContingenciesProperty = RegisterProperty<bool>(c => c.bSaveContingencies);
        public bool bSaveContingencies
        {
            get { return GetProperty(bSaveContingenciesProperty); }
            set { SetProperty(bSaveContingenciesProperty, value); }
        }

        /// <summary>
        /// A public field rather than a managed property, so it has no rules and no dirty tracking.
        /// SaveChildrenItems replaces it with the first table returned by the work-item save
        /// procedure. It stays null until a save returns at least one table.
        /// </summary>
        public DataTable RevisedItemsForUDF;

        /// <summary>
        /// Comes from the criteria on create and from the first result set on fetch. It also keys
        /// the per-user work-table environment, through PopulateEnvironment, SaveChildrenItems and
        /// the fetch procedure name.
        /// </summary>
        public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(p => p.BudgetId);
        public Guid BudgetId
        {
            get
            {
                return GetProperty(BudgetIdProperty);
            }
            set
            {
                SetProperty(BudgetIdProperty, value);
            }
        }

        /// <summary>
        /// The one-argument NewRevision generates this id with Guid.NewGuid. DataPortal_DeleteSelf
        /// passes it as the delete key.
        /// </summary>
        public static readonly PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(p => p.RevisionId);
        public Guid RevisionId
        {
            get
            {
                return GetProperty(RevisionIdProperty);
            }
            set
            {
                SetProperty(RevisionIdProperty, value);
            }
        }

        /// <summary>
        /// Sent only by DataPortal_Insert. Fetch never loads it and the update procedure receives
        /// no such parameter, so on a fetched object it stays null.
        /// </summary>
        public static readonly PropertyInfo<Guid?> SourceRevisionIdProperty = RegisterProperty<Guid?>(c => c.SourceRevisionId);
        public Guid? SourceRevisionId
        {
            get { return GetProperty(SourceRevisionIdProperty); }
            set { SetProperty(SourceRevisionIdProperty, value); }
        }

        public static readonly PropertyInfo<string> RevisionNameProperty = RegisterProperty<string>(p => p.RevisionName);
        public string RevisionName
        {
            get
            {
                return GetProperty(RevisionNameProperty);
            }
            set
            {
                SetProperty(RevisionNameProperty, value);
            }
        }

        /// <summary>
        /// Set to 0 when a revision is created from a project; otherwise read from the RevisionNum
        /// column on fetch.
        /// </summary>
        public static readonly PropertyInfo<int> RevisionNumProperty = RegisterProperty<int>(c => c.RevisionNum);
        public int RevisionNum
        {
            get { return GetProperty(RevisionNumProperty); }
            set { SetProperty(RevisionNumProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> RevisionDateProperty = RegisterProperty<SmartDate>(p => p.RevisionDate);
        public SmartDate RevisionDate
        {
            get
            {
                return GetProperty(RevisionDateProperty);
            }
            set
            {
                SetProperty(RevisionDateProperty, value);
            }
        }

        /// <summary>
        /// An IdentityField pairs the id with a display text. On create-from-project both come from
        /// the fiscal-office query. Its DBValue is what insert, update and the item save send as
        /// the parameter.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> FPBillingOfficeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.FPBillingOfficeId);
        public IdentityField<Guid> FPBillingOfficeId
        {
            get
            {
                return GetProperty(FPBillingOfficeIdProperty);
            }
            set
            {
                SetProperty(FPBillingOfficeIdProperty, value);
            }
        }

        /// <summary>
        /// Read-only with no setter. Only DataPortal_Fetch loads it, from the second result set, so
        /// created objects keep the default value.
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> StartDateProperty = RegisterProperty<SmartDate?>(p => p.StartDate);
        public SmartDate? StartDate
        {
            get { return GetProperty(StartDateProperty); }
        }

        /// <summary>
        /// Read-only like StartDate. Loaded only from the third fetch result set.
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> EndDateProperty = RegisterProperty<SmartDate?>(p => p.EndDate);
        public SmartDate? EndDate
        {
            get { return GetProperty(EndDateProperty); }
        }

        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);
        public string Comments
        {
            get
            {
                return GetProperty(CommentsProperty);
            }
            set
            {
                SetProperty(CommentsProperty, value);
            }
        }

        /// <summary>
        /// Edited by the caller. Each update compares it with the snapshot taken from
        /// OriginalCommited to decide whether a committed-history record is needed.
        /// </summary>
        public static readonly PropertyInfo<bool> CommitedProperty = RegisterProperty<bool>(c => c.Commited);
        public bool Commited
        {
            get { return GetProperty(CommitedProperty); }
            set
            {
                SetProperty(CommitedProperty, value);
            }
        }

        /// <summary>
        /// The history check reads the copy stored in OriginalValues, not this property directly.
        /// Setting it after SetupPropertyTracking has run therefore does not change the next save's
        /// history decision.
        /// </summary>
        public static readonly PropertyInfo<bool> OriginalCommitedProperty = RegisterProperty<bool>(c => c.OriginalCommited);
        public bool OriginalCommited
        {
            get { return GetProperty(OriginalCommitedProperty); }
            set
            {
                SetProperty(OriginalCommitedProperty, value);
            }
        }

        /// <summary>
        /// The eight Total Amt and Cost properties are loaded from the first fetch result set and
        /// written back as they are by insert and update. No code in this class computes them.
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalDeliverableAmtProperty = RegisterProperty<decimal>(p => p.TotalDeliverableAmt);
        public decimal TotalDeliverableAmt
        {
            get { return GetProperty(TotalDeliverableAmtProperty); }
            set { SetProperty(TotalDeliverableAmtProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TotalServiceExtCostProperty = RegisterProperty<decimal>(p => p.TotalServiceExtCost);
        public decimal TotalServiceExtCost
        {
            get { return GetProperty(TotalServiceExtCostProperty); }
            set { SetProperty(TotalServiceExtCostProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TotalServiceExtBillingAmtProperty = RegisterProperty<decimal>(p => p.TotalServiceExtBillingAmt);
        public decimal TotalServiceExtBillingAmt
        {
            get { return GetProperty(TotalServiceExtBillingAmtProperty); }
            set { SetProperty(TotalServiceExtBillingAmtProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TotalExpenseExtCostProperty = RegisterProperty<decimal>(p => p.TotalExpenseExtCost);
        public decimal TotalExpenseExtCost
        {
            get { return GetProperty(TotalExpenseExtCostProperty); }
            set { SetProperty(TotalExpenseExtCostProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TotalExpenseExtBillingAmtProperty = RegisterProperty<decimal>(p => p.TotalExpenseExtBillingAmt);
        public decimal TotalExpenseExtBillingAmt
        {
            get { return GetProperty(TotalExpenseExtBillingAmtProperty); }
            set { SetProperty(TotalExpenseExtBillingAmtProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TotalProductExtCostProperty = RegisterProperty<decimal>(p => p.TotalProductExtCost);
        public decimal TotalProductExtCost
        {
            get { return GetProperty(TotalProductExtCostProperty); }
            set { SetProperty(TotalProductExtCostProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TotalProductExtBillingAmtProperty = RegisterProperty<decimal>(p => p.TotalProductExtBillingAmt);
        public decimal TotalProductExtBillingAmt
        {
            get { return GetProperty(TotalProductExtBillingAmtProperty); }
            set { SetProperty(TotalProductExtBillingAmtProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TotalServiceExtResCostProperty = RegisterProperty<decimal>(p => p.TotalServiceExtResCost);
        public decimal TotalServiceExtResCost
        {
            get { return GetProperty(TotalServiceExtResCostProperty); }
            set { SetProperty(TotalServiceExtResCostProperty, value); }
        }

        /// <summary>
        /// A nullable option code, compared as int? with
        /// ExchangeRateDateOptions.SelectExchangeRateDate. Only when the two are equal is the
        /// matching date validated and sent to the database. A null type never matches, because a
        /// lifted comparison with null yields false.
        /// </summary>
        public static readonly PropertyInfo<short?> ExchangeRateDateTypeProperty = RegisterProperty<short?>(p => p.ExchangeRateDateType);
        public short? ExchangeRateDateType
        {
            get { return GetProperty(ExchangeRateDateTypeProperty); }
            set
            {
                SetProperty(ExchangeRateDateTypeProperty, value);
            }
        }

        /// <summary>
        /// A SmartDate whose IsEmpty marks a blank date. When the type requires a date, the date
        /// rule rejects a blank one, and save sends a blank date as a null parameter.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ExchangeRateDateProperty = RegisterProperty<SmartDate>(p => p.ExchangeRateDate);
        public SmartDate ExchangeRateDate
        {
            get { return GetProperty(ExchangeRateDateProperty); }
            set { SetProperty(ExchangeRateDateProperty, value); }
        }

        /// <summary>
        /// Same pattern as ExchangeRateDateType but for the actuals date. The date rule tells the
        /// two apart by whether the property name contains Actuals.
        /// </summary>
        public static readonly PropertyInfo<short?> ActualsExchangeRateDateTypeProperty = RegisterProperty<short?>(p => p.ActualsExchangeRateDateType);
        public short? ActualsExchangeRateDateType
        {
            get { return GetProperty(ActualsExchangeRateDateTypeProperty); }
            set
            {
                SetProperty(ActualsExchangeRateDateTypeProperty, value);
            }
        }

        public static readonly PropertyInfo<SmartDate> ActualsExchangeRateDateProperty = RegisterProperty<SmartDate>(p => p.ActualsExchangeRateDate);
        public SmartDate ActualsExchangeRateDate
        {
            get { return GetProperty(ActualsExchangeRateDateProperty); }
            set { SetProperty(ActualsExchangeRateDateProperty, value); }
        }

        /// <summary>
        /// Loaded on fetch, but this class never sends CreatedOn or UpdatedOn to the database.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set
            {
                SetProperty(CreatedOnProperty, value);
            }
        }

        /// <summary>
        /// DataPortal_Insert overwrites it with the logged-in user before saving. While the object
        /// is still new, SaveChildrenItems sends its DBValue as the resource id.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get
            {
                return GetProperty(CreatedByProperty);
            }
            set
            {
                SetProperty(CreatedByProperty, value);
            }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set
            {
                SetProperty(UpdatedOnProperty, value);
            }
        }

        /// <summary>
        /// Holds a nullable id. DataPortal_Update sets it to the logged-in user, and
        /// SaveChildrenItems uses it as the resource id for an existing revision.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get
            {
                return GetProperty(UpdatedByProperty);
            }
            set
            {
                SetProperty(UpdatedByProperty, value);
            }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> RevisionTypeIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.RevisionTypeId);
        public IdentityField<Guid> RevisionTypeId
        {
            get { return GetProperty(RevisionTypeIdProperty); }
            set
            {
                SetProperty(RevisionTypeIdProperty, value);
            }
        }

        /// <summary>
        /// Two rules check this value: one requires that it reads back as a number, the other keeps
        /// it within the symmetric bound in ValidateContingencyRule.
        /// </summary>
        public static readonly PropertyInfo<decimal> ContingencyProperty = RegisterProperty<decimal>(p => p.Contingency);
        public decimal Contingency
        {
            get
            {
                return GetProperty(ContingencyProperty);
            }
            set
            {
                SetProperty(ContingencyProperty, value);
            }
        }

        /// <summary>
        /// Stored in the BudgetRRAF column. Its range rule allows 0 through 1000 inclusive.
        /// </summary>
        public static readonly PropertyInfo<decimal> RRAFProperty = RegisterProperty<decimal>(p => p.RRAF);
        public decimal RRAF
        {
            get
            {
                return GetProperty(RRAFProperty);
            }
            set
            {
                SetProperty(RRAFProperty, value);
            }
        }

        /// <summary>
        /// Read from the fourth fetch result set and written back as the UseRevRecRules parameter
        /// on insert and update.
        /// </summary>
        public static readonly PropertyInfo<bool> UseRevRecRulesProperty = RegisterProperty<bool>(c => c.UseRevRecRules);
        public bool UseRevRecRules
        {
            get { return GetProperty(UseRevRecRulesProperty); }
            set
            {
                SetProperty(UseRevRecRulesProperty, value);
            }
        }

        /// <summary>
        /// Stored in the BudgetLM column. Its range rule allows 0 through 1000 inclusive.
        /// </summary>
        public static readonly PropertyInfo<decimal> RRLMProperty = RegisterProperty<decimal>(p => p.RRLM);
        public decimal RRLM
        {
            get
            {
                return GetProperty(RRLMProperty);
            }
            set
            {
                SetProperty(RRLMProperty, value);
            }
        }

        /// <summary>
        /// The five RR flags come from the fourth fetch result set through FetchRevRecInfo. Insert
        /// and update send them back under the same names.
        /// </summary>
        public static readonly PropertyInfo<bool> RROnProperty = RegisterProperty<bool>(p => p.RROn);
        public bool RROn
        {
            get { return GetProperty(RROnProperty); }
            set { SetProperty(RROnProperty, value); }
        }

        public static readonly PropertyInfo<bool> RRDelProperty = RegisterProperty<bool>(p => p.RRDel);
        public bool RRDel
        {
            get { return GetProperty(RRDelProperty); }
            set { SetProperty(RRDelProperty, value); }
        }

        public static readonly PropertyInfo<bool> RRChgProperty = RegisterProperty<bool>(p => p.RRChg);
        public bool RRChg
        {
            get { return GetProperty(RRChgProperty); }
            set { SetProperty(RRChgProperty, value); }
        }

        public static readonly PropertyInfo<bool> RRExpChgProperty = RegisterProperty<bool>(p => p.RRExpChg);
        public bool RRExpChg
        {
            get { return GetProperty(RRExpChgProperty); }
            set { SetProperty(RRExpChgProperty, value); }
        }

        public static readonly PropertyInfo<bool> RRTimeChgProperty = RegisterProperty<bool>(p => p.RRTimeChg);
        public bool RRTimeChg
        {
            get { return GetProperty(RRTimeChgProperty); }
            set { SetProperty(RRTimeChgProperty, value); }
        }

        /// <summary>
        /// Maps to the TotalTandERevenue column in both directions. Its range rule rejects any
        /// negative value.
        /// </summary>
        public static readonly PropertyInfo<decimal> RRMaxTandEProperty = RegisterProperty<decimal>(p => p.RRMaxTandE);
        public decimal RRMaxTandE
        {
            get { return GetProperty(RRMaxTandEProperty); }
            set { SetProperty(RRMaxTandEProperty, value); }
        }

        /// <summary>
        /// TotalTimeRecognized and TotalExpenseRecognized are neither loaded nor saved by this
        /// class. They hold only what a caller assigns.
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalTimeRecognizedProperty = RegisterProperty<decimal>(p => p.TotalTimeRecognized);
        public decimal TotalTimeRecognized
        {
            get { return GetProperty(TotalTimeRecognizedProperty); }
            set { SetProperty(TotalTimeRecognizedProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TotalExpenseRecognizedProperty = RegisterProperty<decimal>(p => p.TotalExpenseRecognized);
        public decimal TotalExpenseRecognized
        {
            get { return GetProperty(TotalExpenseRecognizedProperty); }
            set { SetProperty(TotalExpenseRecognizedProperty, value); }
        }

        /// <summary>
        /// IsNewRevision, AllowUpdate, AllowRRAFUpdate and RecognizedAmount are loaded from the
        /// rev-rec result set. Insert and update do not send them, so changes to them are not
        /// written by this class.
        /// </summary>
        public static readonly PropertyInfo<bool> IsNewRevisionProperty = RegisterProperty<bool>(c => c.IsNewRevision);
        public bool IsNewRevision
        {
            get { return GetProperty(IsNewRevisionProperty); }
            set { SetProperty(IsNewRevisionProperty, value); }
        }

        public static readonly PropertyInfo<bool> AllowUpdateProperty = RegisterProperty<bool>(c => c.AllowUpdate);
        public bool AllowUpdate
        {
            get { return GetProperty(AllowUpdateProperty); }
            set { SetProperty(AllowUpdateProperty, value); }
        }

        public static readonly PropertyInfo<bool> AllowRRAFUpdateProperty = RegisterProperty<bool>(c => c.AllowRRAFUpdate);
        public bool AllowRRAFUpdate
        {
            get { return GetProperty(AllowRRAFUpdateProperty); }
            set { SetProperty(AllowRRAFUpdateProperty, value); }
        }

        public static readonly PropertyInfo<decimal> RecognizedAmountProperty = RegisterProperty<decimal>(p => p.RecognizedAmount);
        public decimal RecognizedAmount
        {
            get { return GetProperty(RecognizedAmountProperty); }
            set { SetProperty(RecognizedAmountProperty, value); }
        }

        /// <summary>
        /// Metadata properties for UDF Inclusion
        /// </summary>
        public MetaDataEntityList MetaData
        {
            // Creates a new MetadataCache on every read. The key is the same entity name that
            // AddBusinessRules passes to the rules loader.
            get
            {
                MetadataCache mdCache = new MetadataCache();
                return mdCache.Get("BudgetRevisionEntity");
            }
        }

        /// <summary>
        /// A child list. InitializeLists gives it an empty value first, and fetch replaces that
        /// from the last result set. The history methods add items before
        /// FieldManager.UpdateChildren runs in the save transaction.
        /// </summary>
        public static readonly PropertyInfo<CommitedHistoryEntityList> CommitedHistoryProperty = RegisterProperty<CommitedHistoryEntityList>(c => c.CommitedHistory);
        public CommitedHistoryEntityList CommitedHistory
        {
            get { return GetProperty(CommitedHistoryProperty); }
            set { SetProperty(CommitedHistoryProperty, value); }
        }

		/// <summary>
		/// The id list covers every page-content id that AddRules reads and every id the range and
		/// required rules look up. The rule classes still fetch their own message strings again at
		/// the moment they fail.
		/// </summary>
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();
            MobileList<string> ids = new MobileList<string>() {
                "90728",
                "99945",
                "60055",
                "99691",
                "99688",
                "99692",
                "99689",
                "99690",
                "99693",
                "56501",
                "56502",
            };

            // One command returns both the page-content strings and the metadata for the entity
            // name. Either may be null, and AddRules checks each before using it.
            var loader =
                BusinessRulesLoaderCommand.Execute(ids,
                                                    "BudgetRevisionEntity");
			
			AddRules(loader.PageContent, loader.MetaData);			
		}
		
		/// <summary>
		/// Metadata rules are added first. When the page content is null, none of the explicit
		/// rules below are added, which leaves only the metadata-driven validation.
		/// </summary>
		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData) {
			if (metaData != null)
			    metaData.AddMetaDataRules(BusinessRules, FieldManager);

			if (pc != null) {                
                // Each numeric field gets a required rule whose caption is the page-content text
                // for its id. The error message itself comes from the rule's default page-content
                // template at run time.
                BusinessRules.AddRule(new NumericFieldRequiredRule(ContingencyProperty, pc.GetPageContentValue("99945")));
                BusinessRules.AddRule(new NumericFieldRequiredRule(RRMaxTandEProperty, pc.GetPageContentValue("99691")));
                BusinessRules.AddRule(new NumericFieldRequiredRule(RRLMProperty, pc.GetPageContentValue("99692")));
                BusinessRules.AddRule(new NumericFieldRequiredRule(RRAFProperty, pc.GetPageContentValue("99693")));

                // Both exchange-date rules receive the same two strings. Which one is reported
                // depends on the branch the rule takes for its property.
                BusinessRules.AddRule(new ValidateExchangeRateDateRule(ExchangeRateDateProperty, pc.GetPageContentValue("56501"), pc.GetPageContentValue("56502")));
                BusinessRules.AddRule(new ValidateExchangeRateDateRule(ActualsExchangeRateDateProperty, pc.GetPageContentValue("56501"), pc.GetPageContentValue("56502")));

                // The range rules get empty captions because each builds its own message from a
                // page-content template filled with its bounds.
                BusinessRules.AddRule(new ValidateContingencyRule(ContingencyProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateRRMaxTandERule(RRMaxTandEProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateRRLMRule(RRLMProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateRRAFRule(RRAFProperty, string.Empty, string.Empty, -9));
			}
		}

        /// <summary>
        /// Rule class for Validating Exhange Rate Dates
        /// </summary>
        class ValidateExchangeRateDateRule : CPBusinessRule
        {
            /// <summary>
            /// Constructor
            /// </summary>
            public ValidateExchangeRateDateRule(IPropertyInfo primaryProperty, string actualsExchRateDateMsg, string budgetExchRateDateMsg)
                : base(primaryProperty, actualsExchRateDateMsg, budgetExchRateDateMsg, -9)
            {
                // Registers the primary property as an input, which places its value in the rule
                // context.
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// A date is required only when its type equals SelectExchangeRateDate. Any other type,
            /// including null, passes even when the date is empty.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RevisionEntity revision = (RevisionEntity)context.Target;

                // The pair to check is chosen by property name. The rule attached to
                // ActualsExchangeRateDate checks the actuals type and date; the one on
                // ExchangeRateDate checks the budget pair.
                if (PrimaryProperty.Name.Contains("Actuals"))
                {
                    if ((int?)revision.ActualsExchangeRateDateType == (int)ExchangeRateDateOptions.SelectExchangeRateDate)
                    {
                        if (revision.ActualsExchangeRateDate.IsEmpty)
                        {
                            // The actuals branch reports the text held in PageContentId, while the
                            // budget branch below reports FieldCaption.
                            context.AddErrorResult(PrimaryProperty, PageContentId);
                        }
                    }
                }
                else
                {
                    if ((int?)revision.ExchangeRateDateType == (int)ExchangeRateDateOptions.SelectExchangeRateDate)
                    {
                        if (revision.ExchangeRateDate.IsEmpty)
                        {
                            context.AddErrorResult(PrimaryProperty, FieldCaption);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// MISC Validation Rules
        /// </summary>
        class ValidateContingencyRule : CPBusinessRule
        {
            public ValidateContingencyRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// Runs against the whole target rather than the input value, so it always sees the
            /// current Contingency.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RevisionEntity revisionInfo = (RevisionEntity)context.Target;

                // The bounds are 25 nines before the decimal point with two decimals, in both
                // signs, well within the decimal range. For example, 1000000.00 passes, while
                // anything past either bound adds an error.
                decimal MAX_VALUE = 9999999999999999999999999.99M;
                decimal MIN_VALUE = -9999999999999999999999999.99M;

                if (revisionInfo.Contingency < MIN_VALUE || revisionInfo.Contingency > MAX_VALUE)
                {
                    // The message template is loaded only on failure. Its two placeholders receive
                    // the minimum and the maximum as text.
                    var pc = PageContentNameValueList.GetStrings(new[] { "90728" }); 
                    string message = pc.GetPageContentValue("90728", new[] { MIN_VALUE.ToString(), MAX_VALUE.ToString() });
                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// MISC Validation Rules
        /// </summary>
        class ValidateRRMaxTandERule : CPBusinessRule
        {
            public ValidateRRMaxTandERule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// The allowed range runs from 0 to a bound one digit longer than the contingency
            /// bound. For example, -0.01 fails and 0 passes.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RevisionEntity revisionInfo = (RevisionEntity)context.Target;

                decimal MAX_VALUE = 99999999999999999999999999.99M;

                if (revisionInfo.RRMaxTandE < 0 || revisionInfo.RRMaxTandE > MAX_VALUE)
                {
                    var pc = PageContentNameValueList.GetStrings(new[] { "99688" }); 
                    // The template's first placeholder gets the literal 0 and the second gets the
                    // maximum as text.
                    string message = pc.GetPageContentValue("99688", new[] { "0", MAX_VALUE.ToString() });
                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// MISC Validation Rules
        /// </summary>
        class ValidateRRLMRule : CPBusinessRule
        {
            public ValidateRRLMRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// Allows 0 to 1000 inclusive. For example, 1000 passes, while 1000.01 or -0.01 adds an
            /// error built from the template with 0 and 1000.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RevisionEntity revisionInfo = (RevisionEntity)context.Target;

                decimal MAX_VALUE = 1000;

                if (revisionInfo.RRLM < 0 || revisionInfo.RRLM > MAX_VALUE)
                {
                    var pc = PageContentNameValueList.GetStrings(new[] { "99689" }); 
                    string message = pc.GetPageContentValue("99689", new[] { "0", MAX_VALUE.ToString() });
                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// MISC Validation Rules
        /// </summary>
        class ValidateRRAFRule : CPBusinessRule
        {
            public ValidateRRAFRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// Same range as the RRLM rule, 0 to 1000 inclusive, with its own message template.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RevisionEntity revisionInfo = (RevisionEntity)context.Target;

                decimal MAX_VALUE = 1000;

                if (revisionInfo.RRAF < 0 || revisionInfo.RRAF > MAX_VALUE)
                {
                    var pc = PageContentNameValueList.GetStrings(new[] { "99690" }); 
                    string message = pc.GetPageContentValue("99690", new[] { "0", MAX_VALUE.ToString() });
                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }
		
		/// <summary>
        /// Rule class for Numeric Fields Required
        /// </summary>
        internal class NumericFieldRequiredRule : CPBusinessRule
        {
            /// <summary>
            /// The two-argument constructor uses this id, and that is the one AddRules calls. Every
            /// required-number failure therefore uses this template, filled with the field caption.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "60055";
			/// <summary>
			/// Constructor
			/// </summary>
            public NumericFieldRequiredRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID,
						fieldCaption, -9)
            {
                InputProperties = new System.Collections.Generic.List<IPropertyInfo> { primaryProperty };
            }
			
			/// <summary>
			/// Constructor
			/// </summary>
            public NumericFieldRequiredRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
            : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InputProperties = new System.Collections.Generic.List<IPropertyInfo> { primaryProperty };
            }
			
            ///<summary>
            /// Checks to see if field is valid
            ///</summary>
            protected override void Execute(IRuleContext context)
            {
                // The managed value is turned into text and parsed back. For the decimal
                // properties this rule is attached to, ToString and TryParse both use the current
                // culture, so a value of 12.50 becomes "12.50", parses, and adds no error.
                string intPart = context.InputPropertyValues[PrimaryProperty].ToString();
				bool valid = false;
				decimal parsedValue = 0.0M;
				// An empty string is treated as invalid without trying to parse it.
				if (string.IsNullOrEmpty(intPart)) {
					valid = false;
				} else {
					valid = decimal.TryParse(intPart,out parsedValue);	
				}
				
                if (valid == false) {
					#region Setup PageContent Resolution
					// The template is looked up only on failure. It uses the page-content id given
					// to the base, and FieldCaption fills its first placeholder.
					string pageContentId = base.PageContentId;					
					var pageContent = PageContentNameValueList.GetStrings(new[] { pageContentId });					
					string intMessage = pageContent.GetPageContentValue(pageContentId, new[] { FieldCaption });					
					#endregion
					
                    context.AddErrorResult(PrimaryProperty, intMessage);
                }
            }
        }
        
        /// <summary>
        /// Serializable so the data portal can carry it to DataPortal_Fetch. Its fields use
        /// LoadProperty and ReadProperty because criteria need no rules or change tracking.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRevision : CPCriteriaBase<CriteriaGetRevision>
        {
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
            internal Guid RevisionId
            {
                get { return ReadProperty(RevisionIdProperty); }
                set { LoadProperty(RevisionIdProperty, value); }
            }

            internal static PropertyInfo<bool> PopulateWrkItemsProperty = RegisterProperty<bool>(c => c.PopulateWrkItems);
            internal bool PopulateWrkItems
            {
                get { return ReadProperty(PopulateWrkItemsProperty); }
                set { LoadProperty(PopulateWrkItemsProperty, value); }
            }

            internal static PropertyInfo<bool> ShowOriginalProperty = RegisterProperty<bool>(c => c.ShowOriginal);
            internal bool ShowOriginal
            {
                get { return ReadProperty(ShowOriginalProperty); }
                set { LoadProperty(ShowOriginalProperty, value); }
            }

            /// <summary>
            /// When true, the fetch procedure name is built with CPEntity instead of BudgetId;
            /// BudgetId is still sent as a parameter.
            /// </summary>
            internal static PropertyInfo<bool> FromProfileProperty = RegisterProperty<bool>(c => c.FromProfile);
            internal bool FromProfile
            {
                get { return ReadProperty(FromProfileProperty); }
                set { LoadProperty(FromProfileProperty, value); }
            }

            internal static PropertyInfo<AlbezoEntity> CPEntityProperty = RegisterProperty<AlbezoEntity>(c => c.CPEntity);
            internal AlbezoEntity CPEntity
            {
                get { return ReadProperty(CPEntityProperty); }
                set { LoadProperty(CPEntityProperty, value); }
            }

            internal CriteriaGetRevision()
            {
            }

            /// <summary>
            /// The optional arguments default to a non-profile fetch with AlbezoEntity.Null, so
            /// callers of the short GetRevision overload need not supply them.
            /// </summary>
            internal CriteriaGetRevision(Guid budgetId, Guid revisionId, bool bPopulateWrkItems, bool bShowOriginal,
                bool fromProfile = false, AlbezoEntity cpEntity = AlbezoEntity.Null)
            {
                BudgetId = budgetId;
                RevisionId = revisionId;
                PopulateWrkItems = bPopulateWrkItems;
                ShowOriginal = bShowOriginal;
                FromProfile = fromProfile;
                CPEntity = cpEntity;
            }
        }

        /// <summary>
        /// Carries the ids chosen by NewRevision to DataPortal_Create. PopulateWrkItems travels
        /// with it, but the create method reads only the two ids.
        /// </summary>
        [Serializable]
        protected internal class CriteriaNewRevision : CPCriteriaBase<CriteriaNewRevision>
        {
            internal static PropertyInfo<Guid> NewRevisionIdProperty = RegisterProperty<Guid>(p => p.NewRevisionId);
            internal Guid NewRevisionId
            {
                get { return ReadProperty(NewRevisionIdProperty); }
                set { LoadProperty(NewRevisionIdProperty, value); }
            }

            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<bool> PopulateWrkItemsProperty = RegisterProperty<bool>(c => c.PopulateWrkItems);
            internal bool PopulateWrkItems
            {
                get { return ReadProperty(PopulateWrkItemsProperty); }
                set { LoadProperty(PopulateWrkItemsProperty, value); }
            }

            internal CriteriaNewRevision()
            {
            }

            internal CriteriaNewRevision(Guid budgetId, Guid revisionId, bool populateWrkItems)
            {
                BudgetId = budgetId;
                NewRevisionId = revisionId;
                PopulateWrkItems = populateWrkItems;
            }
        }

        /// <summary>
        /// Holds no budget id. That is why the two-argument NewRevisionFromProject assigns BudgetId
        /// after the object comes back.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromProject : CPCriteriaBase<CriteriaCreateFromProject>
        {
            internal static PropertyInfo<Guid> NewRevisionIdProperty = RegisterProperty<Guid>(p => p.NewRevisionId);
            internal Guid NewRevisionId
            {
                get { return ReadProperty(NewRevisionIdProperty); }
                set { LoadProperty(NewRevisionIdProperty, value); }
            }

            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            internal CriteriaCreateFromProject()
            {
            }

            internal CriteriaCreateFromProject(Guid revisionId, Guid projectId)
            {
                NewRevisionId = revisionId;
                ProjectId = projectId;
            }
        }
        
        /// <summary>
        /// Turning off CSLA's IEditableObject support means data-binding BeginEdit, CancelEdit and
        /// EndEdit calls do not take or restore undo snapshots on this object.
        /// </summary>
        public RevisionEntity()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Convenience overload. It generates a random revision id and always fills the work
        /// tables.
        /// </summary>
        public static RevisionEntity NewRevision(Guid budgetId)
        {
            return NewRevision(budgetId, Guid.NewGuid(), true);
        }
        
        /// <summary>
        /// The work tables are filled before DataPortal.Create runs, keyed by budget, new revision
        /// and the logged-in user. That user id must be stored in GlobalContext as GUID text,
        /// because the Guid constructor throws on anything else.
        /// </summary>
        public static RevisionEntity NewRevision(Guid budgetId, Guid newRevisionEntityId, bool bPopulateWrkItems)
        {
            //create temporary environment to work with
            if (bPopulateWrkItems)
            {
                PopulateEnvironment(budgetId, newRevisionEntityId, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            }
            
            return DataPortal.Create<RevisionEntity>(new CriteriaNewRevision(budgetId, newRevisionEntityId, bPopulateWrkItems));
        }

        /// <summary>
        /// Generates the budget id here and assigns it afterwards through the public setter, since
        /// create-from-project never loads BudgetId. Because it goes through SetProperty, the
        /// assignment is tracked and rules run.
        /// </summary>
        public static RevisionEntity NewRevisionFromProject(Guid newRevisionId, Guid projectId)
        {
            Guid newBudgetId = Guid.NewGuid();
            RevisionEntity revision = NewRevisionFromProject(newBudgetId, newRevisionId, projectId);
            revision.BudgetId = newBudgetId;
            return revision;
        }

        /// <summary>
        /// Always fills the work tables, unlike NewRevision, and then lets DataPortal_Create read
        /// the project's fiscal office.
        /// </summary>
        public static RevisionEntity NewRevisionFromProject(Guid newBudgetId, Guid newRevisionId, Guid projectId)
        {
            //create temporary environment to work with            
            PopulateEnvironment(newBudgetId, newRevisionId, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            
            return DataPortal.Create<RevisionEntity>(new CriteriaCreateFromProject(newRevisionId, projectId));
        }

        /// <summary>
        /// Short overload that always asks for work items and original values.
        /// </summary>
        public static RevisionEntity GetRevision(Guid budgetId, Guid revisionId, bool fromProfile = false, AlbezoEntity cpEntity = AlbezoEntity.Null)
        {
            return DataPortal.Fetch<RevisionEntity>(new CriteriaGetRevision(budgetId, revisionId, true, true, fromProfile, cpEntity));
        }

        public static RevisionEntity GetRevision(Guid budgetId, Guid revisionId, bool bPopulateWrkItems, bool bShowOriginal, bool fromProfile = false, AlbezoEntity cpEntity = AlbezoEntity.Null)
        {
            return DataPortal.Fetch<RevisionEntity>(new CriteriaGetRevision(budgetId, revisionId, bPopulateWrkItems, bShowOriginal, fromProfile, cpEntity));
        }

        /// <summary>
        /// Passes the id, wrapped in SingleCriteria, through the data portal to DataPortal_Delete.
        /// </summary>
        public static void DeleteRevision(Guid id)
        {
            DataPortal.Delete<RevisionEntity>(new SingleCriteria<RevisionEntity, Guid>(id));
        }
		
        /// <summary>
        /// Gives both the create and fetch paths a non-null empty history list before anything else
        /// loads.
        /// </summary>
        protected void InitializeLists()
        {
            LoadProperty(CommitedHistoryProperty, CommitedHistoryEntityList.NewList());            
        }

        /// <summary>
        /// Loads only the two ids, so every other field keeps its default value while the rules
        /// run. The tracking snapshot taken afterwards gives a later update its OriginalCommited
        /// baseline. CheckRules runs last, so the new object starts with its broken rules already
        /// known.
        /// </summary>
        protected void DataPortal_Create(CriteriaNewRevision criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(BudgetIdProperty, criteria.BudgetId);
            LoadProperty(RevisionIdProperty, criteria.NewRevisionId);

            //set undo points for dirty logic.
            SetupPropertyTracking();

            //invoke business rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Builds a new revision from a project: it loads the new revision id, reads the project's
        /// fiscal billing office, sets RevisionNum to 0, and then snapshots tracking and checks
        /// rules as the other create does.
        /// </summary>
        protected void DataPortal_Create(CriteriaCreateFromProject criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(RevisionIdProperty, criteria.NewRevisionId);

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder eSqlString = new StringBuilder();
            // The inner join requires the project to have an engagement. The left joins still
            // return a row when the project has no fiscal office. When the billing office is
            // marked deleted, its id is still returned and only its description comes back empty.
            eSqlString.Append("SELECT FP.FPBillingOfficeID AS FPBillOffId, BO.Description AS FPBillOff ");
            eSqlString.Append(@"FROM Project P  WITH (NOLOCK) INNER JOIN Engagement E  WITH (NOLOCK) ON E.EngagementID = P.EngagementID AND p.projectid = @projectId ");
            eSqlString.Append(@"LEFT OUTER JOIN ProjectFiscalOffice FP  WITH (NOLOCK) ON P.ProjectID = FP.ProjectID ");
            eSqlString.Append(@"LEFT OUTER JOIN BillingOffice BO  WITH (NOLOCK) ON BO.BillingOfficeID = FP.FPBillingOfficeID AND BO.Deleted = 0");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, eSqlString.ToString()))
            {
                // The project id is bound as a parameter rather than placed into the SQL text.
                db.AddInParameter(cmd, "@projectId", DbType.Guid, criteria.ProjectId);

                using (var safeDataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row is used. No row means the project or its engagement is
                    // missing, and RecordNotFoundException is thrown before any tracking or rule
                    // check.
                    if (safeDataReader.Read())
                    {
                        LoadProperty(FPBillingOfficeIdProperty, safeDataReader.GetIdentityField("FPBillOffId", "FPBillOff"));
                        LoadProperty(RevisionNumProperty, 0);
                    }
                    else
                        throw new RecordNotFoundException();
                }
            }

            //set undo points for dirty logic.
            SetupPropertyTracking();
            //invoke business rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Reads the revision from a multi-result procedure. It loads the header, the date range,
        /// the rev-rec values and the committed history, then takes the tracking snapshot and runs
        /// the rules.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetRevision criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            SqlDatabase db = CPUtilities.CreateDatabase();
            // The procedure name goes through ParseQueryForTempDb with the logged-in user and
            // either the entity or the budget id, depending on FromProfile.
            using (var cmd = (criteria.FromProfile)
                ? CPUtilities.GetStoredProcCommand(db, "[~daBudgetRevisionEdit_GetPK]".ParseQueryForTempDb(
                        new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()),
                        criteria.CPEntity, true))
                : CPUtilities.GetStoredProcCommand(db, "[~daBudgetRevisionEdit_GetPK]".ParseQueryForTempDb(
                        new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()),
                        criteria.BudgetId, true)))
            {
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, criteria.BudgetId);
                db.AddInParameter(cmd, "@RevisionId", DbType.Guid, criteria.RevisionId);
                // The logged-in user and the language come from GlobalContext. Both must be
                // present, or ToString throws before the query runs.
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                db.AddInParameter(cmd, "@PopulateWrkItems", DbType.Boolean, criteria.PopulateWrkItems);
                db.AddInParameter(cmd, "@ShowOriginal", DbType.Boolean, criteria.ShowOriginal);

                using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // An empty first result set makes the method return at once. The object then
                    // keeps its defaults, gets no OriginalValues snapshot, and runs no rule check.
                    if (reader.Read())
                    {
                        Fetch(reader);

                        // The result sets are read in a fixed order: header, start date, end date,
                        // rev-rec values, history. NextResult is called even when a set had no
                        // row, so an empty set does not shift the ones after it.
                        reader.NextResult();
                        if(reader.Read())
                        {
                            LoadProperty(StartDateProperty, reader.GetSmartDate("StartDate"));
                        }

                        reader.NextResult();
                        if (reader.Read())
                        {
                            LoadProperty(EndDateProperty, reader.GetSmartDate("EndDate"));
                        }

                        reader.NextResult();
                        if (reader.Read())
                        {
                            FetchRevRecInfo(reader);
                        }

                        reader.NextResult();
                        // The history list is built from whatever rows the last set holds; no rows
                        // gives an empty list.
                        LoadProperty(CommitedHistoryProperty, CommitedHistoryEntityList.GetList(reader));
                    }
                    else
                        return;
                }
            }

            // Taken after loading, so the Commited baseline is the value just read from the
            // database.
            SetupPropertyTracking();

            //invoke business rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps the first result set's columns onto managed fields with LoadProperty, so loading
        /// marks nothing dirty and runs no rules.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetId"));
            LoadProperty(RevisionIdProperty, reader.GetGuid("RevisionId"));
            LoadProperty(RevisionNameProperty, reader.GetString("RevisionName"));
            LoadProperty(RevisionNumProperty, reader.GetInt32("RevisionNum"));
            LoadProperty(RevisionDateProperty, reader.GetSmartDate("RevisionDate"));
            LoadProperty(FPBillingOfficeIdProperty, reader.GetIdentityField("FPBillingOfficeId", "FPBillOff"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(CommitedProperty, reader.GetBoolean("Commited"));
            // OriginalCommited is read from the same Commited column on purpose. It is the
            // baseline that SetupPropertyTracking snapshots and that
            // CreateCommitedHistoryRecordForUpdate compares against. The UI may change Commited,
            // but only a successful save in this class reloads OriginalCommited after a fetch.
            LoadProperty(OriginalCommitedProperty, reader.GetBoolean("Commited"));
            // IdentityField readers take the id column together with its description column, and
            // for users also an alternate-name column.
            LoadProperty(RevisionTypeIdProperty, reader.GetIdentityField("RevisionTypeId", "RevisionTypeDescription"));
            LoadProperty(TotalServiceExtBillingAmtProperty, reader.GetDecimal("TotalServiceExtBillingAmt"));
            LoadProperty(TotalExpenseExtBillingAmtProperty, reader.GetDecimal("TotalExpenseExtBillingAmt"));
            LoadProperty(TotalDeliverableAmtProperty, reader.GetDecimal("TotalDeliverableAmt"));
            LoadProperty(TotalProductExtBillingAmtProperty, reader.GetDecimal("TotalProductExtBillingAmt"));

            LoadProperty(TotalServiceExtResCostProperty, reader.GetDecimal("TotalServiceExtResCost"));
            LoadProperty(TotalServiceExtCostProperty, reader.GetDecimal("TotalServiceExtCost"));
            LoadProperty(TotalExpenseExtCostProperty, reader.GetDecimal("TotalExpenseExtCost"));
            LoadProperty(TotalProductExtCostProperty, reader.GetDecimal("TotalProductExtCost"));

            LoadProperty(ContingencyProperty, reader.GetDecimal("Contingency"));

            // Nullable readers keep a missing option code as null, which the date rules and save
            // then treat as not SelectExchangeRateDate.
            LoadProperty(ExchangeRateDateTypeProperty, reader.GetNullableInt16("ExchangeRateDateType"));
            LoadProperty(ExchangeRateDateProperty, reader.GetSmartDate("ExchangeRateDate"));
            LoadProperty(ActualsExchangeRateDateTypeProperty, reader.GetNullableInt16("ActualsExchangeRateDateType"));
            LoadProperty(ActualsExchangeRateDateProperty, reader.GetSmartDate("ActualsExchangeRateDate"));

            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
        }

        /// <summary>
        /// Column names differ from the property names here: TotalTandERevenue feeds RRMaxTandE,
        /// BudgetLM feeds RRLM, BudgetRRAF feeds RRAF and NewRevision feeds IsNewRevision. Insert
        /// and update send the first three back under those same column names.
        /// </summary>
        private void FetchRevRecInfo(CPSafeDataReader reader)
        {
            LoadProperty(RROnProperty, reader.GetBoolean("RROn"));
            LoadProperty(RRDelProperty, reader.GetBoolean("RRDel"));
            LoadProperty(RRChgProperty, reader.GetBoolean("RRChg"));
            LoadProperty(RRExpChgProperty, reader.GetBoolean("RRExpChg"));
            LoadProperty(RRTimeChgProperty, reader.GetBoolean("RRTimeChg"));
            LoadProperty(RRMaxTandEProperty, reader.GetDecimal("TotalTandERevenue"));
            LoadProperty(RRLMProperty, reader.GetDecimal("BudgetLM"));
            LoadProperty(RRAFProperty, reader.GetDecimal("BudgetRRAF"));
            LoadProperty(UseRevRecRulesProperty, reader.GetBoolean("UseRevRecRules"));

            LoadProperty(IsNewRevisionProperty, reader.GetBoolean("NewRevision"));
            LoadProperty(AllowUpdateProperty, reader.GetBoolean("AllowUpdate"));
            LoadProperty(AllowRRAFUpdateProperty, reader.GetBoolean("AllowRRAFUpdate"));
            LoadProperty(RecognizedAmountProperty, reader.GetDecimal("RecognizedAmount"));
        }

        /// <summary>
        /// Inserts the header row, saves the work items, records committed history and updates
        /// children, all in one transaction. It then resets the Commited baseline.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // Set before the transaction starts, because both the header insert and
            // SaveChildrenItems read it.
            LoadProperty(CreatedByProperty,
                        new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                // A single transaction covers the header insert, the work-item save and the child
                // updates, so a failure in any of them rolls all of them back.
                var tx = connection.BeginTransaction();
                try
                {
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "daBudgetRevision_Insert"))
                    {
                        cmd.Connection = connection;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                        db.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                        // SourceRevisionId is sent only here; the update procedure takes no such
                        // parameter.
                        db.AddInParameter(cmd, "@SourceRevisionId", DbType.Guid, ReadProperty(SourceRevisionIdProperty));
                        db.AddInParameter(cmd, "@RevisionName", DbType.String, ReadProperty(RevisionNameProperty));
                        db.AddInParameter(cmd, "@RevisionNum", DbType.Int32, ReadProperty(RevisionNumProperty));
                        db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty).DBValue);
                        db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                        db.AddInParameter(cmd, "@Commited", DbType.Boolean, ReadProperty(CommitedProperty));
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);

                        db.AddInParameter(cmd, "@RROn", DbType.Boolean, ReadProperty(RROnProperty));
                        db.AddInParameter(cmd, "@RRDel", DbType.Boolean, ReadProperty(RRDelProperty));
                        db.AddInParameter(cmd, "@RRChg", DbType.Boolean, ReadProperty(RRChgProperty));
                        db.AddInParameter(cmd, "@RRExpChg", DbType.Boolean, ReadProperty(RRExpChgProperty));
                        db.AddInParameter(cmd, "@RRTimeChg", DbType.Boolean, ReadProperty(RRTimeChgProperty));
                        db.AddInParameter(cmd, "@TotalTandERevenue", DbType.Decimal, ReadProperty(RRMaxTandEProperty));
                        db.AddInParameter(cmd, "@BudgetRRAF", DbType.Decimal, ReadProperty(RRAFProperty));
                        db.AddInParameter(cmd, "@UseRevRecRules", DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
                        db.AddInParameter(cmd, "@BudgetLM", DbType.Decimal, ReadProperty(RRLMProperty));

                        db.AddInParameter(cmd, "@TotalDeliverableAmt", DbType.Decimal, ReadProperty(TotalDeliverableAmtProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtCost", DbType.Decimal, ReadProperty(TotalServiceExtCostProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtBillingAmt", DbType.Decimal, ReadProperty(TotalServiceExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalExpenseExtCost", DbType.Decimal, ReadProperty(TotalExpenseExtCostProperty));
                        db.AddInParameter(cmd, "@TotalExpenseExtBillingAmt", DbType.Decimal, ReadProperty(TotalExpenseExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalProductExtCost", DbType.Decimal, ReadProperty(TotalProductExtCostProperty));
                        db.AddInParameter(cmd, "@TotalProductExtBillingAmt", DbType.Decimal, ReadProperty(TotalProductExtBillingAmtProperty));

                        db.AddInParameter(cmd, "@RevisionTypeId", DbType.Guid, ReadProperty(RevisionTypeIdProperty).DBValue);

                        db.AddInParameter(cmd, "@TotalServiceExtResCost", DbType.Decimal, ReadProperty(TotalServiceExtResCostProperty));

                        db.AddInParameter(cmd, "@Contingency", DbType.Decimal, ReadProperty(ContingencyProperty));

                        db.AddInParameter(cmd, "@ExchangeRateDateType", DbType.Int16, ReadProperty(ExchangeRateDateTypeProperty));
                        // Example: when the type equals SelectExchangeRateDate and a date is set,
                        // its DBValue is sent. When that type comes with an empty date, or the
                        // type is anything else, null is sent.
                        if ((int?)ReadProperty(ExchangeRateDateTypeProperty) == (int)ExchangeRateDateOptions.SelectExchangeRateDate)
                            db.AddInParameter(cmd, "@ExchangeRateDate", DbType.DateTime, ReadProperty(ExchangeRateDateProperty).IsEmpty ? null : ReadProperty(ExchangeRateDateProperty).DBValue);
                        else
                           db.AddInParameter(cmd, "@ExchangeRateDate", DbType.DateTime, null);

                        db.AddInParameter(cmd, "@ActualsExchangeRateDateType", DbType.Int16, ReadProperty(ActualsExchangeRateDateTypeProperty));
                        // The same rule applies to the actuals type and date.
                        if ((int?)ReadProperty(ActualsExchangeRateDateTypeProperty) == (int)ExchangeRateDateOptions.SelectExchangeRateDate)
                            db.AddInParameter(cmd, "@ActualsExchangeRateDate", DbType.DateTime, ReadProperty(ActualsExchangeRateDateProperty).IsEmpty ? null : ReadProperty(ActualsExchangeRateDateProperty).DBValue);
                        else
                            db.AddInParameter(cmd, "@ActualsExchangeRateDate", DbType.DateTime, null);

                        cmd.ExecuteNonQuery();
                    }

                    // SaveChildrenItems reads IsNew to choose CreatedBy as the resource id. IsNew
                    // is still true at this point, because CSLA marks the object old only after
                    // DataPortal_Insert returns.
                    SaveChildrenItems(tx);
                    // On insert a history record is always added, whatever the Commited value.
                    CreateCommitedHistoryRecordForInsert();
                    // Runs after the history item is added, so the new item already exists when
                    // the children are written in this transaction.
                    FieldManager.UpdateChildren(tx);
                    tx.Commit();
                    // The baseline is reset only after commit. A rolled-back save keeps the old
                    // baseline, so the next attempt still sees the change.
                    LoadProperty(OriginalCommitedProperty, ReadProperty(CommitedProperty));
                    SetupPropertyTracking();
                }
                catch (Exception)
                {
                    // Undoes every statement run on this transaction and rethrows the same
                    // exception, keeping its stack.
                    tx.Rollback();
                    throw;
                }

                // Reached only on success; on failure the using block still disposes the
                // connection.
                connection.Close();
            }
        }

        private void SaveCopyRevisionAllocations(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_CopyBudgetRevisionAllocations"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                cmd.ExecuteNonQuery();
            }
        }

        protected override void DataPortal_Update()
        {
            // Set before the transaction, because the header update and SaveChildrenItems both
            // read UpdatedBy.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>( new Guid?(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                var tx = connection.BeginTransaction();
                try
                {
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "daBudgetRevision_Update"))
                    {
                        cmd.Connection = connection;
                        cmd.Transaction = tx;
                        // Sends the same parameters as insert, except that SourceRevisionId and
                        // CreatedBy are not sent and UpdatedBy is sent in their place.
                        db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                        db.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                        db.AddInParameter(cmd, "@RevisionName", DbType.String, ReadProperty(RevisionNameProperty));
                        db.AddInParameter(cmd, "@RevisionNum", DbType.Int32, ReadProperty(RevisionNumProperty));
                        db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty).DBValue);
                        db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                        db.AddInParameter(cmd, "@Commited", DbType.Boolean, ReadProperty(CommitedProperty));
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);

                        db.AddInParameter(cmd, "@RROn", DbType.Boolean, ReadProperty(RROnProperty));
                        db.AddInParameter(cmd, "@RRDel", DbType.Boolean, ReadProperty(RRDelProperty));
                        db.AddInParameter(cmd, "@RRChg", DbType.Boolean, ReadProperty(RRChgProperty));
                        db.AddInParameter(cmd, "@RRExpChg", DbType.Boolean, ReadProperty(RRExpChgProperty));
                        db.AddInParameter(cmd, "@RRTimeChg", DbType.Boolean, ReadProperty(RRTimeChgProperty));
                        db.AddInParameter(cmd, "@TotalTandERevenue", DbType.Decimal, ReadProperty(RRMaxTandEProperty));
                        db.AddInParameter(cmd, "@BudgetRRAF", DbType.Decimal, ReadProperty(RRAFProperty));
                        db.AddInParameter(cmd, "@UseRevRecRules", DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
                        db.AddInParameter(cmd, "@BudgetLM", DbType.Decimal, ReadProperty(RRLMProperty));

                        db.AddInParameter(cmd, "@TotalDeliverableAmt", DbType.Decimal, ReadProperty(TotalDeliverableAmtProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtCost", DbType.Decimal, ReadProperty(TotalServiceExtCostProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtBillingAmt", DbType.Decimal, ReadProperty(TotalServiceExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalExpenseExtCost", DbType.Decimal, ReadProperty(TotalExpenseExtCostProperty));
                        db.AddInParameter(cmd, "@TotalExpenseExtBillingAmt", DbType.Decimal, ReadProperty(TotalExpenseExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalProductExtCost", DbType.Decimal, ReadProperty(TotalProductExtCostProperty));
                        db.AddInParameter(cmd, "@TotalProductExtBillingAmt", DbType.Decimal, ReadProperty(TotalProductExtBillingAmtProperty));

                        db.AddInParameter(cmd, "@RevisionTypeId", DbType.Guid, ReadProperty(RevisionTypeIdProperty).DBValue);

                        db.AddInParameter(cmd, "@TotalServiceExtResCost", DbType.Decimal, ReadProperty(TotalServiceExtResCostProperty));

                        db.AddInParameter(cmd, "@Contingency", DbType.Decimal, ReadProperty(ContingencyProperty));

                        db.AddInParameter(cmd, "@ExchangeRateDateType", DbType.Int16, ReadProperty(ExchangeRateDateTypeProperty));
                        // Same date rule as insert: the date is sent only when the type equals
                        // SelectExchangeRateDate and the date is not empty; otherwise null is
                        // sent.
                        if ((int?)ReadProperty(ExchangeRateDateTypeProperty) == (int)ExchangeRateDateOptions.SelectExchangeRateDate)
                            db.AddInParameter(cmd, "@ExchangeRateDate", DbType.DateTime, ReadProperty(ExchangeRateDateProperty).IsEmpty ? null : ReadProperty(ExchangeRateDateProperty).DBValue);
                        else
                            db.AddInParameter(cmd, "@ExchangeRateDate", DbType.DateTime, null);

                        db.AddInParameter(cmd, "@ActualsExchangeRateDateType", DbType.Int16, ReadProperty(ActualsExchangeRateDateTypeProperty));
                        if ((int?)ReadProperty(ActualsExchangeRateDateTypeProperty) == (int)ExchangeRateDateOptions.SelectExchangeRateDate)
                            db.AddInParameter(cmd, "@ActualsExchangeRateDate", DbType.DateTime, ReadProperty(ActualsExchangeRateDateProperty).IsEmpty ? null : ReadProperty(ActualsExchangeRateDateProperty).DBValue);
                        else
                            db.AddInParameter(cmd, "@ActualsExchangeRateDate", DbType.DateTime, null);

                        cmd.ExecuteNonQuery();
                    }

                    // IsNew is false here, so SaveChildrenItems sends UpdatedBy as the resource
                    // id.
                    SaveChildrenItems(tx);
                    // Unlike insert, a record is added only when Commited differs from the
                    // snapshot. Example: fetched false, set to true and saved gives a record with
                    // true; set back to false before saving gives none.
                    CreateCommitedHistoryRecordForUpdate();
                    FieldManager.UpdateChildren(tx);

                    tx.Commit();
                    // Running the reset after commit means the next save compares against the
                    // value just stored.
                    LoadProperty(OriginalCommitedProperty, ReadProperty(CommitedProperty));
                    SetupPropertyTracking();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }

                connection.Close();
            }            
        }

        /// <summary>
        /// delete request entities.
        /// </summary>
        protected void DeleteRequestEntity(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sqlQueryBuilder = new StringBuilder();

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlQueryBuilder.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                cmd.ExecuteNonQuery();
            }
        }

        protected void DeleteIPAssociations(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sqlQueryBuilder = new StringBuilder();

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlQueryBuilder.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Runs the per-user work-item save procedure on the caller's transaction, with the
        /// category flags deciding what it writes. If the result has at least one table, the first
        /// one replaces RevisedItemsForUDF; otherwise the previous value stays.
        /// </summary>
        protected void SaveChildrenItems(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            
            // The procedure name is built with the logged-in user and BudgetId, which must match
            // the values PopulateEnvironment used when it filled the work tables.
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "[~BGT_SaveBudgetRevisionItems]".ParseQueryForTempDb(
                        new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()),
                        ReadProperty(BudgetIdProperty), true)))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                db.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));

                // The resource id is CreatedBy while the object is new and UpdatedBy after that;
                // each is set by the save method that calls this one.
                if (IsNew)
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                else
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);

                db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty).DBValue);
                db.AddInParameter(cmd, "@bSaveContingencies", DbType.Boolean, ReadProperty(bSaveContingenciesProperty));
                db.AddInParameter(cmd, "@bSaveServices", DbType.Boolean, ReadProperty(bSaveServicesProperty));
                db.AddInParameter(cmd, "@bSaveProducts", DbType.Boolean, ReadProperty(bSaveProductsProperty));
                db.AddInParameter(cmd, "@bSaveExpenses", DbType.Boolean, ReadProperty(bSaveExpensesProperty));
                db.AddInParameter(cmd, "@bSaveFixedFees", DbType.Boolean, ReadProperty(bSaveFixedFeesProperty));
                // The parameter name is the one the procedure expects, spelled as it stands.
                db.AddInParameter(cmd, "@bSaveAssosiation", DbType.Boolean, ReadProperty(bSaveAssociationsProperty));
                //call the sp that saves the children
                using (var ds = db.ExecuteDataSet(cmd, tx))
                {
                    //save the tems for UDFs
                    if (ds.Tables.Count > 0)                    
                        RevisedItemsForUDF = ds.Tables[0];
                }
            }
        }

        /// <summary>
        /// Deleting a loaded object forwards its RevisionId to the same handler that DeleteRevision
        /// reaches through the data portal.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            DataPortal_Delete(new SingleCriteria<RevisionEntity, Guid>(ReadProperty(RevisionIdProperty)));
        }
        
        protected void DataPortal_Delete(SingleCriteria<RevisionEntity, Guid> criteria)
        {
        }

        /// <summary>
        /// Passes the product, fixed-fee, service and expense work-table names, the logged-in user
        /// and the given id to TempDbUtility.PrepareEnvironment, with false as the last argument.
        /// </summary>
        public static void ClearCPTempTables(Guid id)
        {
            TempDbUtility.PrepareEnvironment(new List<TempDbUtility.TempDbObject>
            {                
                TempDbUtility.TempDbObject.Make("~BudgetWrkFiscalRollup"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkProductMilestone"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkProductRequest"),
                TempDbUtility.TempDbObject.Make("~IP_BudgetProductWrkSourceLink"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkProduct"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkPrdFiscalPeriods"),
                
                TempDbUtility.TempDbObject.Make("~BudgetWrkFixedFeeMilestone"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkFixedFeeSchedule"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkFixedFeeRequest"),
                TempDbUtility.TempDbObject.Make("~IP_BudgetFixedFeeWrkSourceLink"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkFixedFee"),
                
                TempDbUtility.TempDbObject.Make("~BudgetWrkFFFiscalPeriods"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkRevisedFF"),
                
                TempDbUtility.TempDbObject.Make("~BudgetWrkServices"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkSrvFiscalPeriods"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkServicesRequest"),
                TempDbUtility.TempDbObject.Make("~IP_BudgetServiceWrkSourceLink"),
                
                TempDbUtility.TempDbObject.Make("~BudgetWrkExpense"),
                TempDbUtility.TempDbObject.Make("~BudgetWrkExpFiscalPeriods"),
                TempDbUtility.TempDbObject.Make("~IP_BudgetExpenseWrkSourceLink"),
            }, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), id, false);
        }

        /// <summary>
        /// Public and static so the factories can call it before DataPortal.Create. It runs the
        /// fiscal-period work-table procedure in its own committed transaction, separate from any
        /// later save, so the work tables stay filled even if the object is never saved.
        /// </summary>
        public static void PopulateEnvironment(Guid budgetId, Guid revisionId, Guid resourceId)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                var tx = connection.BeginTransaction();
                try
                {
                    // The procedure name is built from resourceId and budgetId, the same pair
                    // SaveChildrenItems later uses to find these work tables.
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "[~BGT_InsertWrkFiscalPeriods]".ParseQueryForTempDb(
                        resourceId, budgetId, true)))
                    {
                        cmd.Connection = connection;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@BudgetId", DbType.Guid, budgetId);
                        db.AddInParameter(cmd, "@RevisionId", DbType.Guid, revisionId);
                        db.AddInParameter(cmd, "@UserId", DbType.Guid, resourceId);
                        cmd.ExecuteNonQuery();
                        // The commit follows the command's execution, so a failed execution skips
                        // it and goes to the rollback below.
                        tx.Commit();
                    }

                }

                catch (Exception)
                {
                    // Rolls back and rethrows, so the caller's factory never reaches
                    // DataPortal.Create.
                    tx.Rollback();
                    throw;
                }
                finally
                {
                    // The finally block closes the connection on every path, including after a
                    // rethrow.
                    connection.Close();
                }
            }
        }

        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            base.PropertyHasChanged(property);


        }

        /// <summary>
        /// Filled only by SetupPropertyTracking, with a single OriginalCommited key. It stays null
        /// until a create, a fetch that found a row, or a successful save has run.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Creates the list if it is null, then asks it for a new item stamped with the current
        /// Commited value and the logged-in user, with an empty display name.
        /// </summary>
        public void CreateCommitedHistoryRecordForInsert()
        {
            if (CommitedHistory == null)
            {
                LoadProperty(CommitedHistoryProperty, CommitedHistoryEntityList.NewList());
            }
            CommitedHistoryEntityList editList = CommitedHistory;

            CommitedHistoryEntity item = editList.NewItem();
            item.Commited = Commited;
            item.ChangedBy = new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "");
        }

        /// <summary>
        /// Precondition: OriginalValues must already hold the OriginalCommited key set by
        /// SetupPropertyTracking. The stored value is cast to bool before it is compared with
        /// Commited.
        /// </summary>
        public void CreateCommitedHistoryRecordForUpdate()
        {
            if ((bool)(OriginalValues["OriginalCommited"].Value) != Commited)
            {
                if (CommitedHistory == null)
                {
                    LoadProperty(CommitedHistoryProperty, CommitedHistoryEntityList.NewList());
                }
                CommitedHistoryEntityList editList = CommitedHistory;

                CommitedHistoryEntity item = editList.NewItem();
                item.Commited = Commited;
                item.ChangedBy = new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "");
            }
        }

        /// <summary>
        /// to be called during Fetch or Update
        /// </summary>
        public void SetupPropertyTracking()
        {
            // A fresh dictionary replaces any earlier snapshot, so each call sets a new baseline
            // instead of adding to the old one.
            OriginalValues = new MobileDictionary<string, IDataField>();

            // Reads OriginalCommited, not Commited. After a save, callers reload OriginalCommited
            // first so that the snapshot matches what was stored.
            DataField<bool> origCommited = new DataField<bool>(ReadProperty(OriginalCommitedProperty));
            OriginalValues.Add("OriginalCommited", origCommited);
        }
    }

}
