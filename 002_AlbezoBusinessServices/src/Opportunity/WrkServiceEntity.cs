/*
 * Models one service line of an opportunity as a CSLA business object that loads from and saves to
 * the OpportunityWrkServices table and its fiscal-period side tables. DataPortal_Fetch reads the
 * row, works out the fiscal cut-off date and the totals already booked before it, runs the rules,
 * and then stores a Clone as OriginalServiceEntity. The validation rules and
 * SaveServiceFiscalPeriods compare the edited values against that snapshot. Edits made through
 * property setters reach PropertyHasChanged, which sets the private changeRule_Changed flag that
 * gates most of the date rules. Inserts, updates, copies and deletes each run inside one SQL
 * transaction: RowNum values for the logged-in user are shifted before a row is placed, and stored
 * procedures then rebuild or copy the service's fiscal-period rows.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Text;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Opportunity
{
   /// <summary>
   /// Serializable, so the data portal can move the object between tiers and Clone can take the
   /// snapshot used by the date rules and the fiscal-period save. Rules come from metadata and from
   /// AddRules; persistence comes from the DataPortal_ and Child_ methods further down.
   /// </summary>
   [Serializable]
   public class WrkServiceEntity : CPBusinessBase<WrkServiceEntity>, IPNDMetadata, IMetadata
   {
      /// <summary>
      /// PropertyHasChanged sets this to true when a tracked property is edited through its setter.
      /// ServiceEntityDataChangeRule, ServiceStartDateAndEndDateRule and both date-range rules read
      /// it and do nothing while it is false. A freshly created or fetched object therefore passes
      /// those checks until one of those properties changes. Nothing in this class assigns false,
      /// so once set it stays set for the life of the object.
      /// </summary>
      private bool changeRule_Changed;

      #region Properties

      /// <summary>
      /// Gets or sets the Reset rate property.
      /// </summary>
      /// <value>The reset rate flag.</value>
      public static readonly PropertyInfo<bool> ResetRateProperty =
         RegisterProperty<bool>(c => c.ResetRate);

      /// <summary>
      /// Only SaveServiceFiscalPeriods reads this, on update. When it is true, a change of billing
      /// role, resource or billing currency marks both the billing rate and the cost rate as
      /// changed, even when the negotiated rates themselves are equal to the snapshot.
      /// </summary>
      public bool ResetRate
      {
         get { return GetProperty(ResetRateProperty); }
         set { SetProperty(ResetRateProperty, value); }
      }

      /// <summary>
      /// Gets or sets the temporary PND - UnitType property.
      /// </summary>
      /// <value>The PND unit type.</value>
      public static readonly PropertyInfo<string> PNDUnitTypeProperty =
         RegisterProperty<string>(p => p.PNDUnitType);

      public string PNDUnitType
      {
         get { return GetProperty(PNDUnitTypeProperty); }
         set { SetProperty(PNDUnitTypeProperty, value); }
      }

      #region Service Hours Calcs

      /// <summary>
      /// Gets or sets the BillingOffice start property.
      /// </summary>
      /// <value>The BillingOffice start property.</value>
      public static readonly PropertyInfo<SmartDate> BillingOfficeStartDateProperty =
         RegisterProperty<SmartDate>(c => c.BillingOfficeStartDate);

      /// <summary>
      /// LoadCurrentStartDate fills this with the start date of the FP billing office. When
      /// EditPastFiscal is set, the same value also becomes CurrentStartDate.
      /// </summary>
      public SmartDate BillingOfficeStartDate
      {
         get { return GetProperty(BillingOfficeStartDateProperty); }
         set { SetProperty(BillingOfficeStartDateProperty, value); }
      }


      /// <summary>
      /// Gets or sets the Past hours property.
      /// </summary>
      /// <value>The past hours property.</value>
      public static readonly PropertyInfo<decimal> PastHoursProperty =
         RegisterProperty<decimal>(c => c.PastHours);

      /// <summary>
      /// LoadServicePastValues loads this as the sum of EstimatedTime over the service's
      /// fiscal-period rows whose period ended before CurrentStartDate. CheckDates refuses some
      /// edits when the snapshot's EstimatedTime is at or below this total and the total is
      /// positive.
      /// </summary>
      public decimal PastHours
      {
         get { return GetProperty(PastHoursProperty); }
         set { SetProperty(PastHoursProperty, value); }
      }

      /// <summary>
      /// Gets or sets the past billing amount property.
      /// </summary>
      /// <value>The past billing amount property.</value>
      public static readonly PropertyInfo<decimal> PastBillingAmountProperty =
         RegisterProperty<decimal>(c => c.PastBillingAmount);

      /// <summary>
      /// Same total as PastHours, but summing BillingAmount. CheckDates compares it with the
      /// snapshot's BillingAmount, using message "91575".
      /// </summary>
      public decimal PastBillingAmount
      {
         get { return GetProperty(PastBillingAmountProperty); }
         set { SetProperty(PastBillingAmountProperty, value); }
      }

      /// <summary>
      /// Gets or sets the past cost amount property.
      /// </summary>
      /// <value>The past cost amount property.</value>
      public static readonly PropertyInfo<decimal> PastCostAmountProperty =
         RegisterProperty<decimal>(c => c.PastCostAmount);

      /// <summary>
      /// Same total as PastHours, but summing CostAmount. CheckDates compares it with the
      /// snapshot's Cost, using message "91577".
      /// </summary>
      public decimal PastCostAmount
      {
         get { return GetProperty(PastCostAmountProperty); }
         set { SetProperty(PastCostAmountProperty, value); }
      }

      /// <summary>
      /// Gets or sets the past exists property.
      /// </summary>
      /// <value>The past exists property.</value>
      public static readonly PropertyInfo<bool> PastExistsProperty =
         RegisterProperty<bool>(c => c.PastExists, string.Empty, false);

      /// <summary>
      /// LoadServicePastValues sets this to true when its query returns a row. The query aggregates
      /// without GROUP BY, so it yields a row whenever it runs, and this is true after
      /// DataPortal_Fetch. Objects built by the create paths or by Child_Fetch keep the registered
      /// default of false.
      /// </summary>
      public bool PastExists
      {
         get { return GetProperty(PastExistsProperty); }
         set { SetProperty(PastExistsProperty, value); }
      }

      /// <summary>
      /// Gets or sets the billing amount property.
      /// </summary>
      /// <value>The billing amount property.</value>
      public static readonly PropertyInfo<decimal> BillingAmountProperty =
         RegisterProperty<decimal>(c => c.BillingAmount);

      /// <summary>
      /// No column supplies this: Fetch computes it as NegotiatedBillingRate times EstimatedTime,
      /// rounded to four places. CheckDates compares it with the snapshot and with
      /// PastBillingAmount. The insert and update statements do not write it.
      /// </summary>
      public decimal BillingAmount
      {
         get { return GetProperty(BillingAmountProperty); }
         set { SetProperty(BillingAmountProperty, value); }
      }

      /// <summary>
      /// Gets or sets the Original Service entity property.
      /// </summary>
      /// <value>The Original Service entity property.</value>
      public static readonly PropertyInfo<WrkServiceEntity> OriginalServiceEntityProperty =
         RegisterProperty<WrkServiceEntity>(c => c.OriginalServiceEntity);

      /// <summary>
      /// DataPortal_Fetch takes this snapshot through Clone, after the row, the cut-off dates and
      /// the past totals are loaded. CheckDates treats a null snapshot as a new record.
      /// SaveServiceFiscalPeriods reads it without a null check when newRecord is false, so a
      /// service saved through Child_Update needs it set.
      /// </summary>
      public WrkServiceEntity OriginalServiceEntity
      {
         get { return GetProperty(OriginalServiceEntityProperty); }
         set { SetProperty(OriginalServiceEntityProperty, value); }
      }

      /// <summary>
      /// Gets or sets the BillingOffice current start date property.
      /// </summary>
      /// <value>The BillingOffice current start date property.</value>
      public static readonly PropertyInfo<SmartDate> CurrentStartDateProperty =
         RegisterProperty<SmartDate>(c => c.CurrentStartDate);

      /// <summary>
      /// Cut-off date for past fiscal data that LoadCurrentStartDate loads: the billing office
      /// start under EditPastFiscal, otherwise the current fiscal period start.
      /// LoadServicePastValues counts periods ending before it. On a resource change,
      /// SaveServiceFiscalPeriods recalculates estimated time only when StartDate is on or after
      /// this date, or when EditPastFiscal is set.
      /// </summary>
      public SmartDate CurrentStartDate
      {
         get { return GetProperty(CurrentStartDateProperty); }
         set { SetProperty(CurrentStartDateProperty, value); }
      }

      #endregion

      #region Metadata Stuff

      /// <summary>
      /// Overridden Meta Data property.
      /// </summary>
      /// <value>The Metadata.</value>
      public MetaDataEntityList MetaData
      {
         // Every read builds a new MetadataCache and returns the list cached under the class name
         // key.
         get
         {
            var metadataCache = new MetadataCache();
            return metadataCache.Get("WrkServiceEntity");
         }
      }

      #endregion


      /// <summary>
      /// Last Row Position
      /// </summary>
      public static readonly PropertyInfo<int> LastRowPosProperty =
         RegisterProperty<int>(c => c.LastRowPos);

      public int LastRowPos
      {
         get { return ReadProperty(LastRowPosProperty); }
         set { LoadProperty(LastRowPosProperty, value); }
      }

      /// <summary>
      /// Number of zero days that need to be inserted in the FiscalPeriods block
      /// </summary>
      public static readonly PropertyInfo<int> ZeroWorkingDaysGapProperty =
         RegisterProperty<int>(c => c.ZeroWorkingDaysGap);

      public int ZeroWorkingDaysGap
      {
         get { return ReadProperty(ZeroWorkingDaysGapProperty); }
         set { LoadProperty(ZeroWorkingDaysGapProperty, value); }
      }

      #region Business Properties and Methods

      public static readonly PropertyInfo<bool> CreateMultipleRowProperty =
         RegisterProperty<bool>(c => c.CreateMultipleRow);
      /// <summary>
      /// When this is true and FPBillingOfficeId is empty, Child_Insert and Child_Update call
      /// SaveTmpMultipleServices after saving the row. A filled FPBillingOfficeId runs the
      /// fiscal-period save instead, so the two steps never run in the same save.
      /// </summary>
      public bool CreateMultipleRow
      {
         get { return GetProperty(CreateMultipleRowProperty); }
         set { SetProperty(CreateMultipleRowProperty, value); }
      }


      public static readonly PropertyInfo<bool> RateToUseProperty =
         RegisterProperty<bool>(c => c.RateToUse);
      public bool RateToUse
      {
         get { return GetProperty(RateToUseProperty); }
         set { SetProperty(RateToUseProperty, value); }
      }


      public static readonly PropertyInfo<string> sBillingTypeProperty =
         RegisterProperty<string>(c => c.sBillingType);

      /// <summary>
      /// Fetch loads this from the joined opportunity's BillingType column.
      /// BillingTypeAndFixeFeeRule adds an error when it equals "F" while FixedFeeId is empty. It
      /// is also passed as the billing type to the fiscal-period, recalculation and
      /// multiple-service procedures.
      /// </summary>
      public string sBillingType
      {
         get { return GetProperty(sBillingTypeProperty); }
         set { SetProperty(sBillingTypeProperty, value); }
      }

      public static readonly PropertyInfo<IdentityField<System.Guid>> OppCostCenterIdProperty =
         RegisterProperty<IdentityField<System.Guid>>(c => c.OppCostCenterId);

      /// <summary>
      /// Fetch does not load this value or the two opportunity values below it. Their DBValue is
      /// used only as stored-procedure parameters, in SaveServiceFiscalPeriods and
      /// SaveTmpMultipleServices, so they hold whatever a caller assigned before the save.
      /// </summary>
      public IdentityField<System.Guid> OppCostCenterId
      {
         get { return GetProperty(OppCostCenterIdProperty); }
         set { SetProperty(OppCostCenterIdProperty, value); }
      }


      public static readonly PropertyInfo<IdentityField<System.Guid>> OpportunityBillingOfficeIdProperty =
         RegisterProperty<IdentityField<System.Guid>>(c => c.OpportunityBillingOfficeId);

      public IdentityField<System.Guid> OpportunityBillingOfficeId
      {
         get { return GetProperty(OpportunityBillingOfficeIdProperty); }
         set { SetProperty(OpportunityBillingOfficeIdProperty, value); }
      }


      public static readonly PropertyInfo<IdentityField<string>> OpportunityCurrencyProperty =
         RegisterProperty<IdentityField<string>>(c => c.OpportunityCurrency);

      public IdentityField<string> OpportunityCurrency
      {
         get { return GetProperty(OpportunityCurrencyProperty); }
         set { SetProperty(OpportunityCurrencyProperty, value); }
      }

      public static readonly PropertyInfo<bool> EditPastFiscalProperty =
         RegisterProperty<bool>(c => c.EditPastFiscal);

      public bool EditPastFiscal
      {
         get { return GetProperty(EditPastFiscalProperty); }
         set { SetProperty(EditPastFiscalProperty, value); }
      }

      public static readonly PropertyInfo<IdentityField<Guid?>> FPBillingOfficeIdProperty =
        RegisterProperty<IdentityField<Guid?>>(c => c.FPBillingOfficeId);
      /// <summary>
      /// Fetch loads this from the opportunity's FPBillingOfficeId, which may be null. An empty
      /// value turns off both date-range rules and CheckDates, skips the fiscal-period save in
      /// Child_Insert and Child_Update, and lets the multiple-service step run.
      /// LoadCurrentStartDate reads Id.Value, so it needs a filled value.
      /// </summary>
      public IdentityField<Guid?> FPBillingOfficeId
      {
         get { return GetProperty(FPBillingOfficeIdProperty); }
         set { SetProperty(FPBillingOfficeIdProperty, value); }
      }

      // primary key or child lists(detail)
      public static readonly PropertyInfo<Guid> OpportunityServiceIdProperty =
         RegisterProperty<Guid>(p => p.OpportunityServiceId);
      /// <summary>
      /// Primary key of the row. Together with UserResourceId it selects the row in Child_Update,
      /// and every fiscal-period procedure receives it as the service key.
      /// </summary>
      public Guid OpportunityServiceId
      {
         get { return GetProperty(OpportunityServiceIdProperty); }
         set { SetProperty(OpportunityServiceIdProperty, value); }
      }

      public static readonly PropertyInfo<Guid> OpportunityIdProperty =
         RegisterProperty<Guid>(p => p.OpportunityId);
      public Guid OpportunityId
      {
         get { return GetProperty(OpportunityIdProperty); }
         set { SetProperty(OpportunityIdProperty, value); }
      }

      public static readonly PropertyInfo<bool> FixedFeeProperty =
         RegisterProperty<bool>(p => p.FixedFee);
      /// <summary>
      /// Besides being stored, this picks the sign in UpdateOpportuntyFiscalPeriodsSrvAmount, which
      /// subtracts when it is true. It also decides in IsFixedFeeChanged whether replacing one
      /// fixed-fee id with another counts as a change.
      /// </summary>
      public bool FixedFee
      {
         get { return GetProperty(FixedFeeProperty); }
         set { SetProperty(FixedFeeProperty, value); }
      }

      public static readonly PropertyInfo<IdentityField<Guid>> BillingRoleIdProperty =
         RegisterProperty<IdentityField<Guid>>(p => p.BillingRoleId);

      public IdentityField<Guid> BillingRoleId
      {
         get { return GetProperty(BillingRoleIdProperty); }
         set { SetProperty(BillingRoleIdProperty, value); }
      }

      public static readonly PropertyInfo<decimal> StandardBillingRateProperty =
         RegisterProperty<decimal>(p => p.StandardBillingRate);

      public decimal StandardBillingRate
      {
         get { return GetProperty(StandardBillingRateProperty); }
         set { SetProperty(StandardBillingRateProperty, value); }
      }

      public static readonly PropertyInfo<decimal> NegotiatedBillingRateProperty =
         RegisterProperty<decimal>(p => p.NegotiatedBillingRate);

      /// <summary>
      /// AddRules limits this to 0 through 99999999.99. Fetch multiplies it by EstimatedTime to get
      /// BillingAmount, and a change to it marks the billing rate as changed for the fiscal-period
      /// procedure.
      /// </summary>
      public decimal NegotiatedBillingRate
      {
         get { return GetProperty(NegotiatedBillingRateProperty); }
         set { SetProperty(NegotiatedBillingRateProperty, value); }
      }

      public static readonly PropertyInfo<decimal> StandardCostRateProperty =
         RegisterProperty<decimal>(p => p.StandardCostRate);

      public decimal StandardCostRate
      {
         get { return GetProperty(StandardCostRateProperty); }
         set { SetProperty(StandardCostRateProperty, value); }
      }

      public static readonly PropertyInfo<decimal> NegotiatedCostRateProperty =
         RegisterProperty<decimal>(p => p.NegotiatedCostRate);

      public decimal NegotiatedCostRate
      {
         get { return GetProperty(NegotiatedCostRateProperty); }
         set { SetProperty(NegotiatedCostRateProperty, value); }
      }

      public static readonly PropertyInfo<SmartDate> StartDateProperty =
         RegisterProperty<SmartDate>(p => p.StartDate);

      public SmartDate StartDate
      {
         get { return GetProperty(StartDateProperty); }
         set { SetProperty(StartDateProperty, value); }
      }

      public static readonly PropertyInfo<SmartDate> EndDateProperty =
         RegisterProperty<SmartDate>(p => p.EndDate);

      public SmartDate EndDate
      {
         get { return GetProperty(EndDateProperty); }
         set { SetProperty(EndDateProperty, value); }
      }


      public static readonly PropertyInfo<decimal> EstimatedTimeProperty =
         RegisterProperty<decimal>(p => p.EstimatedTime);

      // Estimated time is always stored in hours in DB.
      public decimal EstimatedTime
      {
         get { return GetProperty(EstimatedTimeProperty); }
         set { SetProperty(EstimatedTimeProperty, value); }
      }

      //Temporary solution, until PND screens will be updated.
      public static readonly PropertyInfo<decimal> PNDHEstimatedTimeProperty =
         RegisterProperty<decimal>(p => p.PNDHEstimatedTime);

      /// <summary>
      /// Fetch loads this and the two properties below from the same EstimatedTimeDisplay column,
      /// so all three start equal. A save writes back only one of them: the H value for external
      /// clients, otherwise the one matching PNDUnitType.
      /// </summary>
      public decimal PNDHEstimatedTime
      {
         get { return GetProperty(PNDHEstimatedTimeProperty); }
         set { SetProperty(PNDHEstimatedTimeProperty, value); }
      }
      public static readonly PropertyInfo<decimal> PNDDEstimatedTimeProperty =
         RegisterProperty<decimal>(p => p.PNDDEstimatedTime);

      public decimal PNDDEstimatedTime
      {
         get { return GetProperty(PNDDEstimatedTimeProperty); }
         set { SetProperty(PNDDEstimatedTimeProperty, value); }
      }
      public static readonly PropertyInfo<decimal> PNDFEstimatedTimeProperty =
         RegisterProperty<decimal>(p => p.PNDFEstimatedTime);

      public decimal PNDFEstimatedTime
      {
         get { return GetProperty(PNDFEstimatedTimeProperty); }
         set { SetProperty(PNDFEstimatedTimeProperty, value); }
      }

      public static readonly PropertyInfo<Guid> FunctionIdProperty =
         RegisterProperty<Guid>(p => p.FunctionId);

      public Guid FunctionId
      {
         get { return GetProperty(FunctionIdProperty); }
         set { SetProperty(FunctionIdProperty, value); }
      }

      /// <summary>
      /// Name field of the selected Function item.
      /// </summary>
      public static readonly PropertyInfo<string> FunctionNameProperty =
          RegisterProperty<string>(c => c.FunctionName);
      public string FunctionName
      {
         get { return GetProperty(FunctionNameProperty); }
         set { SetProperty(FunctionNameProperty, value); }
      }

      public static readonly PropertyInfo<IdentityField<System.Guid>> ResourceIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.ResourceId);

      /// <summary>
      /// When the resource alone changes and the hours stay the same, SaveServiceFiscalPeriods
      /// calls RecalculateEstimatedTime. When it is not empty, ServiceWorkingDaysRule uses its text
      /// as the id for the working-day count.
      /// </summary>
      public IdentityField<System.Guid> ResourceId
      {
         get { return GetProperty(ResourceIdProperty); }
         set { SetProperty(ResourceIdProperty, value); }
      }

      public static readonly PropertyInfo<decimal> CostProperty =
         RegisterProperty<decimal>(p => p.Cost);

      public decimal Cost
      {
         get { return GetProperty(CostProperty); }
         set { SetProperty(CostProperty, value); }
      }

      public static readonly PropertyInfo<decimal> ServiceTotalProperty =
         RegisterProperty<decimal>(p => p.ServiceTotal);

      public decimal ServiceTotal
      {
         get { return GetProperty(ServiceTotalProperty); }
         set { SetProperty(ServiceTotalProperty, value); }
      }

      public static readonly PropertyInfo<bool> CapitalProperty =
         RegisterProperty<bool>(p => p.Capital);

      public bool Capital
      {
         get { return GetProperty(CapitalProperty); }
         set { SetProperty(CapitalProperty, value); }
      }

      public static readonly PropertyInfo<decimal> ResourceCostRateProperty =
         RegisterProperty<decimal>(p => p.ResourceCostRate);

      public decimal ResourceCostRate
      {
         get { return GetProperty(ResourceCostRateProperty); }
         set { SetProperty(ResourceCostRateProperty, value); }
      }

      public static readonly PropertyInfo<decimal> RoleCostRateProperty =
         RegisterProperty<decimal>(p => p.RoleCostRate);

      public decimal RoleCostRate
      {
         get { return GetProperty(RoleCostRateProperty); }
         set { SetProperty(RoleCostRateProperty, value); }
      }

      public static readonly PropertyInfo<IdentityField<System.Guid>> BillingOfficeIdProperty =
         RegisterProperty<IdentityField<System.Guid>>(p => p.BillingOfficeId);

      public IdentityField<System.Guid> BillingOfficeId
      {
         get { return GetProperty(BillingOfficeIdProperty); }
         set { SetProperty(BillingOfficeIdProperty, value); }
      }

      public static readonly PropertyInfo<decimal> BOBillRateProperty =
         RegisterProperty<decimal>(p => p.BOBillRate);

      public decimal BOBillRate
      {
         get { return GetProperty(BOBillRateProperty); }
         set { SetProperty(BOBillRateProperty, value); }
      }

      public static readonly PropertyInfo<decimal> BORoleCostRateProperty =
         RegisterProperty<decimal>(p => p.BORoleCostRate);

      public decimal BORoleCostRate
      {
         get { return GetProperty(BORoleCostRateProperty); }
         set { SetProperty(BORoleCostRateProperty, value); }
      }

      public static readonly PropertyInfo<decimal> BOResCostRateProperty =
         RegisterProperty<decimal>(p => p.BOResCostRate);

      public decimal BOResCostRate
      {
         get { return GetProperty(BOResCostRateProperty); }
         set { SetProperty(BOResCostRateProperty, value); }
      }

      public static readonly PropertyInfo<IdentityField<string>> BOBillCurrProperty =
         RegisterProperty<IdentityField<string>>(p => p.BOBillCurr);

      public IdentityField<string> BOBillCurr
      {
         get { return GetProperty(BOBillCurrProperty); }
         set { SetProperty(BOBillCurrProperty, value); }
      }

      public static readonly PropertyInfo<decimal> DiscountProperty =
         RegisterProperty<decimal>(p => p.Discount);

      /// <summary>
      /// AddRules limits this to -99999999.99 through 100.00, using the caption stored under
      /// "203815".
      /// </summary>
      public decimal Discount
      {
         get { return GetProperty(DiscountProperty); }
         set { SetProperty(DiscountProperty, value); }
      }

      public static readonly PropertyInfo<bool> ManualRecordProperty =
         RegisterProperty<bool>(p => p.ManualRecord);

      public bool ManualRecord
      {
         get { return GetProperty(ManualRecordProperty); }
         set { SetProperty(ManualRecordProperty, value); }
      }

      public static readonly PropertyInfo<Guid> UserResourceIdProperty =
         RegisterProperty<Guid>(p => p.UserResourceId);

      /// <summary>
      /// Scopes the row to one user. Child_Update and the copy statements match on it together with
      /// the service id, and RowNum shifting moves only rows with the same value. DataPortal_Delete
      /// loads it from the criteria's UserId.
      /// </summary>
      public Guid UserResourceId
      {
         get { return GetProperty(UserResourceIdProperty); }
         set { SetProperty(UserResourceIdProperty, value); }
      }

      public static readonly PropertyInfo<int> RowNumProperty =
         RegisterProperty<int>(p => p.RowNum);

      /// <summary>
      /// Position of the row among the user's services for the opportunity. Inserts and copies
      /// first move every row at or after this position down by one, so the new row can take it.
      /// </summary>
      public int RowNum
      {
         get { return GetProperty(RowNumProperty); }
         set { SetProperty(RowNumProperty, value); }
      }

      // New Column
      public static readonly PropertyInfo<IdentityField<Guid?>> FixedFeeIdProperty =
        RegisterProperty<IdentityField<Guid?>>(p => p.FixedFeeId);
      /// <summary>
      /// Nullable link to a fixed-fee row. Fetch loads it with a display name built in SQL. On
      /// update, whether it is empty, compared with the snapshot, decides if
      /// UpdateOpportuntyFiscalPeriodsSrvAmount runs.
      /// </summary>
      public IdentityField<Guid?> FixedFeeId
      {
         get { return GetProperty(FixedFeeIdProperty); }
         set { SetProperty(FixedFeeIdProperty, value); }
      }

      public static readonly PropertyInfo<string> CommentsProperty =
         RegisterProperty<string>(p => p.Comments);
      /// <summary>
      /// AddRules limits this to 255 characters.
      /// </summary>
      public string Comments
      {
         get { return GetProperty(CommentsProperty); }
         set { SetProperty(CommentsProperty, value); }
      }

      public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty =
         RegisterProperty<bool>(p => p.IsLinkedToFundingSource);
      public bool IsLinkedToFundingSource
      {
         get { return GetProperty(IsLinkedToFundingSourceProperty); }
         set { SetProperty(IsLinkedToFundingSourceProperty, value); }
      }

      public static readonly PropertyInfo<string> UserActionProperty =
         RegisterProperty<string>(p => p.UserAction);
      /// <summary>
      /// The insert writes 'I' whatever this holds. Child_Update writes the stored value, or "U"
      /// when it is null or empty.
      /// </summary>
      public string UserAction
      {
         get { return GetProperty(UserActionProperty); }
         set { SetProperty(UserActionProperty, value); }
      }

      /// <summary>
      /// Flag to add selective rate overwrite
      /// </summary>
      public static readonly PropertyInfo<bool> AutoUpdateRateProperty =
         RegisterProperty<bool>(p => p.AutoUpdateRate);

      public bool AutoUpdateRate
      {
         get { return GetProperty(AutoUpdateRateProperty); }
         set { SetProperty(AutoUpdateRateProperty, value); }
      }

      /// <summary>
      /// Number of working days of the service
      /// </summary>
      public static readonly PropertyInfo<int> WorkingDaysProperty =
         RegisterProperty<int>(p => p.WorkingDays);

      public int WorkingDays
      {
         get { return GetProperty(WorkingDaysProperty); }
         set { SetProperty(WorkingDaysProperty, value); }
      }

      /// <summary>
      /// Conversion Rate used in UOM in Change Strategy
      /// </summary>
      public static readonly PropertyInfo<decimal> ConversionToDayProperty =
         RegisterProperty<decimal>(p => p.ConversionToDay);

      public decimal ConversionToDay
      {
         get { return GetProperty(ConversionToDayProperty); }
         set { SetProperty(ConversionToDayProperty, value); }
      }

      /// <summary>
      /// Field/Property to indicate Staffing WorkGroup Id type of the Service
      /// </summary>
      public static readonly PropertyInfo<Guid> StaffingWorkgroupIdProperty =
          RegisterProperty<Guid>(c => c.StaffingWorkgroupId);

      /// <summary>
      /// Passed to the recalculation and multiple-service procedures. ServiceWorkingDaysRule falls
      /// back to it when ResourceId is empty.
      /// </summary>
      public Guid StaffingWorkgroupId
      {
         get { return GetProperty(StaffingWorkgroupIdProperty); }
         set { SetProperty(StaffingWorkgroupIdProperty, value); }
      }

      public static readonly PropertyInfo<WrkServiceFiscalPeriodEntityList>
         FiscalPeriodsProperty = RegisterProperty<WrkServiceFiscalPeriodEntityList>(c => c.FiscalPeriods);
      /// <summary>
      /// InitializeLists creates this child list empty on every create and fetch path.
      /// FieldManager.UpdateChildren saves it inside the caller's transaction at the end of
      /// Child_Insert and Child_Update.
      /// </summary>
      public WrkServiceFiscalPeriodEntityList FiscalPeriods
      {
         get { return GetProperty(FiscalPeriodsProperty); }
         set { SetProperty(FiscalPeriodsProperty, value); }
      }
      #endregion

      #endregion
      // Add rules that validate the property values that should not be committed to database


      protected override void AddBusinessRules()
      {
         // The framework's rules are added first. One command then loads the page-content captions
         // for the listed ids together with the metadata registered under the class name, and
         // AddRules receives both. Several listed ids reappear in AddRules as caption keys.
         base.AddBusinessRules();
         var PageContentList = new MobileList<string>
                    {
                        "91569",
                        "99998",
                        "93683",
                        "203815",
                        "99455",
                        "93703"
                    };
         var businessRulesLoaderCommand =
               BusinessRulesLoaderCommand.Execute(PageContentList,
                                                  "WrkServiceEntity");
         AddRules(businessRulesLoaderCommand.PageContent, businessRulesLoaderCommand.MetaData);
      }

      /// <summary>
      /// Metadata-driven rules are registered first, in create mode. Each block is skipped when its
      /// input is null, so without page content none of the rules written out below exist. Each
      /// caption is read from pc by key and passed to its rule; the quoted numeric strings are
      /// page-content ids.
      /// </summary>
      private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
      {
         if (metaData != null)
         {
            metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.Create);
         }
         if (pc != null)
         {
            #region GUIDS_REQUIRED Check
            // Each required-Guid rule uses message id "60055" and differs only in the property and
            // its caption.
            BusinessRules.AddRule(new GuidRequiredRule(OpportunityServiceIdProperty,
                                                       pc.GetPageContentValue("X-OpportunityServiceId"),
                                                       "60055"));
            BusinessRules.AddRule(new GuidRequiredRule(OpportunityIdProperty,
                                                       pc.GetPageContentValue("X-OpportunityId"),
                                                       "60055"));
            BusinessRules.AddRule(new GuidRequiredRule(BillingRoleIdProperty,
                                                       pc.GetPageContentValue("X-BillingRoleId"),
                                                       "60055"));
            BusinessRules.AddRule(new GuidRequiredRule(BillingOfficeIdProperty,
                                                       pc.GetPageContentValue("X-BillingOfficeId"),
                                                       "60055"));
            BusinessRules.AddRule(new StringMaxLengthRule(
                                                    BOBillCurrProperty,
                                                    pc.GetPageContentValue("X-BOBillCurr"), 3));
            BusinessRules.AddRule(new GuidRequiredRule(UserResourceIdProperty,
                                                       pc.GetPageContentValue("X-UserResourceId"),
                                                       "60055"));
            BusinessRules.AddRule(new StringMaxLengthRule(CommentsProperty,
                                                    pc.GetPageContentValue("X-Comments"), 255));
            #endregion

            #region RANGE Check
            // EstimatedTime is bounded below by 0 and above by 99999.99; both rules use message id
            // "70233" and the caption stored under "93683".
            BusinessRules.AddRule(new MinValueRule<decimal>(
                    EstimatedTimeProperty,
                    pc.GetPageContentValue("93683"),
                    "70233", 0));

            BusinessRules.AddRule(new MaxValueRule<decimal>(
                    EstimatedTimeProperty,
                    pc.GetPageContentValue("93683"),
                    "70233", 99999.99M));
            #endregion

            #region Max length Check
            // BOBillCurr must be present and at most three characters long.
            BusinessRules.AddRule(new StringRequiredRule(BOBillCurrProperty,
                                                      pc.GetPageContentValue("X-BOBillCurr")));

            BusinessRules.AddRule(new StringMaxLengthRule(
                                                    BOBillCurrProperty,
                                                    pc.GetPageContentValue("X-BOBillCurr"), 3));
            #endregion

            #region Discount Check
            // Discount accepts negative values down to -99999999.99 but nothing above 100.00; both
            // bounds use message id "70235".
            BusinessRules.AddRule(new MinValueRule<decimal>(
                    DiscountProperty,
                    pc.GetPageContentValue("203815"),
                    "70235", -99999999.99M));

            BusinessRules.AddRule(new MaxValueRule<decimal>(
                    DiscountProperty,
                    pc.GetPageContentValue("203815"),
                    "70235", 100.00M));
            #endregion

            #region RANGE Limits Check

            // The negotiated cost and billing rates are each bounded to 0 through 99999999.99,
            // with their own captions and shared message id "70235".
            BusinessRules.AddRule(new MinValueRule<decimal>(
                   NegotiatedCostRateProperty,
                   pc.GetPageContentValue("99455"),
                   "70235", 0.0000m));

            BusinessRules.AddRule(new MaxValueRule<decimal>(
                    NegotiatedCostRateProperty,
                    pc.GetPageContentValue("99455"),
                    "70235", 99999999.99m));

            BusinessRules.AddRule(new MinValueRule<decimal>(
                    NegotiatedBillingRateProperty,
                    pc.GetPageContentValue("93703"),
                    "70235", 0.0000m));

            BusinessRules.AddRule(new MaxValueRule<decimal>(
                    NegotiatedBillingRateProperty,
                    pc.GetPageContentValue("93703"),
                    "70235", 99999999.99m));

            #endregion

            #region DateRangeRule/Limits

            // StartDate and EndDate must each fall within the FP billing office's start and end
            // dates. These rules only act once changeRule_Changed is set.
            BusinessRules.AddRule(new ServiceDateWithinBODateRangeRule(
                  StartDateProperty,
                  pc.GetPageContentValue("x-Start date")));

            BusinessRules.AddRule(new ServiceDateWithinBODateRangeRule(
                  EndDateProperty,
                  pc.GetPageContentValue("x-End date")));

            // Only StartDate is checked against the current fiscal period start; EndDate gets no
            // such rule.
            BusinessRules.AddRule(new ServiceDateWithinFPDateRangeRule(
                  StartDateProperty,
                  pc.GetPageContentValue("x-start date")));

            // The fixed-fee rule is attached to both FixedFeeId and sBillingType, so editing
            // either one re-evaluates it. PropertyHasChanged also re-checks the sBillingType rules
            // when FixedFeeId changes.
            BusinessRules.AddRule(new BillingTypeAndFixeFeeRule(
                  FixedFeeIdProperty,
                  "70344",
                  pc.GetPageContentValue("x-Fixed Fee"),
                  (int)APIErrorCodes.CPInformation));

            BusinessRules.AddRule(new BillingTypeAndFixeFeeRule(
                  sBillingTypeProperty,
                  "70344",
                  pc.GetPageContentValue("x-Fixed Fee"),
                  (int)APIErrorCodes.CPInformation));

            // The last three rules have no primary property, so they are object-level rules: a
            // full CheckRules call runs them, a single property change does not. They use the
            // two-argument constructors, so each keeps its class's default message id.
            BusinessRules.AddRule(new ServiceStartDateAndEndDateRule(
               null,
               pc.GetPageContentValue("70240")));

            BusinessRules.AddRule(new ServiceEntityDataChangeRule(
               null,
               pc.GetPageContentValue("91567")));

            BusinessRules.AddRule(new ServiceWorkingDaysRule(
               null,
               pc.GetPageContentValue("62314")));

            #endregion
         }
      }

      #region Business Object Rules

      /// <summary>
      /// Fails only when sBillingType is exactly "F" and FixedFeeId is empty. For example, "F" with
      /// no fixed fee adds an error, "F" with a fixed fee passes, and any other billing type passes
      /// whatever FixedFeeId holds.
      /// </summary>
      private class BillingTypeAndFixeFeeRule : CPBusinessRule
      {
         private const string DEFAULT_PAGECONTENTID = "70344";
         public BillingTypeAndFixeFeeRule(IPropertyInfo primaryProperty, string fieldCaption)
           : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCodes.CPInformation)
         {
         }

         public BillingTypeAndFixeFeeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption,
                                  int apiErrorCode)
           : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
         {

         }

         protected override void Execute(IRuleContext context)
         {
            var wrkService = (WrkServiceEntity)context.Target;
            var boolResult = wrkService.sBillingType == "F" && wrkService.FixedFeeId.IsEmpty ? false : true;
            if (!boolResult)
            {
               // The message text is looked up by the rule's PageContentId, not by the caption
               // given to the constructor, and the error is added without naming a property.
               var pageContent = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
               context.AddErrorResult(pageContent);
            }

         }

      }

      /// <summary>
      /// Checks edits to a fetched service whose dates reach back before the fiscal cut-off,
      /// comparing each value with OriginalServiceEntity. CheckDates picks the page-content id of
      /// the first failing condition, and Execute turns it into the error text. The class's default
      /// id only matters for the constructor.
      /// </summary>
      private class ServiceEntityDataChangeRule : CPBusinessRule
      {
         private const string DEFAULT_PAGECONTENTID = "71242";

         public ServiceEntityDataChangeRule(IPropertyInfo primaryProperty, string fieldCaption)
           : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCodes.CPInformation)
         {
         }

         public ServiceEntityDataChangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption,
                                 int apiErrorCode)
           : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
         {
         }

         /// <summary>
         /// Decides whether a fixed-fee change counts for the past-period checks. If both fields
         /// are empty the answer is false. If they differ, it is a change when the service is not
         /// FixedFee or the snapshot had no fixed fee. Examples: snapshot empty and new value set
         /// gives true; snapshot A and new B with FixedFee true gives false; the same with FixedFee
         /// false gives true.
         /// </summary>
         private bool IsFixedFeeChanged(WrkServiceEntity obj)
         {
            if (obj.OriginalServiceEntity.FixedFeeId.IsEmpty && obj.FixedFeeId.IsEmpty)
            {
               return false;
            }

            if (obj.OriginalServiceEntity.FixedFeeId != obj.FixedFeeId)
            {
               if (!obj.FixedFee || obj.OriginalServiceEntity.FixedFeeId.IsEmpty)
               {
                  return true;
               }
            }

            return false;
         }

         /// <summary>
         /// Returns true when the edit is allowed; otherwise it returns false and sets
         /// pageContentId to the message to show. New records (no snapshot) and services without an
         /// FP billing office pass at once. Every branch below that can fail also requires
         /// EditPastFiscal to be false, so with it set the method ends in true after the date
         /// lookup.
         /// </summary>
         private bool CheckDates(WrkServiceEntity obj, ref string pageContentId)
         {
            if (obj.OriginalServiceEntity == null)
            {
               // if it is newly created record
               return true;
            }
            if (obj.FPBillingOfficeId.IsEmpty)
            {
               return true;
            }
            SmartDate userStartDate;
            // The cut-off is the current fiscal period start unless EditPastFiscal allows going
            // back to the billing office start. Either way OpportunityCommand is queried every
            // time the rule runs.
            if (!obj.EditPastFiscal)
            {
               userStartDate = OpportunityCommand.GetCurrentFiscalDates(obj.FPBillingOfficeId.Id.Value).CurrentFPStartDate;
            }
            else
            {
               // Edit Past Fiscal - allowed past BillingOffice StartDate
               userStartDate = OpportunityCommand.GetBillingOfficeDates(obj.FPBillingOfficeId.Id.Value).StartDate;
            }
            // The snapshot started before the cut-off, so part of the service lies in closed
            // periods. Moving the start date is refused outright; the checks after that depend on
            // whether the end date also moved.
            if (obj.OriginalServiceEntity.StartDate < userStartDate && !obj.EditPastFiscal)
            {
               if (obj.OriginalServiceEntity.StartDate != obj.StartDate)
               {
                  pageContentId = "91567";
                  return false;
               }

               // Neither date moved. The checks now depend on whether the end date also lies
               // before the cut-off.
               if (obj.OriginalServiceEntity.StartDate == obj.StartDate && obj.OriginalServiceEntity.EndDate == obj.EndDate)
               {
                  // The whole service lies before the cut-off. Any change to hours, billing
                  // amount, cost, negotiated rates, role, resource or currency, or a fixed-fee
                  // change that counts, is refused with "91568".
                  if (obj.EndDate < userStartDate)
                  {
                     if (
                        obj.OriginalServiceEntity.EstimatedTime != obj.EstimatedTime ||
                        obj.OriginalServiceEntity.BillingAmount != obj.BillingAmount ||
                        obj.OriginalServiceEntity.Cost != obj.Cost ||
                        obj.OriginalServiceEntity.NegotiatedBillingRate != obj.NegotiatedBillingRate ||
                        obj.OriginalServiceEntity.NegotiatedCostRate != obj.NegotiatedCostRate ||
                        obj.OriginalServiceEntity.BillingRoleId.Id != obj.BillingRoleId.Id ||
                        obj.OriginalServiceEntity.ResourceId.Id != obj.ResourceId.Id ||
                        obj.OriginalServiceEntity.BOBillCurr.Id != obj.BOBillCurr.Id ||
                        IsFixedFeeChanged(obj))
                     {
                        pageContentId = "91568";
                        return false;
                     }
                  }
                  else
                  {
                     // The service spans the cut-off. Hours, amounts and rates may change here,
                     // but role, resource, currency and counted fixed-fee changes may not.
                     if (
                        obj.OriginalServiceEntity.BillingRoleId.Id != obj.BillingRoleId.Id ||
                        obj.OriginalServiceEntity.ResourceId.Id != obj.ResourceId.Id ||
                        obj.OriginalServiceEntity.BOBillCurr.Id != obj.BOBillCurr.Id ||
                        IsFixedFeeChanged(obj))
                     {
                        pageContentId = "91569";
                        return false;
                     }
                     // These three checks compare the snapshot's value, not the edited one, with
                     // the booked totals. Example: PastHours 40 and a snapshot EstimatedTime of 40
                     // fails, since 40 <= 40 and 40 > 0. A snapshot of 50 passes, and a PastHours
                     // of 0 never fails this test.
                     if (obj.OriginalServiceEntity.EstimatedTime <= obj.PastHours &&
                        obj.PastHours > 0M)
                     {
                        pageContentId = "91570";
                        return false;
                     }

                     if (obj.OriginalServiceEntity.BillingAmount <= obj.PastBillingAmount && obj.PastBillingAmount > 0M)
                     {
                        pageContentId = "91575";
                        return false;
                     }

                     if (obj.OriginalServiceEntity.Cost <= obj.PastCostAmount && obj.PastCostAmount > 0M)
                     {
                        pageContentId = "91577";
                        return false;
                     }
                  }
               }
               else if (obj.OriginalServiceEntity.EndDate != obj.EndDate)
               {
                  // Only the end date moved. CurrentStartDate here comes from the same current
                  // fiscal period lookup made at fetch time, and the new end may not fall before
                  // it. The identity and booked-total checks then repeat, with their own message
                  // ids.
                  if (obj.EndDate < obj.CurrentStartDate)
                  {
                     pageContentId = "91578";
                     return false;
                  }
                  if (
                     obj.OriginalServiceEntity.BillingRoleId.Id != obj.BillingRoleId.Id ||
                     obj.OriginalServiceEntity.ResourceId.Id != obj.ResourceId.Id ||
                     obj.OriginalServiceEntity.BOBillCurr.Id != obj.BOBillCurr.Id ||
                     IsFixedFeeChanged(obj))
                  {
                     pageContentId = "91581";
                     return false;
                  }
                  if (obj.OriginalServiceEntity.EstimatedTime <= obj.PastHours &&
                     obj.PastHours > 0M)
                  {
                     pageContentId = "91570";
                     return false;
                  }

                  if (obj.OriginalServiceEntity.BillingAmount <= obj.PastBillingAmount && obj.PastBillingAmount > 0M)
                  {
                     pageContentId = "91575";
                     return false;
                  }

                  if (obj.OriginalServiceEntity.Cost <= obj.PastCostAmount && obj.PastCostAmount > 0M)
                  {
                     pageContentId = "91577";
                     return false;
                  }
               }
            }
            else if (obj.StartDate < userStartDate && !obj.EditPastFiscal)
            {
               // The snapshot started on or after the cut-off, and the edit may not move the start
               // date before it.
               pageContentId = "91582";
               return false;
            }
            return true;
         }

         /// <summary>
         /// Does nothing until changeRule_Changed is set, so untouched fetched objects skip the
         /// date lookups. pageContentId starts empty and is filled by CheckDates only when the
         /// check fails.
         /// </summary>
         protected override void Execute(IRuleContext context)
         {
            var wrkService = (WrkServiceEntity)context.Target;
            if (wrkService.changeRule_Changed)
            {
               var pageContentId = string.Empty;
               if (!CheckDates(wrkService, ref pageContentId))
               {
                  var pageContent = PageContentNameValueList.GetStrings(pageContentId).GetPageContentValue(pageContentId);
                  context.AddErrorResult(pageContent);
               }
            }
         }
      }

      /// <summary>
      /// Runs only for external clients and checks that the service's date range holds at least one
      /// working day for its resource or workgroup.
      /// </summary>
      private class ServiceWorkingDaysRule : CPBusinessRule
      {
         private const string DEFAULT_PAGECONTENTID = "62314";
         public ServiceWorkingDaysRule(IPropertyInfo primaryProperty, string fieldCaption)
           : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCodes.CPInformation)
         {

         }

         public ServiceWorkingDaysRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption,
                                  int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
         {

         }

         protected override void Execute(IRuleContext context)
         {
            var wrkService = (WrkServiceEntity)context.Target;
            // Unchanged fetched objects are skipped. New or dirty ones are checked, provided both
            // dates are set.
            if (wrkService.IsNew || wrkService.IsDirty)
            {
               if (wrkService.ExternalClient)
               {
                  if (!wrkService.StartDate.IsEmpty && !wrkService.EndDate.IsEmpty)
                  {
                     string strStaffingWorkGroupId = "00000000-0000-0000-0000-000000000000";
                     bool retVal = false;
                     string strUserResourceId = string.Empty;
                     // The id is ResourceId's text when a resource is set, otherwise
                     // StaffingWorkgroupId's text. In both inner branches the value ends up equal
                     // to the workgroup id's text.
                     if (!wrkService.ResourceId.IsEmpty)
                     {
                        strUserResourceId = wrkService.ResourceId.ToString();
                     }
                     else
                     {
                        if (wrkService.StaffingWorkgroupId.ToString() != strStaffingWorkGroupId)
                        {
                           strUserResourceId = wrkService.StaffingWorkgroupId.ToString();
                        }
                        else
                        {
                           strUserResourceId = strStaffingWorkGroupId;
                        }
                     }
                     // The count from PlanningInDays is converted to int, and anything not above
                     // zero adds the error. Example: a count of 3 passes, a count of 0 fails.
                     if (System.Convert.ToInt32(PlanningInDays.GetNumberofWorkingDay(new Guid(strUserResourceId), (DateTime)wrkService.StartDate,
                         (DateTime)wrkService.EndDate)) > 0)
                     {
                        retVal = true;
                     }
                     if (!retVal)
                     {
                        var pageContent = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
                        context.AddErrorResult(pageContent);
                     }
                  }
               }
            }
         }
      }

      /// <summary>
      /// After a tracked change, refuses a StartDate later than EndDate. Equal dates pass.
      /// </summary>
      private class ServiceStartDateAndEndDateRule : CPBusinessRule
      {
         private const string DEFAULT_PAGECONTENTID = "70240";
         public ServiceStartDateAndEndDateRule(IPropertyInfo primaryProperty, string fieldCaption)
           : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCodes.CPInformation)
         {

         }
         public ServiceStartDateAndEndDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption,
                                  int apiErrorCode)
           : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
         {

         }
         protected override void Execute(IRuleContext context)
         {
            var wrkService = (WrkServiceEntity)context.Target;
            if (wrkService.changeRule_Changed)
            {
               var boolResult = wrkService.StartDate > wrkService.EndDate ? false : true;
               if (!boolResult)
               {
                  var pageContent = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
                  context.AddErrorResult(pageContent);
               }
            }

         }


      }


      /// <summary>
      /// After a tracked change, requires the primary date to lie between the FP billing office's
      /// start and end dates. Both bounds are inclusive, so a date equal to either bound passes.
      /// The rule is registered once for StartDate and once for EndDate.
      /// </summary>
      private class ServiceDateWithinBODateRangeRule : CPBusinessRule
      {
         private const string DEFAULT_PAGECONTENTID = "70339";

         public ServiceDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string fieldCaption)
           : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCodes.CPInformation)
         {
            // Declaring the primary property as an input makes its current value available through
            // context.InputPropertyValues in Execute.
            InputProperties = new List<IPropertyInfo> { primaryProperty };
         }

         public ServiceDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption,
                                  int apiErrorCode)
           : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
         {
            InputProperties = new List<IPropertyInfo> { primaryProperty };
         }

         protected override void Execute(IRuleContext context)
         {
            var wrkService = (WrkServiceEntity)context.Target;

            if (wrkService.changeRule_Changed)
            {
               bool boolResult = false;
               // With no FP billing office there is no range to check, so the date is accepted.
               if (wrkService.FPBillingOfficeId.IsEmpty)
               {
                  boolResult = true;
               }
               else
               {
                  var result =
                     OpportunityCommand.GetBillingOfficeDates(wrkService.FPBillingOfficeId.Id.Value);
                  SmartDate minDate = result.StartDate;
                  SmartDate maxDate = result.EndDate;

                  // The value is turned into text and parsed back; an empty string fails the rule
                  // before any comparison.
                  string theDate = context.InputPropertyValues[PrimaryProperty].ToString();
                  DateTime validDate;
                  if (string.IsNullOrEmpty(theDate))
                     boolResult = false;
                  else
                  {
                     boolResult = DateTime.TryParse(theDate, out validDate);
                     boolResult = (new SmartDate(validDate) >= minDate) && (new SmartDate(validDate) <= maxDate)
                                     ? true
                                     : false;
                  }
               }
               if (!boolResult)
               {
                  var pageContent = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
                  context.AddErrorResult(PrimaryProperty, pageContent);
               }
            }
         }
      }


      /// <summary>
      /// After a tracked change, requires StartDate to be on or after the current fiscal period
      /// start of the FP billing office. It passes without checking when there is no FP billing
      /// office or EditPastFiscal is set, matching the cut-off in CheckDates.
      /// </summary>
      private class ServiceDateWithinFPDateRangeRule : CPBusinessRule
      {
         private const string DEFAULT_PAGECONTENTID = "70342";
         public ServiceDateWithinFPDateRangeRule(IPropertyInfo primaryProperty, string fieldCaption)
           : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)APIErrorCodes.CPInformation)
         {
            InputProperties = new List<IPropertyInfo> { primaryProperty };
         }

         public ServiceDateWithinFPDateRangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption,
                                  int apiErrorCode)
           : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
         {
            InputProperties = new List<IPropertyInfo> { primaryProperty };
         }

         protected override void Execute(IRuleContext context)
         {
            var wrkService = (WrkServiceEntity)context.Target;

            if (wrkService.changeRule_Changed)
            {
               bool boolResult = false;
               if (wrkService.FPBillingOfficeId.IsEmpty || wrkService.EditPastFiscal)
               {
                  boolResult = true;
               }
               else
               {
                  // Only the lower bound is checked here; ServiceDateWithinBODateRangeRule
                  // supplies the upper bound.
                  var result = OpportunityCommand.GetCurrentFiscalDates(wrkService.FPBillingOfficeId.Id.Value);
                  SmartDate minDate = result.CurrentFPStartDate;

                  string theDate = context.InputPropertyValues[PrimaryProperty].ToString();
                  DateTime validDate;
                  if (string.IsNullOrEmpty(theDate))
                     boolResult = false;
                  else
                  {
                     boolResult = DateTime.TryParse(theDate, out validDate);
                     boolResult = new SmartDate(validDate) >= minDate ? true : false;
                  }
               }
               if (!boolResult)
               {
                  var pageContent = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
                  context.AddErrorResult(PrimaryProperty, pageContent);
               }
            }
         }
      }


      #endregion

      #region Constructor

      /// <summary>
      /// In CSLA, setting this makes the BeginEdit, CancelEdit and EndEdit calls from data binding
      /// do nothing, so binding takes no undo snapshots of this object or its children.
      /// </summary>
      public WrkServiceEntity()
      {
         // This will turn OFF the interface for all child entities... 
         //     recommended for COPY operation
         DisableIEditableObject = true;
      }
      #endregion

      #region Factory Methods
      /// <summary>
      /// Creates an unsaved service with a fresh random service id, through
      /// DataPortal_Create(CriteriaCreateServiceEntity).
      /// </summary>
      public static WrkServiceEntity NewWrkService(Guid opportunityId)
      {

         return DataPortal.Create<WrkServiceEntity>(
              new CriteriaCreateServiceEntity(opportunityId, Guid.NewGuid()));
      }

      /// <summary>
      /// Same as above, but the second Guid becomes the new service's OpportunityServiceId, so the
      /// caller chooses the key.
      /// </summary>
      public static WrkServiceEntity NewWrkService(Guid opportunityId, Guid newWrkFixedFeesEntityId)
      {
         return DataPortal.Create<WrkServiceEntity>(
              new CriteriaCreateServiceEntity(opportunityId, newWrkFixedFeesEntityId));
      }

      /// <summary>
      /// Builds a child from the current row of a reader the caller has already advanced; the data
      /// portal routes this to Child_Fetch.
      /// </summary>
      internal static WrkServiceEntity GetItem(CPSafeDataReader reader)
      {

         return DataPortal.FetchChild<WrkServiceEntity>(reader);
      }

      /// <summary>
      /// Copies the service ffEntityId into a new row keyed newFFEntityId at position irowNum, all
      /// inside DataPortal_Create(CriteriaCopyService). Passing Guid.Empty as fpBillingOfficeId
      /// skips copying fiscal periods, and copyAssociation decides whether associations are copied.
      /// </summary>
      public static WrkServiceEntity CopyWrkService(Guid opportunityId, Guid ffEntityId, Guid updatedBy, Guid newFFEntityId,
         int irowNum, Guid fpBillingOfficeId, bool copyAssociation, bool rateToUse, string billingType, Guid oppCostCenterId,
         Guid? oppBillingOfficeId, string opportunityCurrency)
      {
         var pkys = (new CriteriaCopyService(opportunityId, ffEntityId, updatedBy, newFFEntityId, irowNum, fpBillingOfficeId, copyAssociation, rateToUse, billingType, oppCostCenterId, oppBillingOfficeId, opportunityCurrency)); 
         return DataPortal.Create<WrkServiceEntity>(pkys);
      }
      #region Get A Single Date (By Primary Key)

      /// <summary>
      /// Loads one service by id through DataPortal_Fetch, which throws RecordNotFoundException
      /// when no row matches.
      /// </summary>
      public static WrkServiceEntity GetWrkService(Guid id)
      {
         return DataPortal.Fetch<WrkServiceEntity>(new SingleCriteria<WrkServiceEntity, Guid>(id));
      }
      #endregion
      #region Delete WrkServiceEntity (By Primary Key)
      /// <summary>
      /// Deletes the user's temporary service data through DataPortal_Delete without fetching the
      /// object first.
      /// </summary>
      public static void DeleteWrkService(Guid opportunityId, Guid serviceEntityId, Guid userId)
      {
         DataPortal.Delete<WrkServiceEntity>(new CriteriaDeleteService(opportunityId, serviceEntityId, userId));
      }
      #endregion

      #endregion
      #region Framework Partial Methods
      /// <summary>
      /// Every create and fetch path calls this before loading values, so FiscalPeriods holds an
      /// empty list by the time rules run or UpdateChildren saves it.
      /// </summary>
      protected void InitializeLists()
      {
         LoadProperty(FiscalPeriodsProperty, WrkServiceFiscalPeriodEntityList.NewList());
      }

      /// <summary>
      /// Child create under an owning opportunity: it runs locally, assigns a new service id, keeps
      /// only the opportunity's id, and leaves everything else at defaults before checking rules.
      /// </summary>
      [RunLocal]
      protected void Child_Create(SingleCriteria<WrkServiceEntity, OpportunityEntity> criteria)
      {
         InitializeIdentityFields();
         InitializeLists();

         LoadProperty(OpportunityServiceIdProperty, Guid.NewGuid());
         LoadProperty(OpportunityIdProperty, criteria.Value.OpportunityId);

         BusinessRules.CheckRules();
      }

      [RunLocal]
      protected void DataPortal_Create(CriteriaCreateServiceEntity criteria)
      {
         InitializeIdentityFields();
         InitializeLists();

         // PNDUnitType is resolved for the logged-in user stored in
         // ApplicationContext.GlobalContext. Building the Guid throws when that entry is missing
         // or is not Guid text.
         LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "OPP"));
         LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
         LoadProperty(OpportunityServiceIdProperty, criteria.ServiceId);

         BusinessRules.CheckRules();
      }

      /// <summary>
      /// Copy Opportunity Services
      /// </summary>
      /// <param name="tx"></param>
      private void CopyOpportunityWrkService(DbTransaction tx, CriteriaCopyService criteria)
      {
         // Copies the source row of the logged-in user into a new row, taking the new id and
         // RowNum from the criteria. ManualRecord, DistributeEvenly and DailyAllocationChanged are
         // set to 0 and UserAction to 'I'. If no row matches both the source id and the user, the
         // INSERT...SELECT adds nothing and raises no error.
         var db = CPUtilities.CreateDatabase();
         var sbSql = new StringBuilder();
         sbSql.Append("INSERT INTO OpportunityWrkServices ");
         sbSql.Append("(OpportunityServiceId, OpportunityId, FixedFee, BillingRoleId, StandardBillingRate, ");
         sbSql.Append("NegotiatedBillingRate, StandardCostRate, NegotiatedCostRate, StartDate, EndDate, ");
         sbSql.Append("EstimatedTime, FunctionId, ResourceId, Cost, ServiceTotal, Capital, ResourceCostRate, ");
         sbSql.Append("RoleCostRate, BillingOfficeId, BOBillRate, BORoleCostRate, BOResCostRate, BOBillCurr, ");
         sbSql.Append("Discount, ManualRecord, DistributeEvenly, UserAction, UserResourceId, RowNum, FixedFeeId, ");
         sbSql.Append("Comments, DailyAllocationChanged, EstimatedTimeDisplay, ConversionToDay, WorkingDays) ");
         sbSql.Append("SELECT @OpportunityServiceId, OpportunityId, FixedFee, BillingRoleId, StandardBillingRate, ");
         sbSql.Append("NegotiatedBillingRate, StandardCostRate, NegotiatedCostRate, StartDate, EndDate, ");
         sbSql.Append("EstimatedTime, FunctionId, ResourceId, Cost, ServiceTotal, Capital, ResourceCostRate, ");
         sbSql.Append("RoleCostRate, BillingOfficeId, BOBillRate, BORoleCostRate, BOResCostRate, BOBillCurr, ");
         sbSql.Append("Discount, 0, 0, 'I', UserResourceId, @RowNum, FixedFeeId, Comments, 0, ");
         sbSql.Append("EstimatedTimeDisplay, ConversionToDay, WorkingDays ");
         sbSql.Append("FROM OpportunityWrkServices WITH (NOLOCK) ");
         sbSql.Append("WHERE OpportunityServiceId = @OpportunityServiceId2 AND UserResourceId = @UserResourceId ");

         using (var cmd = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
         {
            // The command is bound to the caller's connection and transaction, so the copied row
            // commits or rolls back together with the RowNum shift.
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;

            db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, criteria.NewWrkServiceEntityId);
            db.AddInParameter(cmd, "@RowNum", DbType.Int32, criteria.iRowNum);
            db.AddInParameter(cmd, "@OpportunityServiceId2", DbType.Guid, criteria.WrkServiceEntityId);
            db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            cmd.ExecuteNonQuery();
         }
      }

      /// <summary>
      /// Runs IP_CopyOppItemsAssociation from the source id to the new id with item type "S",
      /// inside the same transaction as the copied row.
      /// </summary>
      private void CopyServiceAssociation(DbTransaction tx, CriteriaCopyService criteria)
      {
         var db = CPUtilities.CreateDatabase();

         // Call Copy Stored Proc.
         using (var cmd = CPUtilities.GetStoredProcCommand(db, "IP_CopyOppItemsAssociation"))
         {
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;

            db.AddInParameter(cmd, "@OldId", DbType.Guid, criteria.WrkServiceEntityId);
            db.AddInParameter(cmd, "@NewId", DbType.Guid, criteria.NewWrkServiceEntityId);
            db.AddInParameter(cmd, "@Item", DbType.String, "S");

            cmd.ExecuteNonQuery();
         }
      }

      /// <summary>
      /// Copy path. One transaction shifts row positions, inserts the copy, optionally copies
      /// fiscal periods and associations, and then commits. Any exception rolls all of it back and
      /// is rethrown, so a partly copied service is never committed.
      /// </summary>
      protected void DataPortal_Create(CriteriaCopyService criteria)
      {
         InitializeIdentityFields();
         InitializeLists();
         var db = CPUtilities.CreateDatabase();

         using (var sqlConnection = (SqlConnection)db.CreateConnection())
         {
            sqlConnection.Open();
            var trAction = sqlConnection.BeginTransaction();
            try
            {
               // Update all RowNum values when they already exist
               // This will allow us to add a new record into this position
               var sbSql = new StringBuilder();
               // Example: with the user's rows at positions 1, 2 and 3 and a target of 2, rows 2
               // and 3 become 3 and 4 before the copy takes position 2. The EXISTS clause limits
               // the shift to the opportunity that owns the source service. Running this after the
               // insert would leave two rows at the target position.
               sbSql.Append("UPDATE OpportunityWrkServices SET RowNum = RowNum + 1 ");
               sbSql.Append("FROM  OpportunityWrkServices os ");
               sbSql.Append("WHERE UserResourceId = @UserResourceId AND RowNum >= @RowNum ");
               sbSql.Append("    AND EXISTS(SELECT TOP 1 1 FROM OpportunityWrkServices os1 ");
               sbSql.Append("            WHERE os1.OpportunityServiceId = @OpportunityServiceId AND os.OpportunityId = os1.OpportunityId)");

               using (var cmd = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
               {
                  cmd.Connection = trAction.Connection;
                  cmd.Transaction = trAction;

                  db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, criteria.WrkServiceEntityId);
                  db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                  db.AddInParameter(cmd, "@RowNum", DbType.Int32, criteria.iRowNum);
                  cmd.ExecuteNonQuery();
               }

               // Insert new row
               CopyOpportunityWrkService(trAction, criteria);

               // Add Service Fiscal Periods
               if (!criteria.FPBillingOfficeId.Equals(Guid.Empty))
               {
                  // Add Service Fiscal Periods
                  SaveServiceFiscalPeriods(trAction, criteria);
               }

               // Associations are copied last, after the row and its fiscal periods exist under
               // the new id.
               if (criteria.CopyAssociation)
               {
                  CopyServiceAssociation(trAction, criteria);
               }

               trAction.Commit();

            }
            catch (System.Exception)
            {
               // Rollback runs before the exception propagates, so the caller sees the failure
               // with no partial changes left in the database.
               trAction.Rollback();
               throw;
            }
            sqlConnection.Close();
         }
         BusinessRules.CheckRules();
      }




      /// <summary>
      /// Child load from a reader row the caller positioned. Unlike DataPortal_Fetch, it does not
      /// load CurrentStartDate, the past totals or OriginalServiceEntity, so CheckDates treats such
      /// an object as new.
      /// </summary>
      protected void Child_Fetch(CPSafeDataReader reader)
      {
         InitializeIdentityFields();
         InitializeLists();
         Fetch(reader);
         BusinessRules.CheckRules();
      }

      /// <summary>
      /// Totals the service's fiscal-period hours, billing and cost for periods ending strictly
      /// before CurrentStartDate, so CurrentStartDate has to be loaded first. Example: periods with
      /// 10 and 15 hours that ended before the cut-off give PastHours 25; a period ending on the
      /// cut-off date itself is not counted.
      /// </summary>
      private void LoadServicePastValues()
      {
         var db = CPUtilities.CreateDatabase();

         const string SQL = "SELECT SUM(OS.EstimatedTime) AS Hours, SUM(OS.BillingAmount) AS Billing, " +
                            "    SUM(OS.CostAmount) AS Cost " +
                            "FROM OpportunityWrkSrvFiscalPeriods OS WITH (NOLOCK) " +
                            "INNER JOIN FiscalPeriod FP WITH (NOLOCK) ON OS.FiscalPeriodId = FP.FiscalPeriodId " +
                            "AND FP.EndDate < @EndDate AND OS.OpportunityServiceId = @OpportunityServiceId";

         using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, SQL))
         {
            db.AddInParameter(cmd, "@EndDate", DbType.DateTime, CurrentStartDate);
            db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, OpportunityServiceId);
            using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
               // An aggregate query without GROUP BY returns one row even when nothing matches, so
               // this branch runs every time the query succeeds.
               if (reader.Read())
               {
                  LoadProperty(PastHoursProperty, reader.GetDecimal("Hours"));
                  LoadProperty(PastBillingAmountProperty, reader.GetDecimal("Billing"));
                  LoadProperty(PastCostAmountProperty, reader.GetDecimal("Cost"));
                  LoadProperty(PastExistsProperty, true);
               }
            }
         }
      }

      /// <summary>
      /// Sets BillingOfficeStartDate from the FP billing office. CurrentStartDate then becomes that
      /// date when EditPastFiscal is set, otherwise the current fiscal period start.
      /// FPBillingOfficeId.Id.Value requires the opportunity to have an FP billing office, and
      /// EditPastFiscal is read as it stands, since Fetch does not load it.
      /// </summary>
      private void LoadCurrentStartDate()
      {
         LoadProperty(BillingOfficeStartDateProperty,
                      OpportunityCommand.GetBillingOfficeDates(FPBillingOfficeId.Id.Value).StartDate);
         if (ReadProperty(EditPastFiscalProperty))
            LoadProperty(CurrentStartDateProperty, ReadProperty(BillingOfficeStartDateProperty));
         else
         {
            LoadProperty(CurrentStartDateProperty,
                OpportunityCommand.GetCurrentFiscalDates(FPBillingOfficeId.Id.Value).CurrentFPStartDate);
         }
      }

      /// <summary>
      /// Reads one service joined to its role, resource, billing office, currency, function, fixed
      /// fee and opportunity, to get display names and opportunity-level values alongside the
      /// service columns.
      /// </summary>
      protected void DataPortal_Fetch(SingleCriteria<WrkServiceEntity, Guid> criteria)
      {
         InitializeIdentityFields();
         InitializeLists();

         var db = CPUtilities.CreateDatabase();
         var sbSql = new StringBuilder();
         sbSql.Append("SELECT s.OpportunityServiceId, ");
         sbSql.Append("\t\t   s.OpportunityId, ");
         sbSql.Append("\t\t   s.FixedFee, ");
         sbSql.Append("\t\t   s.BillingRoleId, rl.Description BillingRoleDescription, ");
         sbSql.Append("\t\t   s.StandardBillingRate, ");
         sbSql.Append("\t\t   s.NegotiatedBillingRate, ");
         sbSql.Append("\t\t   s.StandardCostRate, ");
         sbSql.Append("\t\t   s.NegotiatedCostRate, ");
         sbSql.Append("\t\t   s.StartDate, ");
         sbSql.Append("\t\t   s.EndDate, ");
         sbSql.Append("\t\t   s.EstimatedTime, ");
         sbSql.Append("\t\t   s.FunctionId, f.Name FunctionName, f.Description FunctionDescription, ");
         sbSql.Append("\t\t   s.ResourceId, r.Name ResourceName, r.AlternateName ResourceAltName, ");
         sbSql.Append("\t\t   s.COST, ");
         sbSql.Append("\t\t   s.ServiceTotal, ");
         sbSql.Append("\t\t   s.Capital, ");
         sbSql.Append("\t\t   s.ResourceCostRate, ");
         sbSql.Append("\t\t   s.RoleCostRate, ");
         sbSql.Append("\t\t   s.BillingOfficeId, bo.Description BillingOfficeDescription, ");
         sbSql.Append("\t\t   s.BOBillRate, ");
         sbSql.Append("\t\t   s.BORoleCostRate, ");
         sbSql.Append("\t\t   s.BOResCostRate, ");
         sbSql.Append("\t\t   s.BOBillCurr, cd.Description BillingCurrency, ");
         sbSql.Append("\t\t   s.Discount, ");
         sbSql.Append("\t\t   s.ManualRecord, ");
         sbSql.Append("\t\t   s.DistributeEvenly, ");
         sbSql.Append("\t\t   s.UserAction, ");
         sbSql.Append("\t\t   s.UserResourceId, ");
         sbSql.Append("\t\t   s.RowNum, ");
         sbSql.Append("\t\t   s.FixedFeeId, ff.Description FixedFeeDescription, ");
         // Builds the fixed-fee display name in SQL from its description, date and amount joined
         // by dashes; Fetch loads it as FixedFeeId's display text.
         sbSql.Append("           ff.Description + '-' + CAST(ff.FixedFeeDate AS Varchar(11)) + '-' + CAST(ff.FixedFeeAmount AS VarChar(100)) AS FixedFeeName, ");
         sbSql.Append("\t\t   s.Comments, ");
         sbSql.Append("\t\t   s.DailyAllocationChanged, ");
         sbSql.Append("\t\t   s.IsLinkedToFundingSource, ");
         sbSql.Append("           o.FPBillingOfficeId, ");
         sbSql.Append("           o.OpportunityCurrency, cd2.Description OppCurrDescription, ");
         sbSql.Append("           o.BillingType, ");
         sbSql.Append("           s.EstimatedTimeDisplay, ");
         sbSql.Append("           s.ConversionToDay, ");
         sbSql.Append("           s.WorkingDays, ");
         sbSql.Append("           s.AutoUpdateRate ");
         sbSql.Append("\tFROM   OpportunityWrkServices s WITH(NOLOCK) ");
         sbSql.Append("\tLEFT OUTER JOIN BillingRole rl WITH(NOLOCK) ON s.BillingRoleId = rl.BillingRoleId ");
         sbSql.Append("\tLEFT OUTER JOIN Resources r WITH (NOLOCK) ON s.ResourceId = r.ResourceId ");
         sbSql.Append("\tLEFT OUTER JOIN BillingOffice bo WITH (NOLOCK) ON s.BillingOfficeId = bo.BillingOfficeId ");
         sbSql.Append("\tLEFT OUTER JOIN CurrencyDescription cd WITH (NOLOCK) ON s.BOBillCurr = cd.Code ");
         sbSql.Append("\tLEFT OUTER JOIN FunctionDescription f WITH (NOLOCK) ON s.FunctionId = f.FunctionId ");
         sbSql.Append("\tLEFT OUTER JOIN OpportunityWrkFixedFees ff WITH (NOLOCK) ON s.FixedFeeId = ff.OpportunityFixedFeeId ");
         sbSql.Append("    LEFT OUTER JOIN Opportunity o WITH (NOLOCK) ON o.OpportunityId = s.OpportunityId ");
         sbSql.Append("\tLEFT OUTER JOIN CurrencyDescription cd2 WITH (NOLOCK) ON o.OpportunityCurrency = cd2.Code ");
         sbSql.Append("\tWHERE  s.OpportunityServiceId = @OpportunityServiceId ");

         using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
         {
            db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, criteria.Value);
            using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
               // Only the first row is read; zero rows raise RecordNotFoundException before any of
               // the loading steps below.
               if (reader.Read())
               {
                  Fetch(reader);
               }
               else
               {
                  throw new RecordNotFoundException();
               }
            }
         }
         // Order matters here. CurrentStartDate must exist before LoadServicePastValues uses it as
         // the cut-off, and the Clone comes last so the snapshot also holds the dates and past
         // totals.
         LoadCurrentStartDate();
         LoadServicePastValues();
         BusinessRules.CheckRules();
         LoadProperty(OriginalServiceEntityProperty, Clone());
      }


      /// <summary>
      /// Copies the reader's columns into properties with LoadProperty, so no rules run and nothing
      /// is marked dirty; both Child_Fetch and DataPortal_Fetch use it. BillingAmount is derived at
      /// the end; for example 12.34567 times 3 gives 37.03701, stored as 37.0370.
      /// </summary>
      private void Fetch(CPSafeDataReader reader)
      {
         // The unit type is looked up again on every load, for whichever user is logged in at the
         // time, not stored with the row.
         LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "OPP"));
         LoadProperty(OpportunityServiceIdProperty, reader.GetGuid("OpportunityServiceId"));
         LoadProperty(OpportunityIdProperty, reader.GetGuid("OpportunityId"));
         LoadProperty(FixedFeeProperty, reader.GetBoolean("FixedFee"));
         LoadProperty(BillingRoleIdProperty, reader.GetIdentityField("BillingRoleId", "BillingRoleDescription"));
         LoadProperty(StandardBillingRateProperty, reader.GetDecimal("StandardBillingRate"));
         LoadProperty(NegotiatedBillingRateProperty, reader.GetDecimal("NegotiatedBillingRate"));
         LoadProperty(StandardCostRateProperty, reader.GetDecimal("StandardCostRate"));
         LoadProperty(NegotiatedCostRateProperty, reader.GetDecimal("NegotiatedCostRate"));
         LoadProperty(StartDateProperty, reader.GetSmartDate("StartDate"));
         LoadProperty(EndDateProperty, reader.GetSmartDate("EndDate"));
         LoadProperty(EstimatedTimeProperty, reader.GetDecimal("EstimatedTime"));
         LoadProperty(PNDHEstimatedTimeProperty, reader.GetDecimal("EstimatedTimeDisplay"));
         LoadProperty(PNDDEstimatedTimeProperty, reader.GetDecimal("EstimatedTimeDisplay"));
         LoadProperty(PNDFEstimatedTimeProperty, reader.GetDecimal("EstimatedTimeDisplay"));
         LoadProperty(FunctionIdProperty, reader.GetGuid("FunctionId"));
         LoadProperty(FunctionNameProperty, reader.GetString("FunctionName"));
         LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "ResourceName", "ResourceAltName"));
         LoadProperty(CostProperty, reader.GetDecimal("Cost"));
         LoadProperty(ServiceTotalProperty, reader.GetDecimal("ServiceTotal"));
         LoadProperty(CapitalProperty, reader.GetBoolean("Capital"));
         LoadProperty(ResourceCostRateProperty, reader.GetDecimal("ResourceCostRate"));
         LoadProperty(RoleCostRateProperty, reader.GetDecimal("RoleCostRate"));
         LoadProperty(BillingOfficeIdProperty,
                      reader.GetIdentityField("BillingOfficeId", "BillingOfficeDescription"));
         // FPBillingOfficeId and, further down, sBillingType come from the joined Opportunity row,
         // not the service row.
         LoadProperty(FPBillingOfficeIdProperty, reader.GetNullableIdentityField("FPBillingOfficeId"));
         LoadProperty(BOBillRateProperty, reader.GetDecimal("BOBillRate"));
         LoadProperty(BORoleCostRateProperty, reader.GetDecimal("BORoleCostRate"));
         LoadProperty(BOResCostRateProperty, reader.GetDecimal("BOResCostRate"));
         LoadProperty(BOBillCurrProperty,
                      reader.GetCodeField("BOBillCurr",
                          "BillingCurrency"));
         LoadProperty(DiscountProperty, reader.GetDecimal("Discount"));
         LoadProperty(ManualRecordProperty, reader.GetBoolean("ManualRecord"));
         LoadProperty(UserActionProperty, reader.GetString("UserAction"));
         LoadProperty(UserResourceIdProperty, reader.GetGuid("UserResourceId"));
         LoadProperty(RowNumProperty, reader.GetInt32("RowNum"));
         LoadProperty(FixedFeeIdProperty,
                      reader.GetNullableIdentityField("FixedFeeId", "FixedFeeName"));
         LoadProperty(CommentsProperty, reader.GetString("Comments"));
         LoadProperty(IsLinkedToFundingSourceProperty, reader.GetBoolean("IsLinkedToFundingSource"));
         LoadProperty(sBillingTypeProperty, reader.GetString("BillingType"));
         LoadProperty(ConversionToDayProperty, reader.GetDecimal("ConversionToDay"));
         LoadProperty(WorkingDaysProperty, reader.GetInt32("WorkingDays"));
         LoadProperty(AutoUpdateRateProperty, reader.GetBoolean("AutoUpdateRate"));

         // Calculte Service Billing Amount
         LoadProperty(BillingAmountProperty,
                      Math.Round(ReadProperty(NegotiatedBillingRateProperty) * ReadProperty(EstimatedTimeProperty), 4));
      }

      /// <summary>
      /// Saves a new service inside the caller's transaction in this order: shift row positions,
      /// insert the row, then either rebuild fiscal periods (FP billing office set) or create the
      /// multiple-service rows, and finally save the child lists.
      /// </summary>
      protected void Child_Insert(DbTransaction tx)
      {
         var db = CPUtilities.CreateDatabase();

         var sbSql = new StringBuilder();
         // Example: inserting at RowNum 1 moves the user's existing rows 1, 2 and 3 of the same
         // opportunity to 2, 3 and 4. Unlike the copy path, this scopes the shift directly by
         // OpportunityId.
         sbSql.Append("UPDATE OpportunityWrkServices SET RowNum = RowNum+1 ");
         sbSql.Append("WHERE OpportunityId= @OpportunityId AND UserResourceId = @UserResourceId AND RowNum >= @RowNum ");

         // Ensure before New Row Inserted already existing records
         // Are updated to reflect correct RowNum
         // Only for normal Insert
         using (var cmd = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
         {
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;
            db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
            db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
            db.AddInParameter(cmd, "@RowNum", DbType.Int32, ReadProperty(RowNumProperty));
            cmd.ExecuteNonQuery();
         }

         // The row must exist before the fiscal-period procedures run, because they are keyed by
         // this service's id.
         InsertOpportunityWrkService(tx);

         // Billing Office is required for the service fiscal periods.
         if (!ReadProperty(FPBillingOfficeIdProperty).IsEmpty)
         {
            SaveServiceFiscalPeriods(tx, true);
         }
         // This runs only when there is no FP billing office, so it never runs alongside the
         // fiscal-period save above.
         if (ReadProperty(CreateMultipleRowProperty) && ReadProperty(FPBillingOfficeIdProperty).IsEmpty)
            SaveTmpMultipleServices(tx);

         FieldManager.UpdateChildren(tx);

      }

      /// <summary>
      /// Insert Opportunity Services
      /// </summary>
      /// <param name="tx"></param>
      private void InsertOpportunityWrkService(DbTransaction tx)
      {
         // Writes every persisted column from the current property values. DistributeEvenly and
         // DailyAllocationChanged start at 0, and UserAction starts at 'I'.
         var db = CPUtilities.CreateDatabase();
         var sbSql = new StringBuilder();
         sbSql.Append("INSERT INTO  [OpportunityWrkServices] (");
         sbSql.Append("             OpportunityServiceId ");
         sbSql.Append("            ,OpportunityId ");
         sbSql.Append("            ,FixedFee ");
         sbSql.Append("            ,BillingRoleId ");
         sbSql.Append("            ,StandardBillingRate ");
         sbSql.Append("            ,NegotiatedBillingRate ");
         sbSql.Append("            ,StandardCostRate ");
         sbSql.Append("            ,NegotiatedCostRate ");
         sbSql.Append("            ,StartDate ");
         sbSql.Append("            ,EndDate ");
         sbSql.Append("            ,EstimatedTime ");
         sbSql.Append("            ,FunctionId ");
         sbSql.Append("            ,ResourceId ");
         sbSql.Append("            ,Cost ");
         sbSql.Append("            ,ServiceTotal ");
         sbSql.Append("            ,Capital ");
         sbSql.Append("            ,ResourceCostRate ");
         sbSql.Append("            ,RoleCostRate ");
         sbSql.Append("            ,BillingOfficeId ");
         sbSql.Append("            ,BOBillRate ");
         sbSql.Append("            ,BORoleCostRate ");
         sbSql.Append("            ,BOResCostRate ");
         sbSql.Append("            ,BOBillCurr ");
         sbSql.Append("            ,Discount ");
         sbSql.Append("            ,ManualRecord ");
         sbSql.Append("            ,DistributeEvenly ");
         sbSql.Append("            ,UserAction ");
         sbSql.Append("            ,UserResourceId ");
         sbSql.Append("            ,RowNum ");
         sbSql.Append("            ,FixedFeeId ");
         sbSql.Append("            ,Comments ");
         sbSql.Append("            ,DailyAllocationChanged ");
         sbSql.Append("            ,IsLinkedToFundingSource ");
         sbSql.Append("            ,ConversionToDay ");
         sbSql.Append("            ,WorkingDays ");
         sbSql.Append("            ,EstimatedTimeDisplay ");
         sbSql.Append("            ,AutoUpdateRate ");
         sbSql.Append(") VALUES (");
         sbSql.Append("             @OpportunityServiceId ");
         sbSql.Append("            ,@OpportunityId ");
         sbSql.Append("            ,@FixedFee ");
         sbSql.Append("            ,@BillingRoleId ");
         sbSql.Append("            ,@StandardBillingRate ");
         sbSql.Append("            ,@NegotiatedBillingRate ");
         sbSql.Append("            ,@StandardCostRate ");
         sbSql.Append("            ,@NegotiatedCostRate ");
         sbSql.Append("            ,@StartDate ");
         sbSql.Append("            ,@EndDate ");
         sbSql.Append("            ,@EstimatedTime ");
         sbSql.Append("            ,@FunctionId ");
         sbSql.Append("            ,@ResourceId ");
         sbSql.Append("            ,@Cost ");
         sbSql.Append("            ,@ServiceTotal ");
         sbSql.Append("            ,@Capital ");
         sbSql.Append("            ,@ResourceCostRate ");
         sbSql.Append("            ,@RoleCostRate ");
         sbSql.Append("            ,@BillingOfficeId ");
         sbSql.Append("            ,@BOBillRate ");
         sbSql.Append("            ,@BORoleCostRate ");
         sbSql.Append("            ,@BOResCostRate ");
         sbSql.Append("            ,@BOBillCurr ");
         sbSql.Append("            ,@Discount ");
         sbSql.Append("            ,@ManualRecord ");
         sbSql.Append("            ,0 ");
         sbSql.Append("            ,'I' ");
         sbSql.Append("            ,@UserResourceId ");
         sbSql.Append("            ,@RowNum ");
         sbSql.Append("            ,@FixedFeeId ");
         sbSql.Append("            ,@Comments ");
         sbSql.Append("            ,0 ");
         sbSql.Append("            ,@IsLinkedToFundingSource ");
         sbSql.Append("            ,@ConversionToDay ");
         sbSql.Append("            ,@WorkingDays ");
         sbSql.Append("            ,@EstimatedTimeDisplay ");
         sbSql.Append("            ,@AutoUpdateRate ");
         sbSql.Append(")");

         using (var cmd = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
         {
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;
            db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
            db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
            db.AddInParameter(cmd, "@FixedFee", DbType.Boolean, ReadProperty(FixedFeeProperty));
            db.AddInParameter(cmd, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
            // The standard rates, Cost and ServiceTotal are sent as DbType.Currency, which maps to
            // SQL money with four decimal places; the other amounts go as DbType.Decimal.
            db.AddInParameter(cmd, "@StandardBillingRate", DbType.Currency, ReadProperty(StandardBillingRateProperty));
            db.AddInParameter(cmd, "@NegotiatedBillingRate", DbType.Decimal, ReadProperty(NegotiatedBillingRateProperty));
            db.AddInParameter(cmd, "@StandardCostRate", DbType.Currency, ReadProperty(StandardCostRateProperty));
            db.AddInParameter(cmd, "@NegotiatedCostRate", DbType.Decimal, ReadProperty(NegotiatedCostRateProperty));
            db.AddInParameter(cmd, "@StartDate", DbType.DateTime, ReadProperty(StartDateProperty).DBValue);
            db.AddInParameter(cmd, "@EndDate", DbType.DateTime, ReadProperty(EndDateProperty).DBValue);
            db.AddInParameter(cmd, "@EstimatedTime", DbType.Decimal, ReadProperty(EstimatedTimeProperty));
            db.AddInParameter(cmd, "@FunctionId", DbType.Guid, ReadProperty(FunctionIdProperty));
            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
            db.AddInParameter(cmd, "@Cost", DbType.Currency, ReadProperty(CostProperty));
            db.AddInParameter(cmd, "@ServiceTotal", DbType.Currency, ReadProperty(ServiceTotalProperty));
            db.AddInParameter(cmd, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
            db.AddInParameter(cmd, "@ResourceCostRate", DbType.Decimal, ReadProperty(ResourceCostRateProperty));
            db.AddInParameter(cmd, "@RoleCostRate", DbType.Decimal, ReadProperty(RoleCostRateProperty));
            db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);
            db.AddInParameter(cmd, "@BOBillRate", DbType.Decimal, ReadProperty(BOBillRateProperty));
            db.AddInParameter(cmd, "@BORoleCostRate", DbType.Decimal, ReadProperty(BORoleCostRateProperty));
            db.AddInParameter(cmd, "@BOResCostRate", DbType.Decimal, ReadProperty(BOResCostRateProperty));
            db.AddInParameter(cmd, "@BOBillCurr", DbType.AnsiString, ReadProperty(BOBillCurrProperty).DBValue);
            db.AddInParameter(cmd, "@Discount", DbType.Decimal, ReadProperty(DiscountProperty));
            db.AddInParameter(cmd, "@ManualRecord", DbType.Boolean, ReadProperty(ManualRecordProperty));
            db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
            db.AddInParameter(cmd, "@RowNum", DbType.Int32, ReadProperty(RowNumProperty));
            db.AddInParameter(cmd, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty).DBValue);
            db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
            db.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
            db.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
            db.AddInParameter(cmd, "@WorkingDays", DbType.Int32, ReadProperty(WorkingDaysProperty));
            db.AddInParameter(cmd, "@AutoUpdateRate", DbType.Boolean, ReadProperty(AutoUpdateRateProperty));
            // External clients always store the H value. For other clients PNDUnitType has to be
            // "H", "D" or "F": any other value adds no @EstimatedTimeDisplay parameter, and the
            // statement cannot run.
            if (ExternalClient)
            {
               db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDHEstimatedTimeProperty));
            }
            else
            {
               switch (ReadProperty(PNDUnitTypeProperty))
               {
                  case "H":
                     db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDHEstimatedTimeProperty));
                     break;
                  case "D":
                     db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDDEstimatedTimeProperty));
                     break;
                  case "F":
                     db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDFEstimatedTimeProperty));
                     break;
               }
            }
            cmd.ExecuteNonQuery();
         }
      }

      /// <summary>
      /// Copy-path overload. Opp_CopyItemsTmpFiscalPeriods copies the source service's temporary
      /// fiscal periods to the new id, with item type "S".
      /// </summary>
      private void SaveServiceFiscalPeriods(DbTransaction tx, CriteriaCopyService criteria)
      {
         var db = CPUtilities.CreateDatabase();
         // Call Copy Stored Proc.
         using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_CopyItemsTmpFiscalPeriods"))
         {
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;

            db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
            db.AddInParameter(cmd, "@SourceItemId", DbType.Guid, criteria.WrkServiceEntityId);
            db.AddInParameter(cmd, "@NewItemId", DbType.Guid, criteria.NewWrkServiceEntityId);
            db.AddInParameter(cmd, "@ItemType", DbType.String, "S");
            cmd.ExecuteNonQuery();
         }
      }

      /// <summary>
      /// Procedure will call procedure to save service fiscal peridos into temp table.
      /// </summary>
      /// <param name="tx">Transaction object.</param>
      /// <param name="newRecord">Flag if it is a new record or update.</param>
      private void SaveServiceFiscalPeriods(DbTransaction tx, bool newRecord)
      {
         // Decides which parts of the fiscal-period data are stale and asks
         // Opp_SaveTmpSrvFiscalPeriods to rebuild them. A new record or a moved date marks hours,
         // billing rate and cost rate all changed. Otherwise each flag follows its own comparison
         // with OriginalServiceEntity, which must be present when newRecord is false.
         bool hoursChanged = false;
         bool billingRateChanged = false;
         bool costRateChanged = false;
         bool resourceIdChanges = false;
         if (newRecord)
         {
            hoursChanged = true;
            billingRateChanged = true;
            costRateChanged = true;
         }
         else if (StartDate != OriginalServiceEntity.StartDate || EndDate != OriginalServiceEntity.EndDate)
         {
            // in case if they present date range needs to be recalculated and refreshed.
            hoursChanged = true;
            billingRateChanged = true;
            costRateChanged = true;
         }
         else
         {
            // Hours are stale only when the stored estimate differs from the snapshot.
            if (EstimatedTime != OriginalServiceEntity.EstimatedTime)
            {
               hoursChanged = true;
            }

            // A resource change is tracked on its own because it can trigger
            // RecalculateEstimatedTime even when no flag sent to the procedure is set.
            if (ResourceId.Id != OriginalServiceEntity.ResourceId.Id)
            {
               resourceIdChanges = true;
            }

            // With ResetRate, swapping role, resource or currency invalidates both rates; without
            // it, only a changed negotiated rate counts. Example: ResetRate true and a new
            // BillingRoleId sets both rate flags, even when the negotiated rates equal the
            // snapshot.
            if (ResetRate &&
                     (BillingRoleId.Id != OriginalServiceEntity.BillingRoleId.Id ||
                     ResourceId.Id != OriginalServiceEntity.ResourceId.Id ||
                     BOBillCurr.Id != OriginalServiceEntity.BOBillCurr.Id))
            {
               billingRateChanged = true;
               costRateChanged = true;
            }
            else
            {
               if (NegotiatedBillingRate != OriginalServiceEntity.NegotiatedBillingRate)
               {
                  billingRateChanged = true;
               }

               if (NegotiatedCostRate != OriginalServiceEntity.NegotiatedCostRate)
               {
                  costRateChanged = true;
               }
            }

         }
         // A resource swap with unchanged hours recalculates estimated time first, provided past
         // periods may be edited or the service starts on or after CurrentStartDate. Example:
         // ResetRate false, same rates, a new resource and a start after the cut-off gives a
         // recalculation but no call to the fiscal-period procedure.
         if (!hoursChanged && resourceIdChanges)
         {
            if (EditPastFiscal || (!EditPastFiscal && StartDate >= CurrentStartDate))
            {
               RecalculateEstimatedTime(tx);
            }
         }

         // Each of the three flags is passed to the procedure separately, along with the
         // opportunity-level values and ExternalClient.
         if (hoursChanged || billingRateChanged || costRateChanged)
         {
            var db = CPUtilities.CreateDatabase();
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_SaveTmpSrvFiscalPeriods"))
            {
               cmd.Connection = tx.Connection;
               cmd.Transaction = tx;
               db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
               db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
               db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty).DBValue);
               // @ResourceId receives UserResourceId here, not ResourceId.
               db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
               db.AddInParameter(cmd, "@bAddPastFP", DbType.Int32, ReadProperty(EditPastFiscalProperty));
               db.AddInParameter(cmd, "@RateToUse", DbType.Boolean, ReadProperty(RateToUseProperty));
               db.AddInParameter(cmd, "@HoursChanged", DbType.Boolean, hoursChanged);
               db.AddInParameter(cmd, "@BillingRateChanged", DbType.Boolean, billingRateChanged);
               db.AddInParameter(cmd, "@CostRateChanged", DbType.Boolean, costRateChanged);
               db.AddInParameter(cmd, "@sBillingType", DbType.String, ReadProperty(sBillingTypeProperty));
               db.AddInParameter(cmd, "@OppCostCenterId", DbType.Guid, ReadProperty(OppCostCenterIdProperty).DBValue);
               db.AddInParameter(cmd, "@sOppBillingOfficeId", DbType.Guid, ReadProperty(OpportunityBillingOfficeIdProperty).DBValue);
               db.AddInParameter(cmd, "@sOppCur", DbType.String, ReadProperty(OpportunityCurrencyProperty).DBValue);
               db.AddInParameter(cmd, "@bExternal", DbType.Boolean, ExternalClient);

               cmd.ExecuteNonQuery();
            }
         }
         else
         {
            // When neither hours nor rates changed, an update that adds or removes a fixed fee
            // still adjusts the opportunity's service amounts. A new record never reaches this
            // step.
            if (!newRecord)
            {
               // Only the switch between empty and filled counts here. Replacing one fixed-fee id
               // with another leaves both sides non-empty, so no adjustment is made.
               if ((FixedFeeId.IsEmpty != OriginalServiceEntity.FixedFeeId.IsEmpty))
               {
                  UpdateOpportuntyFiscalPeriodsSrvAmount(tx);
               }
            }
         }

      }

      /// <summary>
      /// Calls Opp_RecalculateEstimatedTime with the workgroup, billing type and unit type. Only
      /// SaveServiceFiscalPeriods calls it, and only inside the save transaction.
      /// </summary>
      private void RecalculateEstimatedTime(DbTransaction tx)
      {
         var db = CPUtilities.CreateDatabase();
         using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_RecalculateEstimatedTime"))
         {
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;

            db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
            db.AddInParameter(cmd, "@StaffingWorkgroupId", DbType.Guid, ReadProperty(StaffingWorkgroupIdProperty));
            db.AddInParameter(cmd, "@BillingType", DbType.String, ReadProperty(sBillingTypeProperty));
            db.AddInParameter(cmd, "@UnitUsed", DbType.String, ReadProperty(PNDUnitTypeProperty));
            cmd.ExecuteNonQuery();
         }
      }

      /// <summary>
      /// Root-level insert. It opens its own SQL connection and transaction around Child_Insert,
      /// commits on success, and rolls back and rethrows on any exception. The connection is cast
      /// to SqlConnection, so the configured database must be SQL Server.
      /// </summary>
      protected override void DataPortal_Insert()
      {
         var db = CPUtilities.CreateDatabase();

         using (var sqlConnection = (SqlConnection)db.CreateConnection())
         {
            sqlConnection.Open();
            var trAction = sqlConnection.BeginTransaction();
            try
            {
               Child_Insert(trAction);
               trAction.Commit();
            }
            catch (System.Exception)
            {
               trAction.Rollback();
               throw;
            }
            sqlConnection.Close();
         }
      }

      /// <summary>
      /// For each fiscal period of the opportunity that this service has a row for, adds or
      /// subtracts the service's billing amount in that period to or from the opportunity's
      /// SrvAmount.
      /// </summary>
      private void UpdateOpportuntyFiscalPeriodsSrvAmount(DbTransaction tx)
      {
         var db = CPUtilities.CreateDatabase();
         const string SQL = "UPDATE OpportunityWrkFiscalPeriods SET SrvAmount = O.SrvAmount + SFP.BillingAmount * @Tmp " +
                            "    FROM OpportunityWrkFiscalPeriods O " +
                            "    INNER JOIN OpportunityWrkSrvFiscalPeriods SFP WITH (NOLOCK) " +
                            "        ON O.FiscalPeriodId = SFP.FiscalPeriodId " +
                            "        AND O.OpportunityId = @OpportunityId AND SFP.OpportunityServiceId = @OpportunityServiceId";

         using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, SQL))
         {
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;
            // @Tmp is -1 when FixedFee is true and +1 otherwise. For example, a period billing of
            // 500 against an SrvAmount of 2000 gives 1500 or 2500.
            db.AddInParameter(cmd, "@Tmp", DbType.Int32, ReadProperty(FixedFeeProperty) ? -1 : 1);
            db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
            db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
            cmd.ExecuteNonQuery();
         }
      }

      /// <summary>
      /// Runs Opp_SaveTmpMultipleServices with this service as the parent, passing the
      /// opportunity-level values, workgroup, unit type and ExternalClient.
      /// </summary>
      private void SaveTmpMultipleServices(DbTransaction tx)
      {
         var db = CPUtilities.CreateDatabase();
         using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_SaveTmpMultipleServices"))
         {
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;

            db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
            db.AddInParameter(cmd, "@ParentServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
            db.AddInParameter(cmd, "@UserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            db.AddInParameter(cmd, "@sBillingType", DbType.String, ReadProperty(sBillingTypeProperty));
            db.AddInParameter(cmd, "@OppCostCenterId", DbType.Guid, ReadProperty(OppCostCenterIdProperty).DBValue);
            db.AddInParameter(cmd, "@sOppBillingOfficeId", DbType.Guid, ReadProperty(OpportunityBillingOfficeIdProperty).DBValue);
            db.AddInParameter(cmd, "@sOppCur", DbType.String, ReadProperty(OpportunityCurrencyProperty).DBValue);
            db.AddInParameter(cmd, "@StaffingWorkgroupId", DbType.Guid, ReadProperty(StaffingWorkgroupIdProperty));
            db.AddInParameter(cmd, "@UnitUsed", DbType.String, ReadProperty(PNDUnitTypeProperty));
            db.AddInParameter(cmd, "@bExternal", DbType.Boolean, ExternalClient);
            // The two output parameters are declared with size 10 and can only be read once
            // ExecuteNonQuery has returned.
            db.AddOutParameter(cmd, "@LastRowPos", DbType.Int32, 10);
            db.AddOutParameter(cmd, "@ZeroWorkingDaysGap", DbType.Int32, 10);

            cmd.ExecuteNonQuery();
            // These setters use LoadProperty, so storing the results marks nothing dirty and runs
            // no rules.
            LastRowPos = Convert.ToInt32(db.GetParameterValue(cmd, "LastRowPos"));
            ZeroWorkingDaysGap = Convert.ToInt32(db.GetParameterValue(cmd, "ZeroWorkingDaysGap"));
         }
      }

      /// <summary>
      /// Saves an existing service inside the caller's transaction. The UPDATE matches on both
      /// service id and UserResourceId, and the steps after it run however many rows it changed.
      /// </summary>
      protected void Child_Update(DbTransaction tx)
      {
         var db = CPUtilities.CreateDatabase();
         var sbSql = new StringBuilder();

         sbSql.Append("UPDATE  [OpportunityWrkServices] ");
         sbSql.Append("SET     OpportunityId = @OpportunityId ");
         sbSql.Append("       ,FixedFee = @FixedFee ");
         sbSql.Append("       ,BillingRoleId = @BillingRoleId ");
         sbSql.Append("       ,StandardBillingRate = @StandardBillingRate ");
         sbSql.Append("       ,NegotiatedBillingRate = @NegotiatedBillingRate ");
         sbSql.Append("       ,StandardCostRate = @StandardCostRate ");
         sbSql.Append("       ,NegotiatedCostRate = @NegotiatedCostRate ");
         sbSql.Append("       ,StartDate = @StartDate ");
         sbSql.Append("       ,EndDate = @EndDate ");
         sbSql.Append("       ,EstimatedTime = @EstimatedTime ");
         sbSql.Append("       ,FunctionId = @FunctionId ");
         sbSql.Append("       ,ResourceId = @ResourceId ");
         sbSql.Append("       ,Cost = @Cost ");
         sbSql.Append("       ,ServiceTotal = @ServiceTotal ");
         sbSql.Append("       ,Capital = @Capital ");
         sbSql.Append("       ,ResourceCostRate = @ResourceCostRate ");
         sbSql.Append("       ,RoleCostRate = @RoleCostRate ");
         sbSql.Append("       ,BillingOfficeId = @BillingOfficeId ");
         sbSql.Append("       ,BOBillRate = @BOBillRate ");
         sbSql.Append("       ,BORoleCostRate = @BORoleCostRate ");
         sbSql.Append("       ,BOResCostRate = @BOResCostRate ");
         sbSql.Append("       ,BOBillCurr = @BOBillCurr ");
         sbSql.Append("       ,Discount = @Discount ");
         sbSql.Append("       ,ManualRecord = @ManualRecord ");
         // Every update resets DistributeEvenly and DailyAllocationChanged to 0.
         sbSql.Append("       ,DistributeEvenly = 0 ");
         sbSql.Append("       ,UserAction = @UserAction ");
         sbSql.Append("       ,RowNum = @RowNum ");
         sbSql.Append("       ,FixedFeeId = @FixedFeeId ");
         sbSql.Append("       ,Comments = @Comments ");
         sbSql.Append("       ,DailyAllocationChanged = 0 ");
         sbSql.Append("       ,IsLinkedToFundingSource = @IsLinkedToFundingSource ");
         sbSql.Append("       ,ConversionToDay = @ConversionToDay ");
         sbSql.Append("       ,WorkingDays = @WorkingDays ");
         sbSql.Append("       ,EstimatedTimeDisplay = @EstimatedTimeDisplay ");
         sbSql.Append("       ,AutoUpdateRate = @AutoUpdateRate ");
         sbSql.Append("WHERE   OpportunityServiceId = @OpportunityServiceId ");
         sbSql.Append("AND     UserResourceId = @UserResourceId ");

         using (var cmd = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
         {
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;
            // UserAction keeps its stored value unless it is null or empty, in which case "U" is
            // written.
            var updDb = ReadProperty(UserActionProperty);
            var sDB = updDb;
            sDB = string.IsNullOrEmpty(updDb) ? "U" : sDB;
            db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
            db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
            db.AddInParameter(cmd, "@FixedFee", DbType.Boolean, ReadProperty(FixedFeeProperty));
            db.AddInParameter(cmd, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
            db.AddInParameter(cmd, "@StandardBillingRate", DbType.Currency, ReadProperty(StandardBillingRateProperty));
            db.AddInParameter(cmd, "@NegotiatedBillingRate", DbType.Decimal, ReadProperty(NegotiatedBillingRateProperty));
            db.AddInParameter(cmd, "@StandardCostRate", DbType.Currency, ReadProperty(StandardCostRateProperty));
            db.AddInParameter(cmd, "@NegotiatedCostRate", DbType.Decimal, ReadProperty(NegotiatedCostRateProperty));
            db.AddInParameter(cmd, "@StartDate", DbType.DateTime, ReadProperty(StartDateProperty).DBValue);
            db.AddInParameter(cmd, "@EndDate", DbType.DateTime, ReadProperty(EndDateProperty).DBValue);
            db.AddInParameter(cmd, "@EstimatedTime", DbType.Decimal, ReadProperty(EstimatedTimeProperty));
            db.AddInParameter(cmd, "@FunctionId", DbType.Guid, ReadProperty(FunctionIdProperty));
            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
            db.AddInParameter(cmd, "@Cost", DbType.Currency, ReadProperty(CostProperty));
            db.AddInParameter(cmd, "@ServiceTotal", DbType.Currency, ReadProperty(ServiceTotalProperty));
            db.AddInParameter(cmd, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
            db.AddInParameter(cmd, "@ResourceCostRate", DbType.Decimal, ReadProperty(ResourceCostRateProperty));
            db.AddInParameter(cmd, "@RoleCostRate", DbType.Decimal, ReadProperty(RoleCostRateProperty));
            db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);
            db.AddInParameter(cmd, "@BOBillRate", DbType.Decimal, ReadProperty(BOBillRateProperty));
            db.AddInParameter(cmd, "@BORoleCostRate", DbType.Decimal, ReadProperty(BORoleCostRateProperty));
            db.AddInParameter(cmd, "@BOResCostRate", DbType.Decimal, ReadProperty(BOResCostRateProperty));
            db.AddInParameter(cmd, "@BOBillCurr", DbType.AnsiString, ReadProperty(BOBillCurrProperty).DBValue);
            db.AddInParameter(cmd, "@Discount", DbType.Decimal, ReadProperty(DiscountProperty));
            db.AddInParameter(cmd, "@ManualRecord", DbType.Boolean, ReadProperty(ManualRecordProperty));
            db.AddInParameter(cmd, "@UserAction", DbType.AnsiString, sDB);
            db.AddInParameter(cmd, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
            db.AddInParameter(cmd, "@RowNum", DbType.Int32, ReadProperty(RowNumProperty));
            db.AddInParameter(cmd, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty).DBValue);
            db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
            db.AddInParameter(cmd, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
            db.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
            db.AddInParameter(cmd, "@WorkingDays", DbType.Int32, ReadProperty(WorkingDaysProperty));
            db.AddInParameter(cmd, "@AutoUpdateRate", DbType.Boolean, ReadProperty(AutoUpdateRateProperty));
            // Same display-time selection as the insert path, with the same requirement on
            // PNDUnitType.
            if (ExternalClient)
            {
               db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDHEstimatedTimeProperty));
            }
            else
            {
               switch (ReadProperty(PNDUnitTypeProperty))
               {
                  case "H":
                     db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDHEstimatedTimeProperty));
                     break;
                  case "D":
                     db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDDEstimatedTimeProperty));
                     break;
                  case "F":
                     db.AddInParameter(cmd, "@EstimatedTimeDisplay", DbType.Decimal, ReadProperty(PNDFEstimatedTimeProperty));
                     break;
               }
            }

            cmd.ExecuteNonQuery();
         }

         // Billing Office is required for the service fiscal periods.
         if (!ReadProperty(FPBillingOfficeIdProperty).IsEmpty)
         {
            // Passing false makes SaveServiceFiscalPeriods compare with OriginalServiceEntity
            // instead of treating everything as changed.
            SaveServiceFiscalPeriods(tx, false);
         }
         // The same either-or choice as in Child_Insert: the multiple-service step runs only
         // without an FP billing office.
         if (ReadProperty(CreateMultipleRowProperty) && ReadProperty(FPBillingOfficeIdProperty).IsEmpty)
            SaveTmpMultipleServices(tx);


         // Child lists are saved last, after the fiscal-period procedures have run in the same
         // transaction.
         FieldManager.UpdateChildren(tx);
      }

      /// <summary>
      /// Root-level update: opens its own connection and transaction around Child_Update, commits
      /// on success, and rolls back and rethrows on failure.
      /// </summary>
      protected override void DataPortal_Update()
      {
         var db = CPUtilities.CreateDatabase();

         using (var sqlConnection = (SqlConnection)db.CreateConnection())
         {
            sqlConnection.Open();
            var trAction = sqlConnection.BeginTransaction();
            try
            {
               Child_Update(trAction);
               trAction.Commit();
            }
            catch (System.Exception)
            {
               trAction.Rollback();
               throw;
            }
            sqlConnection.Close();
         }
      }

      /// <summary>
      /// Removes the service's temporary data through Opp_DeleteTmpServicesTables, keyed by
      /// opportunity, service and UserResourceId; it reads no other property.
      /// </summary>
      protected void Child_DeleteSelf(DbTransaction tx)
      {
         var db = CPUtilities.CreateDatabase();

         using (var cmd = CPUtilities.GetStoredProcCommand(db, "Opp_DeleteTmpServicesTables"))
         {
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;
            db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
            db.AddInParameter(cmd, "@OpportunityServiceId", DbType.Guid, ReadProperty(OpportunityServiceIdProperty));
            db.AddInParameter(cmd, "@UserId", DbType.Guid, ReadProperty(UserResourceIdProperty));
            cmd.ExecuteNonQuery();
         }
      }
      /// <summary>
      /// Root-level delete: opens its own transaction around Child_DeleteSelf and rolls back on any
      /// exception before rethrowing it.
      /// </summary>
      protected override void DataPortal_DeleteSelf()
      {
         var db = CPUtilities.CreateDatabase();

         using (var sqlConnection = (SqlConnection)db.CreateConnection())
         {
            sqlConnection.Open();
            var trAction = sqlConnection.BeginTransaction();
            try
            {
               Child_DeleteSelf(trAction);
               trAction.Commit();
            }
            catch (System.Exception)
            {
               trAction.Rollback();
               throw;
            }
            sqlConnection.Close();
         }
      }


      /// <summary>
      /// Loads only the three keys that Child_DeleteSelf reads and then runs the delete directly,
      /// so the service is never fetched.
      /// </summary>
      protected void DataPortal_Delete(CriteriaDeleteService criteria)
      {
         LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
         LoadProperty(OpportunityServiceIdProperty, criteria.ServiceEntityId);
         LoadProperty(UserResourceIdProperty, criteria.UserId);

         DataPortal_DeleteSelf();

      }

      #endregion
      /// <summary>
      /// Records which edits make the fiscal-date rules relevant. Only changes made through
      /// SetProperty reach this method; LoadProperty calls during fetch or save do not. The case
      /// labels are property names as strings, so renaming a property without updating its label
      /// drops it from tracking.
      /// </summary>
      protected override void PropertyHasChanged(IPropertyInfo property)
      {
         // The base call does the framework's own change handling before the extra flag setting
         // and rule checks below.
         base.PropertyHasChanged(property);
         switch (property.Name)
         {
            case "ResourceId":
            case "BillingOfficeId":
            case "BillingRoleId":
            case "BOBillCurr":
            case "FixedFee":
            case "EstimatedTime":
            case "PNDHEstimatedTime":
            case "PNDDEstimatedTime":
            case "PNDFEstimatedTime":
            case "NegotiatedBillingRate":
            case "NegotiatedCostRate":
            case "PastHours":
            case "PastBillingAmount":
            case "PastCostAmount":
               changeRule_Changed = true;
               break;
            // A date change also re-runs the rules bound to that date, which include both
            // date-range rules, now that the flag is set.
            case "StartDate":
               changeRule_Changed = true;
               BusinessRules.CheckRules(StartDateProperty);
               break;
            case "EndDate":
               changeRule_Changed = true;
               BusinessRules.CheckRules(EndDateProperty);
               break;
            // A billing-type change re-runs only the rules on sBillingType and does not set the
            // flag.
            case "sBillingType":
               BusinessRules.CheckRules(sBillingTypeProperty);
               break;
            // Re-checks the sBillingType rules so the fixed-fee rule registered on that property
            // also sees the new FixedFeeId.
            case "FixedFeeId":
               BusinessRules.CheckRules(sBillingTypeProperty);
               changeRule_Changed = true;
               break;
         }
      }
      #region Criteria classes
      /// <summary>
      /// Criteria for NewWrkService: the opportunity, and the id the new service will use as its
      /// key.
      /// </summary>
      [Serializable]
      protected internal class CriteriaCreateServiceEntity : CPCriteriaBase<CriteriaCreateServiceEntity>
      {

         public static readonly PropertyInfo<Guid> OpportunityIdProperty =
               RegisterProperty<Guid>(c => c.OpportunityId);
         internal Guid OpportunityId
         {
            get { return (ReadProperty(OpportunityIdProperty)); }
            set { LoadProperty(OpportunityIdProperty, value); }
         }
         public static readonly PropertyInfo<Guid> ServiceIdProperty =
               RegisterProperty<Guid>(c => c.ServiceId);
         internal Guid ServiceId
         {
            get { return (ReadProperty(ServiceIdProperty)); }
            set { LoadProperty(ServiceIdProperty, value); }
         }
         internal CriteriaCreateServiceEntity()
            : base()
         {
         }

         internal CriteriaCreateServiceEntity(Guid opportunityId, Guid serviceId)
            : this()
         {
            OpportunityId = opportunityId;
            ServiceId = serviceId;
         }
      }
      #endregion

      /// <summary>
      /// Criteria for DeleteWrkService, carrying the three keys Child_DeleteSelf needs.
      /// </summary>
      [Serializable]
      protected internal class CriteriaDeleteService : CPCriteriaBase<CriteriaDeleteService>
      {
         public static readonly PropertyInfo<Guid> OpportunityIdProperty =
               RegisterProperty<Guid>(c => c.OpportunityId);
         internal Guid OpportunityId
         {
            get { return (ReadProperty(OpportunityIdProperty)); }
            set { LoadProperty(OpportunityIdProperty, value); }
         }

         public static readonly PropertyInfo<Guid> ServiceEntityIdProperty =
               RegisterProperty<Guid>(c => c.ServiceEntityId);
         internal Guid ServiceEntityId
         {
            get { return (ReadProperty(ServiceEntityIdProperty)); }
            set { LoadProperty(ServiceEntityIdProperty, value); }
         }

         public static readonly PropertyInfo<Guid> UserIdProperty =
               RegisterProperty<Guid>(c => c.UserId);
         internal Guid UserId
         {
            get { return (ReadProperty(UserIdProperty)); }
            set { LoadProperty(UserIdProperty, value); }
         }

         internal CriteriaDeleteService() : base()
         {
         }

         internal CriteriaDeleteService(Guid opportunityId, Guid serviceEntityId, Guid userId) : this()
         {
            OpportunityId = opportunityId;
            ServiceEntityId = serviceEntityId;
            UserId = userId;
         }

      }

      /// <summary>
      /// Criteria for CopyWrkService. WrkServiceEntityId is the source service and
      /// NewWrkServiceEntityId the copy. An empty FPBillingOfficeId skips the fiscal-period copy,
      /// and CopyAssociation decides whether associations are copied.
      /// </summary>
      [Serializable]
      protected internal class CriteriaCopyService : CPCriteriaBase<CriteriaCopyService>
      {
         public static readonly PropertyInfo<Guid> WrkServiceEntityIdProperty =
              RegisterProperty<Guid>(c => c.WrkServiceEntityId);
         internal Guid WrkServiceEntityId
         {
            get { return (ReadProperty(WrkServiceEntityIdProperty)); }
            set { LoadProperty(WrkServiceEntityIdProperty, value); }
         }

         public static readonly PropertyInfo<Guid> OpportunityIdProperty =
              RegisterProperty<Guid>(c => c.OpportunityId);
         internal Guid OpportunityId
         {
            get { return (ReadProperty(OpportunityIdProperty)); }
            set { LoadProperty(OpportunityIdProperty, value); }
         }


         public static readonly PropertyInfo<Guid> NewWrkServiceEntityIdProperty =
              RegisterProperty<Guid>(c => c.NewWrkServiceEntityId);
         internal Guid NewWrkServiceEntityId
         {
            get { return (ReadProperty(NewWrkServiceEntityIdProperty)); }
            set { LoadProperty(NewWrkServiceEntityIdProperty, value); }
         }

         public static readonly PropertyInfo<Guid> UpdatedByProperty =
              RegisterProperty<Guid>(c => c.UpdatedBy);
         internal Guid UpdatedBy
         {
            get { return (ReadProperty(UpdatedByProperty)); }
            set { LoadProperty(UpdatedByProperty, value); }
         }

         public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty =
              RegisterProperty<Guid>(c => c.FPBillingOfficeId);
         internal Guid FPBillingOfficeId
         {
            get { return (ReadProperty(FPBillingOfficeIdProperty)); }
            set { LoadProperty(FPBillingOfficeIdProperty, value); }
         }

         public static readonly PropertyInfo<int> iRowNumProperty =
             RegisterProperty<int>(c => c.iRowNum);
         internal int iRowNum
         {
            get { return (ReadProperty(iRowNumProperty)); }
            set { LoadProperty(iRowNumProperty, value); }
         }

         public static readonly PropertyInfo<bool> CopyAssociationProperty =
             RegisterProperty<bool>(c => c.CopyAssociation);
         internal bool CopyAssociation
         {
            get { return (ReadProperty(CopyAssociationProperty)); }
            set { LoadProperty(CopyAssociationProperty, value); }
         }

         public static readonly PropertyInfo<bool> RateToUseProperty =
             RegisterProperty<bool>(c => c.RateToUse);
         internal bool RateToUse
         {
            get { return (ReadProperty(RateToUseProperty)); }
            set { LoadProperty(RateToUseProperty, value); }
         }

         public static readonly PropertyInfo<string> sBillingTypeProperty =
             RegisterProperty<string>(c => c.sBillingType);
         internal string sBillingType
         {
            get { return (ReadProperty(sBillingTypeProperty)); }
            set { LoadProperty(sBillingTypeProperty, value); }
         }

         public static readonly PropertyInfo<Guid> OppCostCenterIdProperty =
              RegisterProperty<Guid>(c => c.OppCostCenterId);
         internal Guid OppCostCenterId
         {
            get { return (ReadProperty(OppCostCenterIdProperty)); }
            set { LoadProperty(OppCostCenterIdProperty, value); }
         }

         public static readonly PropertyInfo<Guid?> OppBillingOfficeIdProperty =
              RegisterProperty<Guid?>(c => c.OppBillingOfficeId);
         internal Guid? OppBillingOfficeId
         {
            get { return (ReadProperty(OppBillingOfficeIdProperty)); }
            set { LoadProperty(OppBillingOfficeIdProperty, value); }
         }

         public static readonly PropertyInfo<string> OpportunityCurrencyProperty =
              RegisterProperty<string>(c => c.OpportunityCurrency);
         internal string OpportunityCurrency
         {
            get { return (ReadProperty(OpportunityCurrencyProperty)); }
            set { LoadProperty(OpportunityCurrencyProperty, value); }
         }

         
         internal CriteriaCopyService() : base()
         {
         }

         /// <summary>
         /// Arguments map by position: serviceEntityId is the source and newserviceEntityId the new
         /// row, in the order CopyWrkService passes them.
         /// </summary>
         internal CriteriaCopyService(Guid opportunityId, Guid serviceEntityId, Guid updatedBy, Guid newserviceEntityId, int irowNum, Guid fpBillingOfficeId, bool copyAssociation, bool rateToUse, string billingType, Guid oppCostCenterId, Guid? oppBillingOfficeId, string opportunityCurrency) : this()
         {
            OpportunityId = opportunityId;
            WrkServiceEntityId = serviceEntityId;
            UpdatedBy = updatedBy;
            NewWrkServiceEntityId = newserviceEntityId;
            iRowNum = irowNum;
            FPBillingOfficeId = fpBillingOfficeId;
            CopyAssociation = copyAssociation;
            RateToUse = rateToUse;
            sBillingType = billingType;
            OppCostCenterId = oppCostCenterId;
            OppBillingOfficeId = oppBillingOfficeId;
            OpportunityCurrency = opportunityCurrency;
         }
      }
   }

}
