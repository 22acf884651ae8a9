/*
 * Holds one fixed-fee row of a budget revision as a CSLA business object: each field is a
 * registered property, and this object is read from, inserted into and updated in tables whose
 * tilde-prefixed names are passed through ParseQueryForTempDb with a user id and the budget id.
 * Rows normally arrive through Child_Fetch, which loads every column and then keeps a clone in
 * OriginalFixedFeeEntity. The date rule compares the live values against that clone, but only
 * after PropertyHasChanged has set changeRule_Changed for one of the tracked properties. New rows
 * come from the two DataPortal_Create overloads, and copies are made by a stored procedure.
 * Inserts and updates run inside a caller-supplied or locally opened transaction, and each one
 * ends by either redistributing fiscal periods or saving the child lists, depending on
 * DistributeEvenly.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq.Expressions;
using System.Text;

using Csla;
using Csla.Data;
using Csla.Core;
using Csla.Serialization;
using Albezo.BusinessServices.Contact;
using Albezo.BusinessServices.Calendar;
using Albezo.BusinessServices.Project;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla.Rules.CommonRules;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using System.Security.Principal;
using System.Reflection;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.BusinessServices.Opportunity;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Class FixedFeeEntity. 
    /// </summary>
    [Serializable]
    public class FixedFeeEntity
        : CPBusinessBase<FixedFeeEntity>, IMetadata
    {
        private const string NULLID = "00000000-0000-0000-0000-000000000000";

        #region [Authorization METADATA]

        /// <summary>
        /// Builds a new MetadataCache on every read and asks it for the "BudgetFixedFeeEntity"
        /// entry, the same key AddBusinessRules hands to the rules loader, so the authorization
        /// metadata and the validation metadata come from one source.
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get
            {
                return new MetadataCache().Get("BudgetFixedFeeEntity");
            }
        }

        #endregion

        #region [PROPERTIES]

        /// <summary>
        /// Key of this row. The create criteria set it, the reader loads it, the update's WHERE
        /// clause matches on it, and the fiscal-period and delete commands receive it.
        /// </summary>
        public static readonly PropertyInfo<Guid> BudgetFixedFeeIdProperty = RegisterProperty<Guid>(p => p.BudgetFixedFeeId);
        public Guid BudgetFixedFeeId
        {
            get { return GetProperty(BudgetFixedFeeIdProperty); }
            set { SetProperty(BudgetFixedFeeIdProperty, value); }
        }

        /// <summary>
        /// Used in two ways. It is a filter column in every command, and it is also passed with a
        /// user id to ParseQueryForTempDb, which resolves the tilde-prefixed table and procedure
        /// names.
        /// </summary>
        public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(p => p.BudgetId);
        public Guid BudgetId
        {
            get { return GetProperty(BudgetIdProperty); }
            set { SetProperty(BudgetIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(p => p.RevisionId);
        public Guid RevisionId
        {
            get { return GetProperty(RevisionIdProperty); }
            set { SetProperty(RevisionIdProperty, value); }
        }

        /// <summary>
        /// Loaded by Fetch and sent only to the fiscal-period redistribution procedure. The insert
        /// and update statements do not carry it.
        /// </summary>
        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
        public Guid EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> ProjectProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Project);
        public IdentityField<Guid?> Project
        {
            get { return GetProperty(ProjectProperty); }
            set { SetProperty(ProjectProperty, value); }
        }


        /// <summary>
        /// Drives both date lookups. FFDateWithinBODateRangeRule skips its check when this is
        /// Guid.Empty, and LoadCurrentStartDate uses it to fetch billing office and current fiscal
        /// dates.
        /// </summary>
        public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
        public Guid FPBillingOfficeId
        {
            get { return GetProperty(FPBillingOfficeIdProperty); }
            set { SetProperty(FPBillingOfficeIdProperty, value); }
        }

        public static readonly PropertyInfo<string> DeliverableNameProperty = RegisterProperty<string>(p => p.DeliverableName);
        public string DeliverableName
        {
            get { return GetProperty(DeliverableNameProperty); }
            set { SetProperty(DeliverableNameProperty, value); }
        }

        /// <summary>
        /// Capped by the MaxValueRule added in AddRules. Any change to it sets changeRule_Changed,
        /// which lets ValidateDatesRule run.
        /// </summary>
        public static readonly PropertyInfo<decimal> DeliverableAmountProperty = RegisterProperty<decimal>(p => p.DeliverableAmount);
        public decimal DeliverableAmount
        {
            get { return GetProperty(DeliverableAmountProperty); }
            set { SetProperty(DeliverableAmountProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> TotalAmountProperty = RegisterProperty<decimal?>(p => p.TotalAmount);
        public decimal? TotalAmount
        {
            get { return GetProperty(TotalAmountProperty); }
            set { SetProperty(TotalAmountProperty, value); }
        }


        /// <summary>
        /// Loaded by Fetch only. Neither the insert nor the update command includes it, so changes
        /// made to it here are not written back.
        /// </summary>
        public static readonly PropertyInfo<decimal> OrigDeliverableAmountProperty = RegisterProperty<decimal>(p => p.OrigDeliverableAmount);
        public decimal OrigDeliverableAmount
        {
            get { return GetProperty(OrigDeliverableAmountProperty); }
            set { SetProperty(OrigDeliverableAmountProperty, value); }
        }


        /// <summary>
        /// Loaded from the HidDeliverableAmount column, not a column of its own name. No save
        /// command writes it.
        /// </summary>
        public static readonly PropertyInfo<decimal> RemainingAmountProperty = RegisterProperty<decimal>(c => c.RemainingAmount);
        public decimal RemainingAmount
        {
            get { return GetProperty(RemainingAmountProperty); }
            set { SetProperty(RemainingAmountProperty, value); }
        }

        /// <summary>
        /// Checked against CurrentStartDate by ValidateDatesRule and against the billing office
        /// start and end dates by FFDateWithinBODateRangeRule.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> BudgetFixedFeeDateProperty = RegisterProperty<SmartDate>(p => p.BudgetFixedFeeDate);
        /// <summary>
        /// Property BudgetFixedFeeDate .
        /// </summary>
        public SmartDate BudgetFixedFeeDate
        {
            get { return GetProperty(BudgetFixedFeeDateProperty); }
            set { SetProperty(BudgetFixedFeeDateProperty, value); }
        }


        public static readonly PropertyInfo<int?> NumOfFPProperty = RegisterProperty<int?>(c => c.NumOfFP);
        public int? NumOfFP
        {
            get { return GetProperty(NumOfFPProperty); }
            set { SetProperty(NumOfFPProperty, value); }
        }

        #region RevenueMethod
        /// <summary>
        /// When UseRevRecRules is true, a null or IsEmpty value here is reported by
        /// ValidateRevenueMethodRule. The insert and update send its DBValue, or null when the
        /// field itself is null.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<int?>> RevenueMethodProperty = RegisterProperty<IdentityField<int?>>(c => c.RevenueMethod);
        /// <summary>
        /// Property RevenueMethod.
        /// </summary>
        public IdentityField<int?> RevenueMethod
        {
            get { return GetProperty(RevenueMethodProperty); }
            set { SetProperty(RevenueMethodProperty, value); }
        }
        #endregion

        #region UseRevRecRules
        /// <summary>
        /// Loaded from the RecRule column through Convert.ToBoolean. Changing it re-runs the rules
        /// on RevenueMethod, so the pair always validates together.
        /// </summary>
        public static readonly PropertyInfo<bool> UseRevRecRulesProperty = RegisterProperty<bool>(c => c.UseRevRecRules);
        public bool UseRevRecRules
        {
            get { return GetProperty(UseRevRecRulesProperty); }
            set { SetProperty(UseRevRecRulesProperty, value); }
        }
        #endregion

        #region FixedFeeId

        /// <summary>
        /// Sent only by the insert command. The update statement leaves the stored value untouched.
        /// </summary>
        public static readonly PropertyInfo<Guid?> FixedFeeIdProperty = RegisterProperty<Guid?>(c => c.FixedFeeId);
        public Guid? FixedFeeId
        {
            get { return GetProperty(FixedFeeIdProperty); }
            set { SetProperty(FixedFeeIdProperty, value); }
        }
        #endregion

        #region Capital

        public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(c => c.Capital);
        public bool Capital
        {
            get { return GetProperty(CapitalProperty); }
            set { SetProperty(CapitalProperty, value); }
        }
        #endregion

        #region BudgetItemType

        /// <summary>
        /// Loaded from the BudgetItemType and BudgetItemTypeName columns. Both save paths check it
        /// for null before reading DBValue.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> BudgetItemTypeProperty = RegisterProperty<IdentityField<Guid?>>(c => c.BudgetItemType);
        public IdentityField<Guid?> BudgetItemType
        {
            get { return GetProperty(BudgetItemTypeProperty); }
            set { SetProperty(BudgetItemTypeProperty, value); }
        }
        #endregion

        #region WorksheetUpdated

        public static readonly PropertyInfo<bool> WorksheetUpdatedProperty = RegisterProperty<bool>(c => c.WorksheetUpdated);
        public bool WorksheetUpdated
        {
            get { return GetProperty(WorksheetUpdatedProperty); }
            set { SetProperty(WorksheetUpdatedProperty, value); }
        }
        #endregion

        #region Manual

        public static readonly PropertyInfo<bool> ManualProperty = RegisterProperty<bool>(c => c.Manual);
        public bool Manual
        {
            get { return GetProperty(ManualProperty); }
            set { SetProperty(ManualProperty, value); }
        }
        #endregion

        #region FixedFeeType

        public static readonly PropertyInfo<string> FixedFeeTypeProperty = RegisterProperty<string>(c => c.FixedFeeType);
        public string FixedFeeType
        {
            get { return GetProperty(FixedFeeTypeProperty); }
            set { SetProperty(FixedFeeTypeProperty, value); }
        }
        #endregion

        #region IncludedInTotal

        /// <summary>
        /// One of the six values ValidateDatesRule compares with the fetched snapshot. Changing it
        /// sets changeRule_Changed.
        /// </summary>
        public static readonly PropertyInfo<bool> IncludedInTotalProperty = RegisterProperty<bool>(c => c.IncludedInTotal);
        public bool IncludedInTotal
        {
            get { return GetProperty(IncludedInTotalProperty); }
            set { SetProperty(IncludedInTotalProperty, value); }
        }
        #endregion

        #region ExpectedRevAmt

        public static readonly PropertyInfo<decimal?> ExpectedRevAmtProperty = RegisterProperty<decimal?>(c => c.ExpectedRevAmt);
        public decimal? ExpectedRevAmt
        {
            get { return GetProperty(ExpectedRevAmtProperty); }
            set { SetProperty(ExpectedRevAmtProperty, value); }
        }

        #endregion

        #region PastFPAmount
        public static readonly PropertyInfo<decimal?> PastFPAmountProperty = RegisterProperty<decimal?>(c => c.PastFPAmount);
        public decimal? PastFPAmount
        {
            get { return GetProperty(PastFPAmountProperty); }
            set { SetProperty(PastFPAmountProperty, value); }
        }
        #endregion

        #region Modified

        public static readonly PropertyInfo<bool> ModifiedProperty = RegisterProperty<bool>(c => c.Modified);
        public bool Modified
        {
            get { return GetProperty(ModifiedProperty); }
            set { SetProperty(ModifiedProperty, value); }
        }

        #endregion

        #region LM

        public static readonly PropertyInfo<decimal?> LMProperty = RegisterProperty<decimal?>(c => c.LM);
        public decimal? LM
        {
            get { return GetProperty(LMProperty); }
            set { SetProperty(LMProperty, value); }
        }
        #endregion

        #region PastReplaced

        public static readonly PropertyInfo<bool> PastReplacedProperty = RegisterProperty<bool>(c => c.PastReplaced);
        public bool PastReplaced
        {
            get { return GetProperty(PastReplacedProperty); }
            set { SetProperty(PastReplacedProperty, value); }
        }
        #endregion

        #region DerivedFromId

        /// <summary>
        /// Written by the update command only, as null when empty. Insert does not send it.
        /// </summary>
        public static readonly PropertyInfo<Guid?> DerivedFromIdProperty = RegisterProperty<Guid?>(c => c.DerivedFromId);
        public Guid? DerivedFromId
        {
            get { return GetProperty(DerivedFromIdProperty); }
            set { SetProperty(DerivedFromIdProperty, value); }
        }
        #endregion

        #region Comments

        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(c => c.Comments);
        public string Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }
        #endregion

        #region IsLinkedToFundingSource

        public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty = RegisterProperty<bool>(p => p.IsLinkedToFundingSource);
        public bool IsLinkedToFundingSource
        {
            get { return GetProperty(IsLinkedToFundingSourceProperty); }
            set { SetProperty(IsLinkedToFundingSourceProperty, value); }
        }
        #endregion

        #region AllowReplacePast

        public static readonly PropertyInfo<bool> AllowReplacePastProperty = RegisterProperty<bool>(p => p.AllowReplacePast);
        public bool AllowReplacePast
        {
            get { return GetProperty(AllowReplacePastProperty); }
            set { SetProperty(AllowReplacePastProperty, value); }
        }
        #endregion

        #region StrRequestIds

        /// <summary>
        /// Filled by Fetch only; no save command here sends it.
        /// </summary>
        public static readonly PropertyInfo<string> StrRequestIdsProperty = RegisterProperty<string>(c => c.StrRequestIds);
        public string StrRequestIds
        {
            get { return GetProperty(StrRequestIdsProperty); }
            set { SetProperty(StrRequestIdsProperty, value); }
        }
        #endregion

        #region RequestNumber

        /// <summary>
        /// Loaded from the StrRequestNums column. Like StrRequestIds, it is only read here.
        /// </summary>
        public static readonly PropertyInfo<string> RequestNumberProperty = RegisterProperty<string>(c => c.RequestNumber);
        public string RequestNumber
        {
            get { return GetProperty(RequestNumberProperty); }
            set { SetProperty(RequestNumberProperty, value); }
        }
        #endregion

        #region Currency

        /// <summary>
        /// Built by GetCodeField from the CurrencyCode and Currency columns. Saves send only the
        /// code; the update statement re-reads the description from CurrencyDescription by that
        /// code.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> CurrencyProperty = RegisterProperty<IdentityField<string>>(p => p.Currency);
        public IdentityField<string> Currency
        {
            get { return GetProperty(CurrencyProperty); }
            set { SetProperty(CurrencyProperty, value); }
        }

        #endregion

        #region Exchangerate

        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
        public decimal ExchangeRate
        {
            get { return GetProperty(ExchangeRateProperty); }
            set { SetProperty(ExchangeRateProperty, value); }
        }
        #endregion

        #region DistributeEvenly

        /// <summary>
        /// Picks what happens after the row is inserted or updated. True calls the redistribution
        /// procedure inside the same transaction; false calls FieldManager.UpdateChildren instead.
        /// Fetch never loads it, so a fetched object starts with the default until something sets
        /// it.
        /// </summary>
        public static readonly PropertyInfo<bool> DistributeEvenlyProperty = RegisterProperty<bool>(p => p.DistributeEvenly);
        public bool DistributeEvenly
        {
            get { return GetProperty(DistributeEvenlyProperty); }
            set { SetProperty(DistributeEvenlyProperty, value); }
        }
        #endregion

        #region UserAction

        /// <summary>
        /// Insert sends it as is, while the update substitutes "U" when it is null or empty.
        /// </summary>
        public static readonly PropertyInfo<string> UserActionProperty = RegisterProperty<string>(p => p.UserAction);
        public string UserAction
        {
            get { return GetProperty(UserActionProperty); }
            set { SetProperty(UserActionProperty, value); }
        }
        #endregion

        public static readonly PropertyInfo<bool> SaveFiscalPeriodProperty = RegisterProperty<bool>(c => c.SaveFiscalPeriod, "", true);
        public bool SaveFiscalPeriod
        {
            get { return GetProperty(SaveFiscalPeriodProperty); }
            set { SetProperty(SaveFiscalPeriodProperty, value); }
        }

        #region SaveFiscalPeriodFromSchedule

        /// <summary>
        /// Registered with a default of false, and Fetch loads false explicitly, so every fetched
        /// object starts with it cleared.
        /// </summary>
        public static readonly PropertyInfo<bool> SaveFiscalPeriodFromScheduleProperty = RegisterProperty<bool>(c => c.SaveFiscalPeriodFromSchedule, "", false);
        public bool SaveFiscalPeriodFromSchedule
        {
            get { return GetProperty(SaveFiscalPeriodFromScheduleProperty); }
            set { SetProperty(SaveFiscalPeriodFromScheduleProperty, value); }
        }
        #endregion

        #region #5614

        #region OriginalFixedFeeEntity

        /// <summary>
        /// Snapshot taken by Child_Fetch straight after loading. ValidateDatesRule compares against
        /// it, so on objects built by either DataPortal_Create overload it stays null and that rule
        /// reports nothing.
        /// </summary>
        public static readonly PropertyInfo<FixedFeeEntity> OriginalFixedFeeEntityProperty = RegisterProperty<FixedFeeEntity>(c => c.OriginalFixedFeeEntity);
        public FixedFeeEntity OriginalFixedFeeEntity
        {
            get { return GetProperty(OriginalFixedFeeEntityProperty); }
            set { SetProperty(OriginalFixedFeeEntityProperty, value); }
        }

        #endregion

        #region EditPastFiscal

        /// <summary>
        /// Selects the lower bound LoadCurrentStartDate stores. True uses the billing office start
        /// date; false uses the start of the current fiscal period. Toggling it relative to the
        /// snapshot makes ValidateDatesRule reload CurrentStartDate.
        /// </summary>
        public static readonly PropertyInfo<bool> EditPastFiscalProperty = RegisterProperty<bool>(c => c.EditPastFiscal);
        public bool EditPastFiscal
        {
            get { return GetProperty(EditPastFiscalProperty); }
            set { SetProperty(EditPastFiscalProperty, value); }
        }
        #endregion

        #region CurrentStartDate

        /// <summary>
        /// Filled only by LoadCurrentStartDate. ValidateDatesRule calls that method only when
        /// EditPastFiscal differs from the snapshot, so otherwise the comparison uses whatever
        /// value this property already holds.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CurrentStartDateProperty = RegisterProperty<SmartDate>(c => c.CurrentStartDate);
        public SmartDate CurrentStartDate
        {
            get { return GetProperty(CurrentStartDateProperty); }
            set { SetProperty(CurrentStartDateProperty, value); }
        }
        #endregion

        #region BillingOfficeStartDate

        /// <summary>
        /// Set together with BillingOfficeEndDate by LoadCurrentStartDate from the billing office
        /// dates lookup. It becomes CurrentStartDate when EditPastFiscal is true.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> BillingOfficeStartDateProperty = RegisterProperty<SmartDate>(c => c.BillingOfficeStartDate);
        public SmartDate BillingOfficeStartDate
        {
            get { return GetProperty(BillingOfficeStartDateProperty); }
            set { SetProperty(BillingOfficeStartDateProperty, value); }
        }
        #endregion

        #region BillingOfficeEndDate

        public static readonly PropertyInfo<SmartDate> BillingOfficeEndDateProperty = RegisterProperty<SmartDate>(c => c.BillingOfficeEndDate);
        public SmartDate BillingOfficeEndDate
        {
            get { return GetProperty(BillingOfficeEndDateProperty); }
            set { SetProperty(BillingOfficeEndDateProperty, value); }
        }
        #endregion

        #endregion #5614

        #region FFCO

        #region TYPE

        /// <summary>
        /// Loaded from the Type column by Fetch. No save command sends it.
        /// </summary>
        public static readonly PropertyInfo<int> TypeProperty = RegisterProperty<int>(c => c.Type);
        public int Type
        {
            get { return GetProperty(TypeProperty); }
            set { SetProperty(TypeProperty, value); }
        }
        #endregion

        #region FFTYPE

        /// <summary>
        /// Loaded by Fetch through Convert.ToBoolean and sent by both insert and update.
        /// </summary>
        public static readonly PropertyInfo<bool> FFTypeProperty = RegisterProperty<bool>(c => c.FFType);
        public bool FFType
        {
            get { return GetProperty(FFTypeProperty); }
            set { SetProperty(FFTypeProperty, value); }
        }
        #endregion

        #region SXML

        public static readonly PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
        public string sXML
        {
            get { return GetProperty(sXMLProperty); }
            set { SetProperty(sXMLProperty, value); }
        }
        #endregion

        #region DISPLAYORDER

        /// <summary>
        /// Sent by the insert command only. Fetch does not read it and the update does not write
        /// it.
        /// </summary>
        public static readonly PropertyInfo<int> DisplayOrderProperty = RegisterProperty<int>(c => c.DisplayOrder);
        public int DisplayOrder
        {
            get { return GetProperty(DisplayOrderProperty); }
            set { SetProperty(DisplayOrderProperty, value); }
        }
        #endregion

        #region FIXEDFEEFISCALPERIODS

        /// <summary>
        /// Child list saved through FieldManager.UpdateChildren when DistributeEvenly is false.
        /// Fetch does not fill it, so it holds a value only if something sets it.
        /// </summary>
        public static readonly PropertyInfo<FixedFeeFiscalPeriodEntityList> FixedFeeFiscalPeriodsProperty = RegisterProperty<FixedFeeFiscalPeriodEntityList>(c => c.FixedFeeFiscalPeriods);
        public FixedFeeFiscalPeriodEntityList FixedFeeFiscalPeriods
        {
            get { return GetProperty(FixedFeeFiscalPeriodsProperty); }
            set { SetProperty(FixedFeeFiscalPeriodsProperty, value); }
        }
        #endregion

        #region MILESTONES

        /// <summary>
        /// Another child list reached by FieldManager.UpdateChildren on the non-redistributing save
        /// path.
        /// </summary>
        public static readonly PropertyInfo<FixedFeeMilestoneEntityList> MilestonesProperty = RegisterProperty<FixedFeeMilestoneEntityList>(c => c.Milestones);
        public FixedFeeMilestoneEntityList Milestones
        {
            get { return GetProperty(MilestonesProperty); }
            set { SetProperty(MilestonesProperty, value); }
        }
        #endregion

        #region SCHEDULES

        /// <summary>
        /// Child list saved the same way as the fiscal periods and milestones when DistributeEvenly
        /// is false.
        /// </summary>
        public static readonly PropertyInfo<FixedFeeScheduleEntityList> SchedulesProperty = RegisterProperty<FixedFeeScheduleEntityList>(c => c.Schedules);
        public FixedFeeScheduleEntityList Schedules
        {
            get { return GetProperty(SchedulesProperty); }
            set { SetProperty(SchedulesProperty, value); }
        }
        #endregion

        #endregion FFCO

        #endregion [PROPERTIES]

        #region [Rules]

        /// <summary>
        /// Add business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // The base rules are registered first, and the custom rules are added after them.
            base.AddBusinessRules();

            // Page content ids fetched in one round trip with the metadata. "203045" supplies the
            // amount caption, and "97405" is the message id the MaxValueRule is given.
            MobileList<string> pageContentIds = new MobileList<string>
            {
                "95220",//"FP Date is before current fiscal period.",
                "99908",//"FP Date not within current fiscal period.",
                "203045",//Deliverable Amt
                "97405",
                "95498"//"A revenue recognition rule must be used with a FP."
            };

            // Loads the page content values and the entity's metadata under the same key that the
            // MetaData property uses.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(pageContentIds, "BudgetFixedFeeEntity");

            AddRules(cmd.PageContent, cmd.MetaData);
        }
        
        /// <summary>
        /// Add business rules.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Metadata-driven rules are added with IgnoreMetadataMode; a null metadata list skips
            // them without error.
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.IgnoreMetadataMode);
            }

            // All custom rules depend on page content being available. If the loader returns null
            // page content, none of the date, revenue method or range rules are registered.
            if (pc != null)
            {
                // Caption from page content 203045, message id 97405, an upper bound of
                // 99999999999999.99 (fourteen integer digits and two decimals) and API error code
                // -9. For example, 100000000000000.00 exceeds the bound, while 99999999999999.99
                // is within it.
                BusinessRules.AddRule(new MaxValueRule<decimal>(DeliverableAmountProperty, pc.GetPageContentValue("203045"), "97405", 99999999999999.99M, "", -9));
                // The same date comparison is attached to six properties, so a change to any of
                // them re-evaluates it, and the error is reported on whichever property the rule
                // instance belongs to.
                BusinessRules.AddRule(new ValidateDatesRule(BudgetFixedFeeDateProperty, "", "", -1));
                BusinessRules.AddRule(new ValidateDatesRule(DeliverableAmountProperty, "", "", -1));
                BusinessRules.AddRule(new ValidateDatesRule(RevenueMethodProperty, "", "", -1));
                BusinessRules.AddRule(new ValidateDatesRule(UseRevRecRulesProperty, "", "", -1));
                BusinessRules.AddRule(new ValidateDatesRule(EditPastFiscalProperty, "", "", -1));
                BusinessRules.AddRule(new ValidateDatesRule(IncludedInTotalProperty, "", "", -1));
                // Registered on both RevenueMethod and UseRevRecRules, so the missing-method error
                // can show on either field. PropertyHasChanged also re-checks the partner property
                // so the error does not linger on the other field.
                BusinessRules.AddRule(new ValidateRevenueMethodRule(RevenueMethodProperty, "", "", -1));
                BusinessRules.AddRule(new ValidateRevenueMethodRule(UseRevRecRulesProperty, "", "", -1));

                // Range check of the fixed fee date against the billing office's dates. It uses
                // message id 99909 and API error code -9.
                BusinessRules.AddRule(new FFDateWithinBODateRangeRule(BudgetFixedFeeDateProperty, pc.GetPageContentValue("203044"), "99909", -9));                           
            }
        }

        #region ValidateDatesRule
        /// <summary>
        /// Checks that an edited row neither starts in, nor is moved into, a period before
        /// CurrentStartDate. It compares the live values with the fetched snapshot, so it only acts
        /// on objects loaded through Child_Fetch. An earlier original date stops validation early;
        /// a moved date is checked only after that.
        /// </summary>
        class ValidateDatesRule : CPBusinessRule
        {
            public ValidateDatesRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string caption, int apiErrorCode)
                : base(primaryProperty, String.Empty, caption, apiErrorCode)
            {
                // Declaring the primary property as input makes its value available to the rule
                // context when the rule runs.
                this.InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                FixedFeeEntity obj = (FixedFeeEntity)context.Target;

                // Stays false until PropertyHasChanged sees one of the tracked properties change.
                // It is only ever set to true, so once any of them is edited the check runs on
                // every later evaluation.
                if (obj.changeRule_Changed)
                {
                    if (obj.OriginalFixedFeeEntity != null)
                    {
                        // Reloads the lower bound first, so the comparisons below use the billing
                        // office start or the current fiscal start that matches the new
                        // EditPastFiscal value.
                        if (obj.EditPastFiscal != obj.OriginalFixedFeeEntity.EditPastFiscal)
                        {
                            //#6043
                            obj.LoadCurrentStartDate();
                        }
                        // Proceeds only if at least one of the six rule-bearing values differs
                        // from the snapshot. Reverting them all to their fetched values makes the
                        // rule report nothing.
                        if (obj.DeliverableAmount != obj.OriginalFixedFeeEntity.DeliverableAmount
                            || obj.BudgetFixedFeeDate != obj.OriginalFixedFeeEntity.BudgetFixedFeeDate
                            || obj.RevenueMethod != obj.OriginalFixedFeeEntity.RevenueMethod
                            || obj.UseRevRecRules != obj.OriginalFixedFeeEntity.UseRevRecRules
                            || obj.IncludedInTotal != obj.OriginalFixedFeeEntity.IncludedInTotal
                            || obj.EditPastFiscal != obj.OriginalFixedFeeEntity.EditPastFiscal
                            )
                        {
                            SmartDate origDate = obj.OriginalFixedFeeEntity.BudgetFixedFeeDate;

                            // An original date already before the lower bound blocks the edit
                            // outright. For example, with the bound on the first of a month and
                            // the original date on the fifteenth of the month before, the 95220
                            // message is added and the return skips the second check.
                            if (origDate < obj.CurrentStartDate)
                            {
                                #region set message
                                PageContentNameValueList pageContent = PageContentNameValueList.GetStrings("95220");
                                string warningMsg = pageContent.GetPageContentValue("95220");
                                context.AddErrorResult(PrimaryProperty, warningMsg);
                                return;
                                #endregion
                            }
                            // Reached only when the original date is on or after the bound. It
                            // errors only if the date was actually changed and the new date falls
                            // before the bound; leaving the date alone while changing the amount
                            // passes.
                            if (obj.BudgetFixedFeeDate != origDate && obj.BudgetFixedFeeDate < obj.CurrentStartDate)
                            {
                                #region Set message
                                PageContentNameValueList pageContent = PageContentNameValueList.GetStrings("99908");
                                string warningMsg = pageContent.GetPageContentValue("99908");
                                context.AddErrorResult(PrimaryProperty, warningMsg);
                                #endregion
                            }
                        }
                    }
                }
            }
        }
        #endregion

        #region ValidateRevenueMethodRule
        /// <summary>
        /// Adds the 95498 message when revenue recognition rules are switched on but no revenue
        /// method is chosen. With UseRevRecRules false, any method value, empty or not, passes.
        /// </summary>
        class ValidateRevenueMethodRule : CPBusinessRule
        {
            public ValidateRevenueMethodRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string caption, int apiErrorCode)
                : base(primaryProperty, String.Empty, caption, apiErrorCode)
            {
                this.InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                FixedFeeEntity obj = (FixedFeeEntity)context.Target;

                if (obj.UseRevRecRules)
                {
                    if (obj.RevenueMethod == null || obj.RevenueMethod.IsEmpty)
                    {
                        // "A revenue recognition rule must be used with a FP."
                        PageContentNameValueList pageContent = PageContentNameValueList.GetStrings("95498");
                        string warningMsg = pageContent.GetPageContentValue("95498");
                        context.AddErrorResult(PrimaryProperty, warningMsg);
                    }
                }
            }
        }
        #endregion

        #region FFDateWithinBODateRangeRule
        /// <summary>
        /// Requires the fixed fee date to lie within the dates returned for FPBillingOfficeId,
        /// bounds included. The two-argument constructor fixes the message id at 99909 and the
        /// error code at -9, while the four-argument one takes both from the caller.
        /// </summary>
        class FFDateWithinBODateRangeRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "99909";

            public FFDateWithinBODateRangeRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, "99909", fieldCaption, -9)
            {
                this.InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }

            public FFDateWithinBODateRangeRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                FixedFeeEntity obj = (FixedFeeEntity)context.Target;
                bool success = false;

                // With no billing office chosen (Guid.Empty), the rule passes without any lookup.
                if (obj.FPBillingOfficeId != Guid.Empty)
                {
                    // Each evaluation performs a fresh billing office dates lookup, so the bounds
                    // always reflect the current data rather than a cached value.
                    var boDates = OpportunityCommand.GetBillingOfficeDates(obj.FPBillingOfficeId);
                    SmartDate startDate = boDates.StartDate;
                    SmartDate endDate = boDates.EndDate;

                    // The date is read as text from the rule's input values. An empty string, as
                    // an empty SmartDate gives, fails the rule.
                    string stringValue =context.InputPropertyValues[this.PrimaryProperty].ToString();
                    if (string.IsNullOrEmpty(stringValue))
                    {
                        success = false;
                    }
                    else
                    {
                        DateTime dateValue;
                        // The outcome is set by the inclusive range test on the parsed value. For
                        // example, with bounds on the first and the last day of a year, a date on
                        // the last day passes and the day after fails.
                        success = DateTime.TryParse(stringValue, out dateValue);

                        success = (new SmartDate(dateValue) >= startDate && new SmartDate(dateValue) <= endDate);
                    }
                }
                else
                    success = true;
                // The message is looked up by this rule's own PageContentId at failure time, so
                // each constructor's id decides the text shown.
                if (!success)
                {
                    PageContentNameValueList pageContent = PageContentNameValueList.GetStrings(this.PageContentId);
                    string warningMsg = pageContent.GetPageContentValue(this.PageContentId);

                    context.AddErrorResult(PrimaryProperty,warningMsg);
                }
            }
        }
        #endregion
        #endregion

        #region [Constructors]

        public FixedFeeEntity() : base()
        {
            // Turns off CSLA's IEditableObject handling, so data binding's BeginEdit and
            // CancelEdit calls do not snapshot or roll back this object.
            DisableIEditableObject = true;
        }

        #endregion [Constructors]

        #region [Factory Methods]

        /// <summary>
        /// Builds a child from the current reader row through the data portal, which ends in
        /// Child_Fetch and so also takes the snapshot.
        /// </summary>
        internal static FixedFeeEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FixedFeeEntity>(reader);
        }


        #region GetFixedFee

        ///<summary>
        /// Constructor to get FixedFeeEntity.
        ///</summary>
        public static FixedFeeEntity GetFixedFee(Guid id)
        {
            // Fetches a single row by its id through the data portal, wrapping the id in a
            // SingleCriteria.
            return DataPortal.Fetch<FixedFeeEntity>(new SingleCriteria<FixedFeeEntity, Guid>(id));
        }

        #endregion

        #region NewFixedFee
        ///<summary>
        /// Constructor to create FixedFeeEntity.
        ///</summary>
        public static FixedFeeEntity NewFixedFee(
            Guid budgetId,
            Guid revisionId,
            Guid fpBillingOfficeId
            )
        {
            // Creates a new row with a freshly generated Guid as its BudgetFixedFeeId. The work
            // runs locally through the RunLocal DataPortal_Create overload.
            return DataPortal.Create<FixedFeeEntity>(
                new CriteriaCreateFixedFeeEntity(
                    budgetId,
                    revisionId,
                    fpBillingOfficeId,
                    Guid.NewGuid()
                    ));
        }

        /// <summary>
        /// Same as the overload above, but the caller supplies the new row's id.
        /// </summary>
        public static FixedFeeEntity NewFixedFee(
            Guid budgetId,
            Guid revisionId,
            Guid fpBillingOfficeId,
            Guid newFixedFeeId
            )
        {
            return DataPortal.Create<FixedFeeEntity>(
                new CriteriaCreateFixedFeeEntity(
                    budgetId,
                    revisionId,
                    fpBillingOfficeId,
                    newFixedFeeId
                    ));
        }
        #endregion

        #region CopyFixedFee
        ///<summary>
        /// Constructor to create FixedFeeEntity.
        ///</summary>
        public static FixedFeeEntity CopyFixedFee(
            Guid budgetId,
            Guid revisionId,
            Guid projectId,
            Guid fpBillingOfficeId,
            Guid budgetFixedFeeId,
            Guid newBudgetFixedFeeId,
            bool copyAssociation
            )
        {
            // The copy is performed by the stored procedure in the CriteriaCopyFixedFee
            // DataPortal_Create overload. That method does not read the new row back, so the
            // returned object carries only initialized fields and whatever the rule check
            // produces.
            return DataPortal.Create<FixedFeeEntity>(
                new CriteriaCopyFixedFee(
                    budgetId,
                    revisionId,
                    projectId,
                    fpBillingOfficeId,
                    budgetFixedFeeId,
                    newBudgetFixedFeeId,
                    copyAssociation
                    ));
        }
        #endregion

        #region DeleteFixedFee
        public static void DeleteFixedFee(Guid budgetId, Guid fixedFeeId)
        {
            // Sends the budget id and fixed fee id through the data portal's delete path.
            DataPortal.Delete<FixedFeeEntity>(new CriteriaDeleteFixedFee(budgetId, fixedFeeId));
        }

        #endregion

        #endregion [Factory Methods]

        #region [HELPER]
        /// <summary>
        /// Returns a property's value as text by name. The cast to string succeeds only when
        /// CallByName yields a string or null, so properties of other types it does not convert,
        /// such as Guid or int, throw InvalidCastException.
        /// </summary>
        public string FindPropertyValue(string propertyName, string propertyType = "")
        {
            return (string)FixedFeeEntity.CallByName(this, propertyName, propertyType);
        }

        /// <summary>
        /// Reads a public property by reflection and turns the known wrapper and value types into
        /// strings. A name that matches no public property makes GetProperty return null, and the
        /// following GetValue call then throws.
        /// </summary>
        public static object CallByName(object target, string Name, string propertyType)
        {
            Type classType = target.GetType();
            object _value = classType.GetProperty(Name).GetValue(target, null);

            // A nullable property without a value boxes to null, so, for example, an empty
            // TotalAmount comes back as null rather than as text.
            if (_value == null)
                return _value;

            // Exact type matches only, so each IdentityField type needs its own branch. "Id"
            // selects the Id, and any other propertyType, including the default empty string,
            // selects Name. For example, Currency with "Id" yields the currency code.
            if (_value.GetType().Equals(typeof(IdentityField<string>)))
            {
                _value = propertyType == "Id" ? ((Albezo.CommonServices.BO.DataTypes.IdentityField<string>)_value).Id : ((Albezo.CommonServices.BO.DataTypes.IdentityField<string>)_value).Name;
            }
            else if (_value.GetType().Equals(typeof(IdentityField<Guid>)))
            {
                _value = propertyType == "Id" ? ((Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>)_value).Id.ToString() : ((Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>)_value).Name;
            }
            else if (_value.GetType().Equals(typeof(IdentityField<Guid?>)))
            {
                _value = propertyType == "Id" ? ((Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>)_value).Id.ToString() : ((Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>)_value).Name;
            }
            else if (_value.GetType().Equals(typeof(IdentityField<int>)))
            {
                _value = propertyType == "Id" ? ((Albezo.CommonServices.BO.DataTypes.IdentityField<int>)_value).Id.ToString() : ((Albezo.CommonServices.BO.DataTypes.IdentityField<int>)_value).Name;
            }
            else if (_value.GetType().Equals(typeof(IdentityField<int?>)))
            {
                _value = propertyType == "Id" ? ((Albezo.CommonServices.BO.DataTypes.IdentityField<int?>)_value).Id.ToString() : ((Albezo.CommonServices.BO.DataTypes.IdentityField<int?>)_value).Name;
            }
            else if (_value.GetType().Equals(typeof(bool)))
            {
                // Boolean values become "True" or "False".
                _value = ((bool)_value).ToString();
            }
            else if (_value.GetType().Equals(typeof(Csla.SmartDate)))
            {
                // SmartDate values use the SmartDate's own text form.
                _value = ((Csla.SmartDate)_value).ToString();
            }
            else if (_value.GetType().Equals(typeof(decimal)))
            {
                // A boxed decimal? arrives here as a plain decimal, so nullable amounts such as
                // TotalAmount are also converted, using the current culture's formatting.
                _value = ((decimal)_value).ToString();
            }


            // Any other type, such as Guid, int or string, is returned unchanged as an object.
            return _value;
        }

        #endregion

        #region [On Client]
        /// <summary>
        /// Initialize child list.
        /// </summary>
        protected void InitializeLists()
        {
        }

        #endregion

        #region [On Client]
        /// <summary>
        /// Runs on the client without a server round trip. LoadProperty sets the ids without
        /// calling PropertyHasChanged, so changeRule_Changed stays false, and the final CheckRules
        /// makes broken rules visible on the new object straight away.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(CriteriaCreateFixedFeeEntity criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(BudgetIdProperty, criteria.BudgetId);
            LoadProperty(RevisionIdProperty, criteria.RevisionId);
            LoadProperty(FPBillingOfficeIdProperty, criteria.FPBillingOfficeId);
            LoadProperty(BudgetFixedFeeIdProperty, criteria.BudgetFixedFeeId);

            base.BusinessRules.CheckRules();
        }

        private void SaveFixedFeeFiscalPeriods(DbTransaction tx)
        {
            Database fielDb = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(fielDb, "[~BGT_SaveTempBudgetFiscal]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                fielDb.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                fielDb.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                fielDb.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                fielDb.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                fielDb.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectProperty).DBValue);
                fielDb.AddInParameter(cmd, "@CPFFRollup", DbType.Boolean, true);
                fielDb.AddInParameter(cmd, "@CPSrvRollup", DbType.Boolean, false);
                fielDb.AddInParameter(cmd, "@CPExpRollup", DbType.Boolean, false);
                fielDb.AddInParameter(cmd, "@CPPrdRollup", DbType.Boolean, false);
                fielDb.AddInParameter(cmd, "@FromDialog", DbType.Boolean, false);

                cmd.ExecuteNonQuery();
            }
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(fielDb, "[~BGT_SaveFixedFeeFiscalPeriods]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                fielDb.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                fielDb.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                fielDb.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectProperty).DBValue);
                fielDb.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                fielDb.AddInParameter(cmd, "@BudgetFixedFeeID", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));

                fielDb.AddInParameter(cmd, "@bAddPastFP", DbType.Int32, ReadProperty(EditPastFiscalProperty));
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Copies an existing row to NewBudgetFixedFeeId inside a single transaction, then runs all
        /// rules on this object. No values are loaded from the copied row.
        /// </summary>
        protected void DataPortal_Create(CriteriaCopyFixedFee criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            Database cpDb = CPUtilities.CreateDatabase();
            using (SqlConnection conn = (SqlConnection)cpDb.CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();
                // The procedure name is resolved with the logged-in user and the source budget id,
                // so the copy happens within that budget's tables.
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(cpDb, "[~BGT_CopyBudgetFixedFee]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
                {
                    cmd.Connection = conn;
                    cmd.Transaction = tx;

                    // The user id is sent as a parameter as well as being used to resolve the
                    // procedure name.
                    cpDb.AddInParameter(cmd, "@UserID", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    cpDb.AddInParameter(cmd, "@BudgetId", DbType.Guid, criteria.BudgetId);
                    cpDb.AddInParameter(cmd, "@RevisionId", DbType.Guid, criteria.RevisionId);
                    cpDb.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.ProjectId);
                    cpDb.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                    cpDb.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, criteria.BudgetFixedFeeId);
                    cpDb.AddInParameter(cmd, "@NewBudgetFixedFeeId", DbType.Guid, criteria.NewBudgetFixedFeeId);
                    // CopyAssociation is passed through as given.
                    cpDb.AddInParameter(cmd, "@CopyAssociation", DbType.Boolean, criteria.CopyAssociation);

                    cmd.ExecuteNonQuery();

                    // The commit is the last step inside the using block, after the procedure has
                    // returned.
                    tx.Commit();
                }
                conn.Close();
            }

            BusinessRules.CheckRules();

        }
        #endregion [On Client]

        #region [On Server]
        /// <summary>
        /// Order matters: the fields must be loaded before Clone so the snapshot holds the fetched
        /// values. At clone time OriginalFixedFeeEntity is still empty, so the snapshot carries no
        /// snapshot of its own.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();

            Fetch(reader);
            LoadProperty<FixedFeeEntity>(OriginalFixedFeeEntityProperty, this.Clone());
        }

        #region FETCH
        /// <summary>
        /// Maps one reader row onto the properties with LoadProperty, which neither marks the
        /// object dirty nor calls PropertyHasChanged. BudgetId, RevisionId and FPBillingOfficeId
        /// are not read here and keep whatever values they already had.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(BudgetFixedFeeIdProperty, reader.GetGuid("BudgetFixedFeeId"));
            // The project is read as a nullable identity pair from the ProjectId and ProjectName
            // columns.
            LoadProperty(ProjectProperty, reader.GetNullableIdentityField("ProjectId", "ProjectName"));
            LoadProperty(EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty(DeliverableNameProperty, reader.GetString("DeliverableName"));
            LoadProperty(DeliverableAmountProperty, reader.GetDecimal("DeliverableAmount"));
            LoadProperty(OrigDeliverableAmountProperty, reader.GetDecimal("OrigDeliverableAmount"));
            LoadProperty(TotalAmountProperty, reader.GetNullableDecimal("TotalAmount"));
            LoadProperty(RemainingAmountProperty, reader.GetDecimal("HidDeliverableAmount"));
            LoadProperty(BudgetFixedFeeDateProperty, reader.GetSmartDate("BudgetFixedFeeDate"));
            LoadProperty(NumOfFPProperty, reader.GetNullableInt32("NumOfFP"));
            // The revenue method is read as a nullable key field from the RevenueMethod and
            // RevenueMethodDescription columns.
            LoadProperty(RevenueMethodProperty, reader.GetNullableKeyField("RevenueMethod", "RevenueMethodDescription"));

            // Boolean columns go through Convert.ToBoolean on the raw value, which accepts bit or
            // numeric data. A DBNull in any of these columns makes Convert.ToBoolean throw
            // InvalidCastException.
            LoadProperty(UseRevRecRulesProperty, Convert.ToBoolean(reader.GetValue("RecRule")));
            LoadProperty(FixedFeeIdProperty, reader.GetNullableGuid("FixedFeeId"));
            LoadProperty(CapitalProperty, Convert.ToBoolean(reader.GetValue("Capital")));
            LoadProperty(BudgetItemTypeProperty, reader.GetNullableIdentityField("BudgetItemType", "BudgetItemTypeName"));
            LoadProperty(WorksheetUpdatedProperty, Convert.ToBoolean(reader.GetValue("WorksheetUpdated")));
            LoadProperty(ManualProperty, Convert.ToBoolean(reader.GetValue("Manual")));
            LoadProperty(FixedFeeTypeProperty, reader.GetString("FixedFeeType"));
            LoadProperty(IncludedInTotalProperty, Convert.ToBoolean(reader.GetValue("IncludedInTotal")));
            LoadProperty(ExpectedRevAmtProperty, reader.GetNullableDecimal("ExpectedRevAmt"));
            LoadProperty(PastFPAmountProperty, reader.GetNullableDecimal("PastFPAmount"));
            LoadProperty(ModifiedProperty, Convert.ToBoolean(reader.GetValue("Modified")));
            LoadProperty(LMProperty, reader.GetNullableDecimal("LM"));
            LoadProperty(PastReplacedProperty, Convert.ToBoolean(reader.GetValue("PastReplaced")));

            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(IsLinkedToFundingSourceProperty, Convert.ToBoolean(reader.GetValue("IsLinkedToFundingSource")));

            LoadProperty(StrRequestIdsProperty, reader.GetString("StrRequestIds"));
            LoadProperty(RequestNumberProperty, reader.GetString("StrRequestNums"));
            // Currency combines the CurrencyCode column as its code and the Currency column as its
            // text.
            LoadProperty(CurrencyProperty, reader.GetCodeField("CurrencyCode", "Currency"));
            LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));

            LoadProperty(DerivedFromIdProperty, reader.GetNullableGuid("DerivedFromId"));
            LoadProperty(UserActionProperty, reader.GetString("UserAction"));

            LoadProperty(TypeProperty, reader.GetInt32("Type"));
            // Always starts false after a fetch, whatever the stored state.
            LoadProperty(SaveFiscalPeriodFromScheduleProperty, false);
            LoadProperty(AllowReplacePastProperty, Convert.ToBoolean(reader.GetValue("AllowReplacePast")));
            LoadProperty(FFTypeProperty, Convert.ToBoolean(reader.GetValue("FFType")));//26877
        }
        #endregion

        #region #5614 CurrentStartDate
        /// <summary>
        /// Refreshes the billing office start and end dates and chooses the lower bound for
        /// ValidateDatesRule. It uses LoadProperty, so calling it from inside a rule triggers no
        /// further PropertyHasChanged handling.
        /// </summary>
        private void LoadCurrentStartDate()
        {
            var boData = OpportunityCommand.GetBillingOfficeDates(this.FPBillingOfficeId);

            //load BO date
            this.LoadProperty(BillingOfficeStartDateProperty, boData.StartDate);
            this.LoadProperty(BillingOfficeEndDateProperty, boData.EndDate);

            // EditPastFiscal true lets dates go back to the billing office start. Otherwise the
            // bound is the start of the billing office's current fiscal period, which needs a
            // second lookup.
            if (this.EditPastFiscal)
                this.LoadProperty<SmartDate>(CurrentStartDateProperty, this.BillingOfficeStartDate);
            else
                this.LoadProperty<SmartDate>(CurrentStartDateProperty, OpportunityCommand.GetCurrentFiscalDates(this.FPBillingOfficeId).CurrentFPStartDate);
        }
        #endregion

        /// <summary>
        /// Insert.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // Root-level insert. It opens its own connection and transaction, runs the shared
            // Child_Insert(tx), commits, and rolls back and rethrows on any exception.
            using (SqlConnection conn = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();
                try
                {
                    Child_Insert(tx);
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
        /// Inserts the row with the caller's transaction and then saves dependent data in that same
        /// transaction. The caller owns commit and rollback.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            Database cpDb = CPUtilities.CreateDatabase();

            // The command text is the tilde-prefixed name resolved with the logged-in user from
            // GlobalContext and this row's budget. A missing or non-Guid LoggedInUser entry throws
            // before anything is sent.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cpDb, "[~BGT_InsertWrkBudgetFixedFeeRow]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                cpDb.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                cpDb.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));
                cpDb.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                cpDb.AddInParameter(cmd, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty));
                cpDb.AddInParameter(cmd, "@BudgetFixedFeeDate", DbType.DateTime, ReadProperty(BudgetFixedFeeDateProperty).DBValue);
                cpDb.AddInParameter(cmd, "@DeliverableName", DbType.String, ReadProperty(DeliverableNameProperty));
                cpDb.AddInParameter(cmd, "@DeliverableAmount", DbType.Decimal, ReadProperty(DeliverableAmountProperty));
                cpDb.AddInParameter(cmd, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                // Null is checked before DBValue is read, so an unset budget item type is sent as
                // a null parameter instead of throwing.
                if (ReadProperty(BudgetItemTypeProperty) == null)
                {
                    cpDb.AddInParameter(cmd, "@BudgetItemType", DbType.Guid, null);
                }
                else
                {
                    cpDb.AddInParameter(cmd, "@BudgetItemType", DbType.Guid, ReadProperty(BudgetItemTypeProperty).DBValue);
                }

                cpDb.AddInParameter(cmd, "@Manual", DbType.Boolean, ReadProperty(ManualProperty));
                // The same null guard applies to the revenue method.
                if (ReadProperty(RevenueMethodProperty) == null)
                {
                    cpDb.AddInParameter(cmd, "@RevenueMethod", DbType.Int32, null);
                }
                else
                {
                    cpDb.AddInParameter(cmd, "@RevenueMethod", DbType.Int32, ReadProperty(RevenueMethodProperty).DBValue);
                }
                
                cpDb.AddInParameter(cmd, "@UseRevRecRules", DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
                cpDb.AddInParameter(cmd, "@PastReplaced", DbType.Boolean, ReadProperty(PastReplacedProperty));
                cpDb.AddInParameter(cmd, "@ExpectedRevAmt", DbType.Decimal, ReadProperty(ExpectedRevAmtProperty));
                cpDb.AddInParameter(cmd, "@FixedFeeType", DbType.String, ReadProperty(FixedFeeTypeProperty));
                cpDb.AddInParameter(cmd, "@PastFPAmount", DbType.Decimal, ReadProperty(PastFPAmountProperty));

                cpDb.AddInParameter(cmd, "@IncludedInTotal", DbType.Boolean, ReadProperty(IncludedInTotalProperty));
                cpDb.AddInParameter(cmd, "@Modified", DbType.Boolean, ReadProperty(ModifiedProperty));
                cpDb.AddInParameter(cmd, "@LM", DbType.Decimal, ReadProperty(LMProperty));

                cpDb.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
                cpDb.AddInParameter(cmd, "@UserAction", DbType.String, ReadProperty(UserActionProperty));
                cpDb.AddInParameter(cmd, "@DistributeEvenly", DbType.Boolean, ReadProperty(DistributeEvenlyProperty));

                cpDb.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));

                cpDb.AddInParameter(cmd, "@CurrencyCode", DbType.String, ReadProperty(CurrencyProperty).DBValue);
                cpDb.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));

                cpDb.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectProperty).DBValue);
                cpDb.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                cpDb.AddInParameter(cmd, "@AllowReplacePast", DbType.Boolean, ReadProperty(AllowReplacePastProperty));//Defect 4766
                cpDb.AddInParameter(cmd, "@FFType", DbType.Boolean, ReadProperty(FFTypeProperty));
                cpDb.AddInParameter(cmd, "@TotalAmount", DbType.Decimal, ReadProperty(TotalAmountProperty));
                cpDb.AddInParameter(cmd, "@NumOfFP", DbType.Int32, ReadProperty(NumOfFPProperty));
                cpDb.AddInParameter(cmd, "@DisplayOrder", DbType.Int32, ReadProperty(DisplayOrderProperty));

                cmd.ExecuteNonQuery();

                // With redistribution, only the procedure runs and the child lists are not saved.
                // Without it, the child objects are saved through FieldManager.UpdateChildren,
                // which receives the same transaction.
                if (ReadProperty(DistributeEvenlyProperty))    //#6043  if we distribute before insert, no need to call any updatechildren
                {
                    SaveFiscalPeriods(tx);
                }
                else
                {
                    FieldManager.UpdateChildren(tx);
                }
            }
        }

        #region SaveFiscalPeriodFromSchedules
        /// <summary>
        /// Defect #4992 - need to add fiscalPeriod construction to save, after fixedfee date is changed
        /// </summary>
        /// <param name="budgetId"></param>
        public static void SaveFiscalPeriodFromSchedules(Guid budgetId, Guid BillingOfficeId, Guid resourceId, Guid BudgetFixedFeeId)
        {
            // Runs the schedule-to-fiscal-period procedure for one fixed fee in its own
            // transaction. The name is resolved with the supplied resourceId rather than the
            // logged-in user, so the caller chooses whose tables are addressed.
            Database cpDb = CPUtilities.CreateDatabase();

            using (SqlConnection conn = (SqlConnection)cpDb.CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(cpDb, "[~BGT_SaveFiscalPeriodFromSchedules]".ParseQueryForTempDb(resourceId, budgetId, true)))
                    {
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;

                        cpDb.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, BillingOfficeId);
                        cpDb.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, BudgetFixedFeeId);

                        cmd.ExecuteNonQuery();

                        // Commit happens inside the try; any failure rolls back and rethrows, and
                        // the connection is closed in every case.
                        tx.Commit();
                    }
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                finally
                {
                    conn.Close();
                }
            }
        }
        #endregion

        /// <summary>
        /// Runs the fiscal rollup procedure for a budget in its own transaction. bUpdateFixedFee is
        /// passed through to the procedure, and the name is resolved with the caller's resourceId.
        /// </summary>
        public static void UpdateWrkFiscalRollup(Guid budgetId, Guid resourceId, bool bUpdateFixedFee)
        {
            Database cpDb = CPUtilities.CreateDatabase();

            using (SqlConnection conn = (SqlConnection)cpDb.CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(cpDb, "[~BGT_UpdateWrkFiscalRollup]".ParseQueryForTempDb(resourceId, budgetId, true)))
                    {
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;

                        cpDb.AddInParameter(cmd, "@bUpdateFixedFee", DbType.Boolean, bUpdateFixedFee);

                        cmd.ExecuteNonQuery();

                        tx.Commit();
                    }
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Calls the redistribution procedure for this row inside the caller's transaction, keyed
        /// by budget, revision, billing office, engagement, project and row id. It does not commit.
        /// </summary>
        private void SaveFiscalPeriods(DbTransaction tx)
        {
            Database cpDb = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(cpDb, "[~BGT_ReDistrubuteFixedFeeFiscalPeriods]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                cpDb.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                cpDb.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                cpDb.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                cpDb.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                cpDb.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectProperty).DBValue);
                cpDb.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Insert.
        /// </summary>
        protected void Child_Insert()
        {
            // Child insert used when no transaction is passed in. It opens a connection, wraps
            // Child_Insert(tx) in a transaction, and rolls back and rethrows on failure.
            using (SqlConnection conn = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();
                try
                {
                    Child_Insert(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// Update.
        /// </summary>
        protected void Child_Update()
        {
            // Child update used when no transaction is passed in. It wraps Child_Update(tx) the
            // same way and closes the connection after a successful commit.
            using (SqlConnection conn = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();
                try
                {
                    Child_Update(tx);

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
        /// Updates the row matched by budget id and row id, then saves dependent data in the same
        /// transaction. The three descriptions are re-read in the same statement from lookup tables
        /// joined on the new parameter values.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            Database cpDb = CPUtilities.CreateDatabase();
            try
            {
                #region query
                StringBuilder query = new StringBuilder();

                query.Append("UPDATE  [~BudgetWrkFixedFee] ");
                query.Append("SET     BudgetFixedFeeDate = @BudgetFixedFeeDate ");
                query.Append("       ,DeliverableName = @DeliverableName ");
                query.Append("       ,DeliverableAmount = @DeliverableAmount ");
                query.Append("       ,Capital = @Capital ");
                query.Append("       ,BudgetItemType = @BudgetItemType ");
                // ISNULL turns a missing budget item type description into an empty string. The
                // revenue method and currency descriptions are not wrapped, so they become NULL
                // when their lookup finds no match.
                query.Append("       ,[BudgetItemTypeDescription] = ISNULL(BI.Description, '') ");

                query.Append("       ,Manual = @Manual ");
                query.Append("       ,RevenueMethod = @RevenueMethod ");
                query.Append("       ,[RevenueMethodDescription] = rm.Description ");
                query.Append("       ,UseRevRecRules = @UseRevRecRules ");

                query.Append("       ,PastReplaced = @PastReplaced ");
                query.Append("       ,ExpectedRevAmt = @ExpectedRevAmt ");
                query.Append("       ,FixedFeeType = @FixedFeeType ");
                query.Append("       ,PastFPAmount = @PastFPAmount ");
                query.Append("       ,IncludedInTotal = @IncludedInTotal ");

                query.Append("       ,DerivedFromId = @DerivedFromId ");
                query.Append("       ,Modified = @Modified ");
                query.Append("       ,LM = @LM ");
                query.Append("       ,IsLinkedToFundingSource = @IsLinkedToFundingSource ");
                query.Append("       ,UserAction = @UserAction ");
                query.Append("       ,DistributeEvenly = @DistributeEvenly ");
                query.Append("       ,Comments = @Comments ");

                query.Append("        ,CurrencyCode = @CurrencyCode ");
                query.Append("       ,Currency = cur.Description ");
                query.Append("       ,Exchangerate = @Exchangerate ");
                query.Append("       ,AllowReplacePast = @AllowReplacePast ");// 26709
                query.Append("       ,FFType = @FFType ");
                query.Append("       ,TotalAmount = @TotalAmount ");
                query.Append("       ,NumOfFP = @NumOfFP ");

                query.Append("FROM    [~BudgetWrkFixedFee] BF  ");
                // The joins are LEFT OUTER, so an unknown or null code still lets the update of
                // the row itself go ahead.
                query.Append("LEFT OUTER JOIN CurrencyDescription cur WITH (NOLOCK) ON cur.Code = @CurrencyCode ");
                query.Append("LEFT OUTER JOIN BudgetItemType BI  WITH (NOLOCK) ON BI.code = @BudgetItemType ");
                query.Append("LEFT OUTER JOIN RevenueMethod rm WITH (NOLOCK) ON rm.RevenueMethod = @RevenueMethod ");
                // The match is on both budget and row id, so a row id under a different budget is
                // not touched.
                query.Append("WHERE BF.BudgetId = @BudgetId AND BF.BudgetFixedFeeId = @BudgetFixedFeeId; ");
                #endregion

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cpDb, query.ToString().ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;

                    cpDb.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));

                    cpDb.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                    cpDb.AddInParameter(cmd, "@DeliverableName", DbType.String, ReadProperty(DeliverableNameProperty));
                    cpDb.AddInParameter(cmd, "@BudgetFixedFeeDate", DbType.DateTime, ReadProperty(BudgetFixedFeeDateProperty).DBValue);
                    cpDb.AddInParameter(cmd, "@DeliverableAmount", DbType.Decimal, ReadProperty(DeliverableAmountProperty));
                    cpDb.AddInParameter(cmd, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));

                    if (ReadProperty(BudgetItemTypeProperty) == null)
                    {
                        cpDb.AddInParameter(cmd, "@BudgetItemType", DbType.Guid, null);
                    }
                    else
                    {
                        cpDb.AddInParameter(cmd, "@BudgetItemType", DbType.Guid, ReadProperty(BudgetItemTypeProperty).DBValue);
                    }

                    cpDb.AddInParameter(cmd, "@Manual", DbType.Boolean, ReadProperty(ManualProperty));
                    if (ReadProperty(RevenueMethodProperty) == null)
                    {
                        cpDb.AddInParameter(cmd, "@RevenueMethod", DbType.Int32, null);
                    }
                    else
                    {
                        cpDb.AddInParameter(cmd, "@RevenueMethod", DbType.Int32, ReadProperty(RevenueMethodProperty).DBValue);
                    }
                    cpDb.AddInParameter(cmd, "@UseRevRecRules", DbType.Boolean, ReadProperty(UseRevRecRulesProperty));
                    cpDb.AddInParameter(cmd, "@PastReplaced", DbType.Boolean, ReadProperty(PastReplacedProperty));
                    cpDb.AddInParameter(cmd, "@ExpectedRevAmt", DbType.Decimal, ReadProperty(ExpectedRevAmtProperty));
                    cpDb.AddInParameter(cmd, "@FixedFeeType", DbType.String, ReadProperty(FixedFeeTypeProperty));
                    cpDb.AddInParameter(cmd, "@PastFPAmount", DbType.Decimal, ReadProperty(PastFPAmountProperty));

                    cpDb.AddInParameter(cmd, "@IncludedInTotal", DbType.Boolean, ReadProperty(IncludedInTotalProperty));
                    cpDb.AddInParameter(cmd, "@Modified", DbType.Boolean, ReadProperty(ModifiedProperty));
                    cpDb.AddInParameter(cmd, "@LM", DbType.Decimal, ReadProperty(LMProperty));

                    cpDb.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
                    string userAction = ReadProperty(UserActionProperty);
                    // An empty action is stored as "U". For example, a null UserAction is saved as
                    // "U", while "I" would be saved unchanged.
                    userAction = string.IsNullOrEmpty(userAction) ? "U" : userAction;
                    cpDb.AddInParameter(cmd, "@UserAction", DbType.String, userAction);
                    cpDb.AddInParameter(cmd, "@DistributeEvenly", DbType.Boolean, ReadProperty(DistributeEvenlyProperty));
                    cpDb.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));

                    cpDb.AddInParameter(cmd, "@CurrencyCode", DbType.String, ReadProperty(CurrencyProperty).DBValue);
                    cpDb.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
                    cpDb.AddInParameter(cmd, "@AllowReplacePast", DbType.Boolean, ReadProperty(AllowReplacePastProperty));
                    cpDb.AddInParameter(cmd, "@FFType", DbType.Boolean, ReadProperty(FFTypeProperty));
                    // A null DerivedFromId is passed as a null parameter; otherwise the Guid value
                    // is sent.
                    if (ReadProperty(DerivedFromIdProperty) == null)
                    {
                        cpDb.AddInParameter(cmd, "@DerivedFromId", DbType.Guid, null);
                    }
                    else
                    {
                        cpDb.AddInParameter(cmd, "@DerivedFromId", DbType.Guid, ReadProperty(DerivedFromIdProperty));
                    }
                    cpDb.AddInParameter(cmd, "@TotalAmount", DbType.Decimal, ReadProperty(TotalAmountProperty));
                    cpDb.AddInParameter(cmd, "@NumOfFP", DbType.Int32, ReadProperty(NumOfFPProperty));

                    cmd.ExecuteNonQuery();

                    // Same branch as the insert path: redistribute through the procedure, or save
                    // the child lists, both within the caller's transaction.
                    if (ReadProperty(DistributeEvenlyProperty))
                    {
                        SaveFiscalPeriods(tx);
                    }
                    else
                    {
                        FieldManager.UpdateChildren(tx);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Self delete.
        /// </summary>
        protected void Child_DeleteSelf()
        {
            // Deletes this row's data through the resolved delete command on its own connection,
            // with no transaction. It is therefore not part of any transaction a parent uses for
            // inserts and updates.
            Database cpDb = CPUtilities.CreateDatabase();
            using (SqlConnection conn = (SqlConnection)cpDb.CreateConnection())
            {
                conn.Open();

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cpDb, "[~BGT_DeleteBudgetFixedFee]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
                {
                    cmd.Connection = conn;

                    cpDb.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                    cpDb.AddInParameter(cmd, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                    cpDb.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectProperty).DBValue);
                    cpDb.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                    cpDb.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));

                    cmd.ExecuteNonQuery();


                }
                conn.Close();
            }
        }

        #endregion [On Server]

        /// <summary>
        /// Runs after every property setter. Besides the base handling, it re-checks the partner of
        /// the revenue method pair and flags changes that ValidateDatesRule needs in order to act.
        /// </summary>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            base.PropertyHasChanged(property);
            switch (property.Name)
            {
                //#6043 call always
                case "RevenueMethod":
                    // Re-running the UseRevRecRules rules refreshes the revenue method error shown
                    // on that field, so a valid method chosen here clears the error on the other
                    // field too.
                    BusinessRules.CheckRules(UseRevRecRulesProperty);//#26154
                    changeRule_Changed = true;
                    break;
                case "UseRevRecRules":
                    BusinessRules.CheckRules(RevenueMethodProperty);
                    changeRule_Changed = true;
                    break;
                case "DeliverableAmount":
                case "BudgetFixedFeeDate":
                // These four, together with the two above, are the changes that enable the date
                // rule. The date rule itself is already attached to these properties and runs
                // through the normal rule check.
                case "EditPastFiscal":
                case "IncludedInTotal":
                    changeRule_Changed = true;
                    break;
            }
        }

        /// <summary>
        /// Gate for ValidateDatesRule. It is false after construction, creation and fetch, because
        /// those use LoadProperty, and only PropertyHasChanged sets it to true.
        /// </summary>
        bool changeRule_Changed = false;// #6043 5614, PRE-validation checks to enable post validation 

        #region [Criteria]

        /// <summary>
        /// Class CriteriaCreateFixedFeeEntity
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFixedFeeEntity : CPCriteriaBase<CriteriaCreateFixedFeeEntity>
        {
            /// <summary>
            /// Criteria properties are registered, like entity properties, so their values travel
            /// with the criteria through the data portal.
            /// </summary>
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

            internal static PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            internal static PropertyInfo<Guid> BudgetFixedFeeIdProperty = RegisterProperty<Guid>(c => c.BudgetFixedFeeId);
            internal Guid BudgetFixedFeeId
            {
                get { return ReadProperty(BudgetFixedFeeIdProperty); }
                set { LoadProperty(BudgetFixedFeeIdProperty, value); }
            }

            internal CriteriaCreateFixedFeeEntity() { }

            /// <summary>
            /// Carries the four ids that the RunLocal DataPortal_Create loads into the new object.
            /// </summary>
            internal CriteriaCreateFixedFeeEntity(
                Guid budgetId,
                Guid revisionId,
                Guid fpBillingOfficeId,
                Guid budgetFixedFeeId
                )
            {
                this.BudgetId = budgetId;
                this.RevisionId = revisionId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.BudgetFixedFeeId = budgetFixedFeeId;
            }
        }

        /// <summary>
        /// Carries the source row, the target row id and the budget context used by the copy
        /// procedure.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCopyFixedFee : CPCriteriaBase<CriteriaCopyFixedFee>
        {
            #region [PROPERTIES]
            internal static PropertyInfo<Guid> BudgetFixedFeeIdProperty = RegisterProperty<Guid>(c => c.BudgetFixedFeeId);
            /// <summary>
            /// Property BudgetFixedFeeId .
            /// </summary>
            internal Guid BudgetFixedFeeId
            {
                get { return ReadProperty(BudgetFixedFeeIdProperty); }
                set { LoadProperty(BudgetFixedFeeIdProperty, value); }
            }
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            /// <summary>
            /// Property BudgetId .
            /// </summary>
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }
            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
            /// <summary>
            /// Property RevisionId .
            /// </summary>
            internal Guid RevisionId
            {
                get { return ReadProperty(RevisionIdProperty); }
                set { LoadProperty(RevisionIdProperty, value); }
            }


            internal static PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            /// <summary>
            /// Property ProjectId .
            /// </summary>
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }
            internal static PropertyInfo<Guid> NewBudgetFixedFeeIdProperty = RegisterProperty<Guid>(c => c.NewBudgetFixedFeeId);
            /// <summary>
            /// Property NewBudgetFixedFeeId
            /// </summary>
            internal Guid NewBudgetFixedFeeId
            {
                get { return ReadProperty(NewBudgetFixedFeeIdProperty); }
                set { LoadProperty(NewBudgetFixedFeeIdProperty, value); }
            }
            internal static PropertyInfo<bool> CopyAssociationProperty = RegisterProperty<bool>(c => c.CopyAssociation);
            internal bool CopyAssociation
            {
                get { return ReadProperty(CopyAssociationProperty); }
                set { LoadProperty(CopyAssociationProperty, value); }
            }

            #endregion [PROPERTIES]

            #region [Constructors]

            internal CriteriaCopyFixedFee() { }

            /// <summary>
            /// Assigns every value passed to the copy procedure, including CopyAssociation.
            /// </summary>
            internal CriteriaCopyFixedFee(
                Guid budgetId,
                Guid revisionId,
                Guid projectId,
                Guid fpBillingOfficeId,
                Guid budgetFixedFeeId,
                Guid newBudgetFixedFeeId,
                bool copyAssociation
            )
            {

                this.BudgetId = budgetId;
                this.RevisionId = revisionId;
                this.ProjectId = projectId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.BudgetFixedFeeId = budgetFixedFeeId;
                this.NewBudgetFixedFeeId = newBudgetFixedFeeId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.CopyAssociation = copyAssociation;
            }
            #endregion [Constructors]

        }
        /// <summary>
        /// Class CriteriaDeleteFixedFee
        /// </summary>
        [Serializable]
        protected internal class CriteriaDeleteFixedFee : CPCriteriaBase<CriteriaDeleteFixedFee>
        {
            /// <summary>
            /// Criteria handed to the data portal by DeleteFixedFee, holding the budget id and the
            /// fixed fee row id.
            /// </summary>
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<Guid> FixedFeeEntityIdProperty = RegisterProperty<Guid>(c => c.FixedFeeEntityId);
            internal Guid FixedFeeEntityId
            {
                get { return ReadProperty(FixedFeeEntityIdProperty); }
                set { LoadProperty(FixedFeeEntityIdProperty, value); }
            }

            internal CriteriaDeleteFixedFee() { }

            internal CriteriaDeleteFixedFee(
                        Guid budgetId,
                        Guid fixedFeeEntityId
                )
            {
                this.BudgetId = budgetId;
                this.FixedFeeEntityId = fixedFeeEntityId;
            }
        }

        #endregion [Criteria]
    }
}
