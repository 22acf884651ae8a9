/*
 * Holds one fiscal-period row of a budget service's working data: hours, billing and cost amounts,
 * rates, and the unit-conversion values that go with them. It is a CSLA child object: a parent
 * collection gets it through GetItem from a CPSafeDataReader (Child_Fetch) or creates it from a
 * ServiceEntity (Child_Create), and the data portal later calls Child_Insert, Child_Update or
 * Child_DeleteSelf inside the parent's DbTransaction. Each SQL statement is built as text, run
 * through ParseQueryForTempDb with the logged-in user's id and the BudgetId, and bound to the
 * caller's connection and transaction. Validation rules are built once per type from page content
 * loaded by BusinessRulesLoaderCommand, and they run whenever a row is created or fetched.
 */
using System;
using System.Data.Common;
using System.Linq.Expressions;
using System.Text;
using System.Data;
using Csla;
using Csla.Core;
using Csla.Rules;
using Csla.Serialization;
using Csla.Data;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.DbCache;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Enumerations;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// CPBusinessBase class for editing ServiceFiscalPeriod from the BudgetWrkSrvFiscalPeriods  table.
    /// </summary>
    [Serializable()]
    public class ServiceFiscalPeriodEntity : CPBusinessBase<ServiceFiscalPeriodEntity>, IPNDMetadata
    {
        /// <summary>
        /// Not stored in the table: both Child_Create and Fetch fill it from the logged-in user's
        /// budget unit type. None of the SQL statements reads or writes it.
        /// </summary>
        public static readonly PropertyInfo<string> PNDUnitTypeProperty = RegisterProperty<string>(p => p.PNDUnitType);
        /// <summary>
        /// Maintains metadata about <see cref = "PNDUnitType"/> property.
        /// </summary>
        public string PNDUnitType
        {
            get { return GetProperty(PNDUnitTypeProperty); }
            set { SetProperty(PNDUnitTypeProperty, value); }
        }
        /// <summary>
        /// Written only by Child_Insert. Update and delete also pass it to ParseQueryForTempDb when
        /// they build their SQL text.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(p => p.BudgetId);
        /// <summary>
        /// Maintains metadata about <see cref = "BudgetId"/> property.
        /// </summary>
        public System.Guid BudgetId
        {
            get { return GetProperty(BudgetIdProperty); }
            set { SetProperty(BudgetIdProperty, value); }
        }
        public static readonly PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(p => p.RevisionId);
        /// <summary>
        /// Maintains metadata about <see cref = "RevisionId"/> property.
        /// </summary>
        public System.Guid RevisionId
        {
            get { return GetProperty(RevisionIdProperty); }
            set { SetProperty(RevisionIdProperty, value); }
        }
        public static readonly PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>(p => p.ProjectId);
        /// <summary>
        /// Maintains metadata about <see cref = "ProjectId"/> property.
        /// </summary>
        public System.Guid ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }
        public static readonly PropertyInfo<System.Guid> BudgetServiceIdProperty = RegisterProperty<System.Guid>(p => p.BudgetServiceId);
        /// <summary>
        /// Maintains metadata about <see cref = "BudgetServiceId"/> property.
        /// </summary>
        public System.Guid BudgetServiceId
        {
            get { return GetProperty(BudgetServiceIdProperty); }
            set { SetProperty(BudgetServiceIdProperty, value); }
        }
        public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(p => p.FPBillingOfficeId);
        /// <summary>
        /// Maintains metadata about <see cref = "FPBillingOfficeId"/> property.
        /// </summary>
        public System.Guid FPBillingOfficeId
        {
            get { return GetProperty(FPBillingOfficeIdProperty); }
            set { SetProperty(FPBillingOfficeIdProperty, value); }
        }
        public static readonly PropertyInfo<System.Guid> FiscalYearIdProperty = RegisterProperty<System.Guid>(p => p.FiscalYearId);
        /// <summary>
        /// Maintains metadata about <see cref = "FiscalYearId"/> property.
        /// </summary>
        public System.Guid FiscalYearId
        {
            get { return GetProperty(FiscalYearIdProperty); }
            set { SetProperty(FiscalYearIdProperty, value); }
        }
        /// <summary>
        /// Together with BudgetServiceId, this is the key that Child_Update and Child_DeleteSelf
        /// match on, so that pair should be unique per row. Fetch fills it from the reader column
        /// "Period", while the insert writes the column FiscalPeriodId.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> FiscalPeriodIdProperty = RegisterProperty<System.Guid>(p => p.FiscalPeriodId);
        /// <summary>
        /// Maintains metadata about <see cref = "FiscalPeriodId"/> property.
        /// </summary>
        public System.Guid FiscalPeriodId
        {
            get { return GetProperty(FiscalPeriodIdProperty); }
            set { SetProperty(FiscalPeriodIdProperty, value); }
        }
        /// <summary>
        /// Range-checked by a ValidateDecimalValueRule registered in AddRules. Because the setter
        /// goes through SetProperty, changing it marks the object dirty and reruns that rule.
        /// </summary>
        public static readonly PropertyInfo<decimal> HoursProperty = RegisterProperty<decimal>(p => p.Hours);
        /// <summary>
        /// Maintains metadata about <see cref = "Hours"/> property.
        /// </summary>
        public decimal Hours
        {
            get { return GetProperty(HoursProperty); }
            set { SetProperty(HoursProperty, value); }
        }
        public static readonly PropertyInfo<decimal> PNDHHoursProperty = RegisterProperty<decimal>(p => p.PNDHHours);
        /// <summary>
        /// Maintains metadata about <see cref = "PNDHHours"/> property.
        /// </summary>
        public decimal PNDHHours
        {
            get { return GetProperty(PNDHHoursProperty); }
            set { SetProperty(PNDHHoursProperty, value); }
        }
        public static readonly PropertyInfo<decimal> PNDDHoursProperty = RegisterProperty<decimal>(p => p.PNDDHours);
        /// <summary>
        /// Maintains metadata about <see cref = "PNDDHours"/> property.
        /// </summary>
        public decimal PNDDHours
        {
            get { return GetProperty(PNDDHoursProperty); }
            set { SetProperty(PNDDHoursProperty, value); }
        }
        public static readonly PropertyInfo<decimal> PNDFHoursProperty = RegisterProperty<decimal>(p => p.PNDFHours);
        /// <summary>
        /// Maintains metadata about <see cref = "PNDFHours"/> property.
        /// </summary>
        public decimal PNDFHours
        {
            get { return GetProperty(PNDFHoursProperty); }
            set { SetProperty(PNDFHoursProperty, value); }
        }
        /// <summary>
        /// BillingAmount and CostAmount each get their own ValidateDecimalValueRule with the same
        /// bounds. The rule's caption comes from VPText79881 or VPText79880.
        /// </summary>
        public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(p => p.BillingAmount);
        /// <summary>
        /// Maintains metadata about <see cref = "BillingAmount"/> property.
        /// </summary>
        public decimal BillingAmount
        {
            get { return GetProperty(BillingAmountProperty); }
            set { SetProperty(BillingAmountProperty, value); }
        }
        public static readonly PropertyInfo<decimal> CostAmountProperty = RegisterProperty<decimal>(p => p.CostAmount);
        /// <summary>
        /// Maintains metadata about <see cref = "CostAmount"/> property.
        /// </summary>
        public decimal CostAmount
        {
            get { return GetProperty(CostAmountProperty); }
            set { SetProperty(CostAmountProperty, value); }
        }
        /// <summary>
        /// Checked by ValidateNumberRule, which accepts values from 0 up to its fixed upper bound,
        /// both ends included.
        /// </summary>
        public static readonly PropertyInfo<decimal> BillingRateProperty = RegisterProperty<decimal>(p => p.BillingRate);
        /// <summary>
        /// Maintains metadata about <see cref = "BillingRate"/> property.
        /// </summary>
        public decimal BillingRate
        {
            get { return GetProperty(BillingRateProperty); }
            set { SetProperty(BillingRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> CostRateProperty = RegisterProperty<decimal>(p => p.CostRate);
        /// <summary>
        /// Maintains metadata about <see cref = "CostRate"/> property.
        /// </summary>
        public decimal CostRate
        {
            get { return GetProperty(CostRateProperty); }
            set { SetProperty(CostRateProperty, value); }
        }
        /// <summary>
        /// Loaded by Fetch and written by Child_Update, but it is not in the Child_Insert column
        /// list. A new row therefore gets whatever the table supplies for it.
        /// </summary>
        public static readonly PropertyInfo<bool> PastReplacedProperty = RegisterProperty<bool>(p => p.PastReplaced);
        /// <summary>
        /// Maintains metadata about <see cref = "PastReplaced"/> property.
        /// </summary>
        public bool PastReplaced
        {
            get { return GetProperty(PastReplacedProperty); }
            set { SetProperty(PastReplacedProperty, value); }
        }
        public static readonly PropertyInfo<decimal> HoursInDisplayUnitProperty = RegisterProperty<decimal>(p => p.HoursInDisplayUnit);
        /// <summary>
        /// Maintains metadata about <see cref = "HoursInDisplayUnit"/> property.
        /// </summary>
        public decimal HoursInDisplayUnit
        {
            get { return GetProperty(HoursInDisplayUnitProperty); }
            set { SetProperty(HoursInDisplayUnitProperty, value); }
        }
        public static readonly PropertyInfo<int> WorkingDaysProperty = RegisterProperty<int>(p => p.WorkingDays);
        /// <summary>
        /// Maintains metadata about <see cref = "WorkingDays"/> property.
        /// </summary>
        public int WorkingDays
        {
            get { return GetProperty(WorkingDaysProperty); }
            set { SetProperty(WorkingDaysProperty, value); }
        }
        public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(p => p.ConversionToDay);
        /// <summary>
        /// Maintains metadata about <see cref = "ConversionToDay"/> property.
        /// </summary>
        public decimal ConversionToDay
        {
            get { return GetProperty(ConversionToDayProperty); }
            set { SetProperty(ConversionToDayProperty, value); }
        }
        /// <summary>
        /// Filled only by Fetch. No SQL statement in this class writes it back.
        /// </summary>
        public static readonly PropertyInfo<short> TypeProperty = RegisterProperty<short>(p => p.Type);
        /// <summary>
        /// Maintains metadata about <see cref = "Type"/> property.
        /// </summary>
        public short Type
        {
            get { return GetProperty(TypeProperty); }
            set { SetProperty(TypeProperty, value); }
        }
        /// <summary>
        /// The property type is inferred from the lambda here, unlike the explicit
        /// RegisterProperty&lt;T&gt; calls above.
        /// </summary>
        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty(c => c.ExchangeRate);
        /// <summary>
        /// Maintains metadata about <see cref = "ExchangeRate"/> property.
        /// </summary>
        public decimal ExchangeRate { get { return GetProperty(ExchangeRateProperty); } set { SetProperty(ExchangeRateProperty, value); } }

        /// <summary>
        /// CSLA calls this once per type to build the shared rule set, so the result of the
        /// page-content load here fixes the rules for every instance.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Keeps any rules that CPBusinessBase registers before the type-specific ones are
            // added.
            base.AddBusinessRules();
            // Collects every page-content id whose text the rules may need, so that a single
            // loader call can fetch them all.
            MobileList<string> PageContentIds = new MobileList<string>();
            PageContentIds.Add(ValidationResultMessages.PageContentIds.VPText99999);//NET: need ids as static, as u cant refer object model from logic model. Same ids gets added in object model file
            PageContentIds.Add(ValidationResultMessages.PageContentIds.VPText99998);
            PageContentIds.Add(ValidationResultMessages.PageContentIds.VPText93683);
            
            PageContentIds.Add(ValidationResultMessages.PageContentIds.VPText79880);
            PageContentIds.Add(ValidationResultMessages.PageContentIds.VPText79881);
            PageContentIds.Add(ValidationResultMessages.PageContentIds.VPText99753); //Billing Rate
            PageContentIds.Add(ValidationResultMessages.PageContentIds.VPText99754); //Cost Rate
            PageContentIds.Add(ValidationResultMessages.PageContentIds.VPText52503); //Hours
            PageContentIds.Add(ValidationResultMessages.PageContentIds.VPText70233); //Field must be between {0} and {1}
            

            // Fetches the texts and metadata for the collected ids in one command. The second
            // argument is passed as an empty string.
            BusinessRulesLoaderCommand rules = BusinessRulesLoaderCommand.Execute(PageContentIds, "");
            // Only the page content is used to build rules.
            AddRules(rules.PageContent, rules.MetaData);
        }
        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // If the loader returned no page content, no rules from this method are registered at
            // all, including the three decimal-range rules that do not read pc.
            if (pc != null)
            {
                //Hours
                BusinessRules.AddRule(new ValidateDecimalValueRule(ServiceFiscalPeriodEntity.HoursProperty, ValidationResultMessages.PageContentIds.VPText52503, new decimal(new int[] { 9999999, 0, 0, -2147418112 }), new decimal(new int[] { 9999999, 0, 0, 131072 }), -9));
                //Cost amount
                BusinessRules.AddRule(new ValidateDecimalValueRule(ServiceFiscalPeriodEntity.CostAmountProperty, ValidationResultMessages.PageContentIds.VPText79880, new decimal(new int[] { -159383553, 46653770, 5421, -2147418112 }), new decimal(new int[] { -159383553, 46653770, 5421, 131072 }), -9));
                //Billing amount
                BusinessRules.AddRule(new ValidateDecimalValueRule(ServiceFiscalPeriodEntity.BillingAmountProperty, ValidationResultMessages.PageContentIds.VPText79881, new decimal(new int[] { -159383553, 46653770, 5421, -2147418112 }), new decimal(new int[] { -159383553, 46653770, 5421, 131072 }), -9));
                //Validate Rate Fields
                BusinessRules.AddRule(new ValidateNumberRule(ServiceFiscalPeriodEntity.BillingRateProperty, (pc.GetPageContentValue(ValidationResultMessages.PageContentIds.VPText99753)), -9));
                // The rate rules get their caption as text already resolved from pc. The decimal
                // rules above get page-content ids instead.
                BusinessRules.AddRule(new ValidateNumberRule(ServiceFiscalPeriodEntity.CostRateProperty, (pc.GetPageContentValue(ValidationResultMessages.PageContentIds.VPText99754)), -9));
            }
        }

        /// <summary>
        /// Validates the rule.
        /// </summary>
        private class ValidateNumberRule : CPBusinessRule
        {
            /// <summary>
            /// Every error this rule raises uses this page-content text. The field caption is
            /// passed in separately as a parameter.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = ValidationResultMessages.PageContentIds.VPText70233;
            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateNumberRule"/> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            /// <param name="fieldCaption">The field caption.</param>
            /// <param name="apiErrorCode">The API error code.</param>
            public ValidateNumberRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, apiErrorCode)
            { }
            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                // The rule is registered only on this type, so casting the target cannot meet
                // another entity type.
                ServiceFiscalPeriodEntity target = (ServiceFiscalPeriodEntity)context.Target;
                decimal minValue = 0;
                // The upper limit is 16 integer digits with 2 decimals. For example, 0 passes,
                // -0.01 fails, and 9999999999999999.99 passes.
                decimal dl = 9999999999999999.99m;
                // The property is chosen by comparing PrimaryProperty with CostRateProperty. Any
                // other property, including BillingRateProperty, reads BillingRate.
                decimal? value = (this.PrimaryProperty == ServiceFiscalPeriodEntity.CostRateProperty) ? target.CostRate : target.BillingRate;
                // Both limits are inclusive, so only values strictly outside [0, dl] produce an
                // error.
                if (value.HasValue && (value < minValue || value > dl))
                {
                    // Builds the message from the default page-content text, filled with the field
                    // caption and the upper bound written out with ToString.
                    string errorMsgWithFieldIdentifier = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId, FieldCaption, dl.ToString());
                    context.AddErrorResult(errorMsgWithFieldIdentifier);
                }
            }
        }

        /// <summary>
        /// Public so that the CSLA data portal can create the instance before it calls Child_Create
        /// or Child_Fetch.
        /// </summary>
        public ServiceFiscalPeriodEntity()
        {
            // Turns off CSLA's IEditableObject handling, so data-binding BeginEdit and CancelEdit
            // calls do not snapshot or roll back this child.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// The parent calls this once for each reader row. DataPortal.FetchChild creates the
        /// object, calls Child_Fetch with the same reader and marks the result as an existing,
        /// clean child.
        /// </summary>
        internal static ServiceFiscalPeriodEntity GetItem(CPSafeDataReader reader)
        {
            // Reads only the current row. Advancing the reader is left to the caller.
            return DataPortal.FetchChild<ServiceFiscalPeriodEntity>(reader);
        }
        /// <summary>
        /// Child_Create and Child_Fetch both call this hook, but it currently initialises nothing.
        /// </summary>
        protected void InitializeLists()
        {
        }

        #region Csla

        /// <summary>
        /// RunLocal makes CSLA run this creation on the calling side, without a data-portal round
        /// trip.
        /// </summary>
        [RunLocal()]
        protected void Child_Create(SingleCriteria<ServiceFiscalPeriodEntity, ServiceEntity> criteria)
        {
            // Runs before any value is loaded, so the ids loaded below are not overwritten by the
            // identity setup.
            InitializeIdentityFields();
            InitializeLists();

            // Copies the parent service's keys so that the new row will insert under that service
            // and budget. FiscalPeriodId stays at its default until a caller sets it.
            LoadProperty(BudgetServiceIdProperty, criteria.Value.BudgetServiceId);
            LoadProperty(BudgetIdProperty, criteria.Value.BudgetId);
            // Needs GlobalContext to hold the logged-in user under that key as a Guid string. A
            // missing entry fails at ToString, and a non-Guid string makes new Guid throw.
            LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(ApplicationContext.GlobalContext[ApplicationContextConstants.LoggedInUser].ToString()), PNDUnitTypeConstans.UnitType.BGT));

            // LoadProperty does not trigger rules, so they are run here once so the new object
            // starts with a correct broken-rules state.
            BusinessRules.CheckRules();
        }
        /// <summary>
        /// Same order as Child_Create: identity fields first, then the values, then one full rule
        /// check.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();

            Fetch(reader);

            // Fetched values can already be out of range, for example a negative stored rate, so
            // the rules run after loading to report them.
            BusinessRules.CheckRules();
        }
        private void Fetch(CPSafeDataReader reader)
        {
            // The unit type comes from the current user, not from the row, so one row can show
            // different units for different users.
            LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(ApplicationContext.GlobalContext[ApplicationContextConstants.LoggedInUser].ToString()), PNDUnitTypeConstans.UnitType.BGT));
            LoadProperty<Guid>(BudgetIdProperty, reader.GetGuid("BudgetId"));
            LoadProperty(BudgetServiceIdProperty, reader.GetGuid("BudgetServicesId"));
            // The reader column is named "Period", unlike the FiscalPeriodId column used in the
            // SQL below.
            LoadProperty(FiscalPeriodIdProperty, reader.GetGuid("Period"));
            LoadProperty<decimal>(HoursProperty, reader.GetDecimal("Hours"));
            LoadProperty<decimal>(HoursInDisplayUnitProperty, reader.GetDecimal("HoursInDisplayUnit"));
            LoadProperty<decimal>(BillingAmountProperty, reader.GetDecimal("BillingAmount"));
            LoadProperty<decimal>(CostAmountProperty, reader.GetDecimal("CostAmount"));
            LoadProperty<decimal>(BillingRateProperty, reader.GetDecimal("BillingRate"));
            LoadProperty<decimal>(CostRateProperty, reader.GetDecimal("CostRate"));
            LoadProperty<bool>(PastReplacedProperty, reader.GetBoolean("PastReplaced"));
            LoadProperty<decimal>(ConversionToDayProperty, reader.GetDecimal("ConversionToDay"));
            LoadProperty<int>(WorkingDaysProperty, reader.GetInt32("WorkingDays"));
            // The Type column goes through Convert.ToInt16, so any numeric column type that fits a
            // short is accepted. A DBNull value throws InvalidCastException.
            LoadProperty<short>(TypeProperty, Convert.ToInt16(reader.GetValue("Type")));
            LoadProperty<decimal>(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));
        }

        /// <summary>
        /// Called by the parent's update inside its transaction. The BudgetId loaded by
        /// Child_Create or Fetch is used both as a column value and to shape the query text.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            // The Database object is used only to create the command and add parameters. The
            // connection comes from tx.
            var database = CPUtilities.CreateDatabase();
            var sqlbuilder = new StringBuilder();

            // The statement is built as plain text with named parameters. No property value is
            // concatenated into the SQL.
            sqlbuilder.Append("INSERT INTO  [~BudgetWrkSrvFiscalPeriods] (");
            sqlbuilder.Append("             BudgetId ");
            sqlbuilder.Append("            ,BudgetServicesId ");
            sqlbuilder.Append("            ,FiscalPeriodId ");
            sqlbuilder.Append("            ,Hours ");
            sqlbuilder.Append("            ,BillingAmount ");
            sqlbuilder.Append("            ,CostAmount ");
            sqlbuilder.Append("            ,BillingRate ");
            sqlbuilder.Append("            ,CostRate ");
            sqlbuilder.Append("            ,HoursInDisplayUnit ");
            sqlbuilder.Append("            ,ConversionToDay ");
            sqlbuilder.Append("            ,WorkingDays ");
            sqlbuilder.Append("            ,ExchangeRate ");
            sqlbuilder.Append(") VALUES (");
            sqlbuilder.Append("             @BudgetId ");
            sqlbuilder.Append("            ,@BudgetServicesId ");
            sqlbuilder.Append("            ,@FiscalPeriodId ");
            sqlbuilder.Append("            ,@Hours ");
            sqlbuilder.Append("            ,@BillingAmount ");
            sqlbuilder.Append("            ,@CostAmount ");
            sqlbuilder.Append("            ,@BillingRate ");
            sqlbuilder.Append("            ,@CostRate ");
            sqlbuilder.Append("            ,@HoursInDisplayUnit ");
            sqlbuilder.Append("            ,@ConversionToDay ");
            sqlbuilder.Append("            ,@WorkingDays ");
            sqlbuilder.Append("            ,@ExchangeRate ");
            sqlbuilder.Append(")");

            // The finished text is passed through ParseQueryForTempDb with the user id and
            // BudgetId before the command is created, so the ~-prefixed table name in it is not
            // sent as written here.
            using (var cmd = CPUtilities.GetSqlStringCommand(database, sqlbuilder.ToString().ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext[ApplicationContextConstants.LoggedInUser].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                // Binding to the caller's connection and transaction makes this insert commit or
                // roll back with the parent save. SqlClient also rejects a command that has no
                // Transaction set while its connection holds an open one.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                // Parameters are matched by name, so the order here does not need to follow the
                // column list.
                database.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                database.AddInParameter(cmd, "@BudgetServicesId", DbType.Guid, ReadProperty(BudgetServiceIdProperty));
                database.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                database.AddInParameter(cmd, "@Hours", DbType.Decimal, ReadProperty(HoursProperty));
                database.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                database.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                database.AddInParameter(cmd, "@BillingRate", DbType.Decimal, ReadProperty(BillingRateProperty));
                database.AddInParameter(cmd, "@CostRate", DbType.Decimal, ReadProperty(CostRateProperty));
                database.AddInParameter(cmd, "@HoursInDisplayUnit", DbType.Decimal, ReadProperty(HoursInDisplayUnitProperty));
                database.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
                database.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
                database.AddInParameter(cmd, "@WorkingDays", DbType.Int32, ReadProperty(WorkingDaysProperty));
                
                // The affected-row count is ignored. A failure surfaces only as an exception,
                // which propagates to the caller holding the transaction.
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Rewrites every value column of an existing row. BudgetId, BudgetServicesId and
        /// FiscalPeriodId are not changed.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            var database = CPUtilities.CreateDatabase();
            var sqlbuilder = new StringBuilder();

            sqlbuilder.Append("UPDATE  [~BudgetWrkSrvFiscalPeriods] ");
            sqlbuilder.Append("SET     Hours = @Hours ");
            sqlbuilder.Append("       ,BillingAmount = @BillingAmount ");
            sqlbuilder.Append("       ,CostAmount = @CostAmount ");
            sqlbuilder.Append("       ,CostRate = @CostRate ");
            sqlbuilder.Append("       ,BillingRate = @BillingRate ");
            sqlbuilder.Append("       ,HoursInDisplayUnit = @HoursInDisplayUnit ");
            sqlbuilder.Append("       ,PastReplaced = @PastReplaced ");
            sqlbuilder.Append("       ,ConversionToDay = @ConversionToDay ");
            sqlbuilder.Append("       ,WorkingDays = @WorkingDays ");
            sqlbuilder.Append("       ,Exchangerate = @Exchangerate ");
            // The row is found by service and period alone. If either id was changed after fetch,
            // the update targets a different row or none.
            sqlbuilder.Append("WHERE   BudgetServicesId = @BudgetServicesId ");
            sqlbuilder.Append("AND     FiscalPeriodId = @FiscalPeriodId ");

            // Uses the same ParseQueryForTempDb call as the insert, so both statements resolve the
            // table name the same way for this user and budget.
            using (var cmd = CPUtilities.GetSqlStringCommand(database, sqlbuilder.ToString().ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext[ApplicationContextConstants.LoggedInUser].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                // Joins the parent's transaction in the same way as Child_Insert.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                database.AddInParameter(cmd, "@BudgetServicesId", DbType.Guid, ReadProperty(BudgetServiceIdProperty));
                database.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                database.AddInParameter(cmd, "@Hours", DbType.Decimal, ReadProperty(HoursProperty));
                database.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                database.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                database.AddInParameter(cmd, "@BillingRate", DbType.Decimal, ReadProperty(BillingRateProperty));
                database.AddInParameter(cmd, "@CostRate", DbType.Decimal, ReadProperty(CostRateProperty));
                // This is the only statement in the class that persists PastReplaced.
                database.AddInParameter(cmd, "@PastReplaced", DbType.Boolean, ReadProperty(PastReplacedProperty));
                database.AddInParameter(cmd, "@HoursInDisplayUnit", DbType.Decimal, ReadProperty(HoursInDisplayUnitProperty));
                database.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
                database.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));                
                database.AddInParameter(cmd, "@WorkingDays", DbType.Int32, ReadProperty(WorkingDaysProperty));


                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Called when the parent removes this child and saves. It uses the same key pair as
        /// Child_Update.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            var database = CPUtilities.CreateDatabase();
            var sqlbuilder = new StringBuilder();

            // Deletes by service and period only. BudgetId is used only to shape the query text.
            sqlbuilder.Append("DELETE FROM [~BudgetWrkSrvFiscalPeriods] ");
            sqlbuilder.Append("WHERE  BudgetServicesId = @BudgetServicesId ");
            sqlbuilder.Append("       AND FiscalPeriodId = @FiscalPeriodId ");


            // The query text goes through ParseQueryForTempDb in the same way as insert and
            // update, so all three work against the same resolved table.
            using (var cmd = CPUtilities.GetSqlStringCommand(database, sqlbuilder.ToString().ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext[ApplicationContextConstants.LoggedInUser].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                database.AddInParameter(cmd, "@BudgetServicesId", DbType.Guid, ReadProperty(BudgetServiceIdProperty));
                database.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// CriteriaBase for overriding rates
        /// </summary>
        [Serializable()]
        protected internal class CriteriaOverrideFiscalPeriods : CPCriteriaBase<CriteriaOverrideFiscalPeriods>
        {
            /// <summary>
            /// A criteria property read and loaded without rule checks. Criteria objects only carry
            /// values to the data portal.
            /// </summary>
            internal static PropertyInfo<Guid> OpportunityServiceIdProperty = RegisterProperty(c => c.OpportunityServiceId);
            internal Guid OpportunityServiceId
            {
                get { return ReadProperty(OpportunityServiceIdProperty); }
                set { LoadProperty(OpportunityServiceIdProperty, value); }
            }

            /// <summary>
            /// Holds XML text supplied by the caller. This class does not read or parse its
            /// content.
            /// </summary>
            internal static PropertyInfo<string> sXMLProperty = RegisterProperty(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }

            /// <summary>
            /// Sets both values through the LoadProperty-backed setters, so building the criteria
            /// never triggers rules or change tracking.
            /// </summary>
            internal CriteriaOverrideFiscalPeriods(Guid opportunityServiceId, string xml)
            {
                OpportunityServiceId = opportunityServiceId;
                sXML = xml;
            }
        }

        #endregion

    }
}
