/*
 * Represents one row of the OpportunityWrkDetFiscalPeriods table, keyed by OpportunityDetailId and
 * FiscalPeriodId, as a CSLA business object. It also serves as the entry point for three
 * worksheet-wide stored procedure calls. Child_Fetch loads a row from a reader, stamps the
 * logged-in user as ResourceId and runs the rules. Child_Insert, Child_Update and Child_DeleteSelf
 * write that row inside a transaction owned by the caller. The static factory methods and Save
 * instead open their own connection and transaction and pass opportunity, billing office, resource
 * and XML values to stored procedures. Rule messages are looked up from page content, both when
 * rules are registered and each time a nested rule fails.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Csla;
using Csla.Core;
using Csla.Rules;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System;
using System.Text;
using Albezo.CommonServices.BO.Data;
using Rule = Albezo.CommonServices.BO.Rules.CPBusinessRule;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Opportunity
{
    [Serializable]
    public class WrkDetailFiscalPeriodEntity : CPBusinessBase<WrkDetailFiscalPeriodEntity>
    {
        #region Properties

        public static readonly PropertyInfo<Int32> TypeProperty = RegisterProperty<Int32>(c => c.Type);
        public Int32 Type
        {
            get { return GetProperty(TypeProperty); }
            set { SetProperty(TypeProperty, value); }
        }

        /// <summary>
        /// Margin and the four Re* values below are filled only by Fetch; none of the insert,
        /// update or stored procedure paths in this class send them to the database.
        /// </summary>
        public static readonly PropertyInfo<Decimal> MarginProperty = RegisterProperty<Decimal>(c => c.Margin);
        public Decimal Margin
        {
            get { return GetProperty(MarginProperty); }
            set { SetProperty(MarginProperty, value); }
        }

        public static readonly PropertyInfo<Decimal> ReQuantityProperty = RegisterProperty<Decimal>(c => c.ReQuantity);
        public Decimal ReQuantity
        {
            get { return GetProperty(ReQuantityProperty); }
            set { SetProperty(ReQuantityProperty, value); }
        }

        public static readonly PropertyInfo<Decimal> ReBillingAmountProperty = RegisterProperty<Decimal>(c => c.ReBillingAmount);
        public Decimal ReBillingAmount
        {
            get { return GetProperty(ReBillingAmountProperty); }
            set { SetProperty(ReBillingAmountProperty, value); }
        }

        public static readonly PropertyInfo<Decimal> ReCostAmountProperty = RegisterProperty<Decimal>(c => c.ReCostAmount);
        public Decimal ReCostAmount
        {
            get { return GetProperty(ReCostAmountProperty); }
            set { SetProperty(ReCostAmountProperty, value); }
        }

        public static readonly PropertyInfo<Decimal> ReMarginProperty = RegisterProperty<Decimal>(c => c.ReMargin);
        public Decimal ReMargin
        {
            get { return GetProperty(ReMarginProperty); }
            set { SetProperty(ReMarginProperty, value); }
        }

        /// <summary>
        /// FPStartDate and FPEndDate form the second window DetailDateRangeRule accepts, tried only
        /// when the MinSDate to MinEDate window fails.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> FPStartDateProperty = RegisterProperty<SmartDate>(c => c.FPStartDate);
        public SmartDate FPStartDate
        {
            get { return GetProperty(FPStartDateProperty); }
            set { SetProperty(FPStartDateProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> FPEndDateProperty = RegisterProperty<SmartDate>(c => c.FPEndDate);
        public SmartDate FPEndDate
        {
            get { return GetProperty(FPEndDateProperty); }
            set { SetProperty(FPEndDateProperty, value); }
        }

        /// <summary>
        /// Built by Fetch from the ProductId and ProductName columns; the Guid? type parameter lets
        /// the id part be null.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> ProductProperty = RegisterProperty<IdentityField<Guid?>>(c => c.Product);
        public IdentityField<Guid?> Product
        {
            get { return GetProperty(ProductProperty); }
            set { SetProperty(ProductProperty, value); }
        }

        /// <summary>
        /// Price is the value PriceQuantityAndCostRule tests alongside Quantity and Cost, yet
        /// changing Price is not among the names that PropertyHasChanged uses to re-run object
        /// rules.
        /// </summary>
        public static readonly PropertyInfo<Decimal> PriceProperty = RegisterProperty<Decimal>(c => c.Price);
        public Decimal Price
        {
            get { return GetProperty(PriceProperty); }
            set { SetProperty(PriceProperty, value); }
        }

        /// <summary>
        /// Bounded by a ValidateDecimalValueRule of ±999999999999.9999, and any change also re-runs
        /// the object-level rules through PropertyHasChanged.
        /// </summary>
        public static readonly PropertyInfo<Decimal> AdjustedPriceProperty = RegisterProperty<Decimal>(c => c.AdjustedPrice);
        public Decimal AdjustedPrice
        {
            get { return GetProperty(AdjustedPriceProperty); }
            set { SetProperty(AdjustedPriceProperty, value); }
        }

        /// <summary>
        /// A change re-runs object rules; PriceQuantityAndCostRule rejects a negative Cost only
        /// when Quantity is negative as well.
        /// </summary>
        public static readonly PropertyInfo<Decimal> CostProperty = RegisterProperty<Decimal>(c => c.Cost);
        public Decimal Cost
        {
            get { return GetProperty(CostProperty); }
            set { SetProperty(CostProperty, value); }
        }

        public static readonly PropertyInfo<Decimal> NegotiatedCostProperty = RegisterProperty<Decimal>(c => c.NegotiatedCost);
        public Decimal NegotiatedCost
        {
            get { return GetProperty(NegotiatedCostProperty); }
            set { SetProperty(NegotiatedCostProperty, value); }
        }

        /// <summary>
        /// Must fall inside MinSDate to MinEDate or FPStartDate to FPEndDate, both bounds
        /// inclusive, otherwise DetailDateRangeRule puts an error on this property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> DetailDateProperty = RegisterProperty<SmartDate>(c => c.DetailDate);
        public SmartDate DetailDate
        {
            get { return GetProperty(DetailDateProperty); }
            set { SetProperty(DetailDateProperty, value); }
        }

        /// <summary>
        /// The column behind Capital is read as an integer; Fetch turns any nonzero value into
        /// true.
        /// </summary>
        public static readonly PropertyInfo<Boolean> CapitalProperty = RegisterProperty<Boolean>(c => c.Capital);
        public Boolean Capital
        {
            get { return GetProperty(CapitalProperty); }
            set { SetProperty(CapitalProperty, value); }
        }

        public static readonly PropertyInfo<Decimal> DiscountProperty = RegisterProperty<Decimal>(c => c.Discount);
        public Decimal Discount
        {
            get { return GetProperty(DiscountProperty); }
            set { SetProperty(DiscountProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> ManualRecordProperty = RegisterProperty<Boolean>(c => c.ManualRecord);
        public Boolean ManualRecord
        {
            get { return GetProperty(ManualRecordProperty); }
            set { SetProperty(ManualRecordProperty, value); }
        }

        public static readonly PropertyInfo<String> CommentsProperty = RegisterProperty<String>(c => c.Comments);
        public String Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }

        public static readonly PropertyInfo<Int32> RowPosProperty = RegisterProperty<Int32>(c => c.RowPos);
        public Int32 RowPos
        {
            get { return GetProperty(RowPosProperty); }
            set { SetProperty(RowPosProperty, value); }
        }

        /// <summary>
        /// MinSDate and MinEDate bound the first window DetailDateRangeRule checks for DetailDate.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> MinSDateProperty = RegisterProperty<SmartDate>(c => c.MinSDate);
        public SmartDate MinSDate
        {
            get { return GetProperty(MinSDateProperty); }
            set { SetProperty(MinSDateProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> MinEDateProperty = RegisterProperty<SmartDate>(c => c.MinEDate);
        public SmartDate MinEDate
        {
            get { return GetProperty(MinEDateProperty); }
            set { SetProperty(MinEDateProperty, value); }
        }

        public static readonly PropertyInfo<Int32> RowsCountProperty = RegisterProperty<Int32>(c => c.RowsCount);
        public Int32 RowsCount
        {
            get { return GetProperty(RowsCountProperty); }
            set { SetProperty(RowsCountProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> MinRDateProperty = RegisterProperty<SmartDate>(c => c.MinRDate);
        public SmartDate MinRDate
        {
            get { return GetProperty(MinRDateProperty); }
            set { SetProperty(MinRDateProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> IsLinkedToFundingSourceProperty = RegisterProperty<Boolean>(c => c.IsLinkedToFundingSource);
        public Boolean IsLinkedToFundingSource
        {
            get { return GetProperty(IsLinkedToFundingSourceProperty); }
            set { SetProperty(IsLinkedToFundingSourceProperty, value); }
        }

        public static readonly PropertyInfo<String> sXMLProperty = RegisterProperty<String>(c => c.sXML);
        public String sXML
        {
            get { return GetProperty(sXMLProperty); }
            set { SetProperty(sXMLProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> ResourceIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.ResourceId);
        public IdentityField<Guid?> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Read only by DataPortal_Update; Fetch does not load it, so a fetched object holds the
        /// default Guid until it is assigned.
        /// </summary>
        public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
        public Guid FPBillingOfficeId
        {
            get { return GetProperty(FPBillingOfficeIdProperty); }
            set { SetProperty(FPBillingOfficeIdProperty, value); }
        }

        /// <summary>
        /// Together with FiscalPeriodId this is the key for Child_Update's WHERE clause and the
        /// delete procedure; a GuidRequiredRule guards it whenever page content was loaded.
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityDetailIdProperty = RegisterProperty<Guid>(p => p.OpportunityDetailId);
        public Guid OpportunityDetailId
        {
            get { return GetProperty(OpportunityDetailIdProperty); }
            set { SetProperty(OpportunityDetailIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> FiscalPeriodIdProperty = RegisterProperty<Guid>(p => p.FiscalPeriodId);
        public Guid FiscalPeriodId
        {
            get { return GetProperty(FiscalPeriodIdProperty); }
            set { SetProperty(FiscalPeriodIdProperty, value); }
        }

        /// <summary>
        /// Not loaded by Fetch. Child_Insert writes it as given, while Child_Update keeps the
        /// stored column when the parameter equals the literal in its NULLIF.
        /// </summary>
        public static readonly PropertyInfo<Guid> FiscalYearIdProperty = RegisterProperty<Guid>(p => p.FiscalYearId);
        public Guid FiscalYearId
        {
            get { return GetProperty(FiscalYearIdProperty); }
            set { SetProperty(FiscalYearIdProperty, value); }
        }

        /// <summary>
        /// Guarded by a GuidRequiredRule, and handled by Child_Update with the same
        /// keep-existing-value expression as FiscalYearId.
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(p => p.OpportunityId);
        public Guid OpportunityId
        {
            get { return GetProperty(OpportunityIdProperty); }
            set { SetProperty(OpportunityIdProperty, value); }
        }

        /// <summary>
        /// Bounded to ±9999999.99 by a range rule, and each change also re-runs the object-level
        /// rules.
        /// </summary>
        public static readonly PropertyInfo<Decimal> QuantityProperty = RegisterProperty<Decimal>(p => p.Quantity);
        public Decimal Quantity
        {
            get { return GetProperty(QuantityProperty); }
            set { SetProperty(QuantityProperty, value); }
        }

        /// <summary>
        /// UnitPrice and UnitCost are written by Child_Insert and Child_Update but never loaded by
        /// Fetch, so on a fetched object they hold the decimal default until assigned.
        /// </summary>
        public static readonly PropertyInfo<Decimal> UnitPriceProperty = RegisterProperty<Decimal>(p => p.UnitPrice);
        public Decimal UnitPrice
        {
            get { return GetProperty(UnitPriceProperty); }
            set { SetProperty(UnitPriceProperty, value); }
        }

        /// <summary>
        /// Bounded to ±999999999999.9999 by a range rule registered in AddRules.
        /// </summary>
        public static readonly PropertyInfo<Decimal> UnitCostProperty = RegisterProperty<Decimal>(p => p.UnitCost);
        public Decimal UnitCost
        {
            get { return GetProperty(UnitCostProperty); }
            set { SetProperty(UnitCostProperty, value); }
        }

        /// <summary>
        /// BillingAmount and CostAmount are both loaded by Fetch and written by the insert and
        /// update statements.
        /// </summary>
        public static readonly PropertyInfo<Decimal> BillingAmountProperty = RegisterProperty<Decimal>(p => p.BillingAmount);
        public Decimal BillingAmount
        {
            get { return GetProperty(BillingAmountProperty); }
            set { SetProperty(BillingAmountProperty, value); }
        }

        public static readonly PropertyInfo<Decimal> CostAmountProperty = RegisterProperty<Decimal>(p => p.CostAmount);
        public Decimal CostAmount
        {
            get { return GetProperty(CostAmountProperty); }
            set { SetProperty(CostAmountProperty, value); }
        }

        public static readonly PropertyInfo<bool> FPChangedProperty = RegisterProperty<bool>(p => p.FPChanged);
        public bool FPChanged
        {
            get { return GetProperty(FPChangedProperty); }
            set { SetProperty(FPChangedProperty, value); }
        }

        /// <summary>
        /// Loaded by Fetch from the StandardUnitCost column; no write path in this class sends it
        /// back.
        /// </summary>
        public static readonly PropertyInfo<decimal> StandardUnitCostProperty = RegisterProperty<decimal>(c => c.StandardUnitCost);
        public decimal StandardUnitCost
        {
            get { return GetProperty(StandardUnitCostProperty); }
            set { SetProperty(StandardUnitCostProperty, value); }
        }

        #endregion //Properties

        #region Business Rules

        /// <summary>
        /// Registers this type's rules. The base call comes first so inherited rules stay in place,
        /// then page content for two ids is loaded and handed to AddRules together with the
        /// metadata.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            MobileList<string> pageContentIds = new MobileList<string>();
            pageContentIds.Add("99999");
            pageContentIds.Add("99998");
            // The loader returns the page content that supplies the captions for the required-id
            // rules; the call completes before AddRules runs.
            BusinessRulesLoaderCommand loader = BusinessRulesLoaderCommand.Execute(pageContentIds, "");
            AddRules(loader.PageContent, loader.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // When no page content comes back, none of the rules below are registered, and the
            // object validates without any of them.
            if (pc != null)
            {
                // Both required-id rules share message id 60055 and the request-attribute API
                // error code, and each rule's caption is looked up in page content by its key.
                BusinessRules.AddRule(new GuidRequiredRule(OpportunityDetailIdProperty, pc.GetPageContentValue("X-OpportunityDetailId"), "60055", (int)ApiErrorCode.AttributeInvalidInRequest));
                BusinessRules.AddRule(new GuidRequiredRule(OpportunityIdProperty, pc.GetPageContentValue("X-OpportunityId"), "60055", (int)ApiErrorCode.AttributeInvalidInRequest));
                // As an example, a Quantity of 10000000 lies outside 9999999.99 and breaks this
                // rule, while 500.25 passes.
                BusinessRules.AddRule(new ValidateDecimalValueRule(QuantityProperty, "90728", -9999999.99M, 9999999.99M));
                BusinessRules.AddRule(new ValidateDecimalValueRule(AdjustedPriceProperty, "70255", -999999999999.9999M, 999999999999.9999M));
                BusinessRules.AddRule(new ValidateDecimalValueRule(UnitCostProperty, "70256", -999999999999.9999M, 999999999999.9999M));
                // Given an empty caption, this rule attaches its error to DetailDate itself.
                BusinessRules.AddRule(new DetailDateRangeRule(DetailDateProperty, string.Empty));
                // A null primary property makes this an object-level rule, so PropertyHasChanged
                // re-runs object rules explicitly when AdjustedPrice, Quantity or Cost change.
                BusinessRules.AddRule(new PriceQuantityAndCostRule(null, string.Empty));
            }
        }

        #endregion

        #region Constructor
        /// <summary>
        /// The flag is set on every instance, including the ones the data portal builds for fetch
        /// and for the static factory calls.
        /// </summary>
        public WrkDetailFiscalPeriodEntity()
        {
            DisableIEditableObject = true;
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// Called by a parent while it iterates a reader. The data portal routes this call to
        /// Child_Fetch, which reads only the current row, so the caller controls advancing the
        /// reader.
        /// </summary>
        internal static WrkDetailFiscalPeriodEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkDetailFiscalPeriodEntity>(reader);
        }

        /// <summary>
        /// Uses the data portal's create path purely to run Opp_SaveTmpDetWorkSheet. The portal
        /// picks the DataPortal_Create overload by criteria type, and the created object is dropped
        /// because nothing is returned.
        /// </summary>
        public static void UpdateTmpDetailFromGrid(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, string sXML)
        {
            DataPortal.Create<WrkDetailFiscalPeriodEntity>(new CriteriaDetailUpdateFromGrid(opportunityId, fpBillingOfficeId, resourceId, sXML));
        }

        /// <summary>
        /// The criteria constructor takes resourceId before fpBillingOfficeId, the reverse of this
        /// method's parameter order, and the arguments are passed in the constructor's order.
        /// </summary>
        public static void InsertTmpDetails(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, bool fpChanged)
        {
            DataPortal.Create<WrkDetailFiscalPeriodEntity>(new CriteriaInsertTmpDetails(opportunityId, resourceId, fpBillingOfficeId, fpChanged));
        }

        public static void OverrideFiscalPeriods(Guid opportunityProductId, string sXML)
        {
            DataPortal.Create<WrkDetailFiscalPeriodEntity>(new CriteriaOverrideFiscalPeriods(opportunityProductId, sXML));
        }

        /// <summary>
        /// Empty hook called by both Child_Create and Child_Fetch before rules are checked.
        /// </summary>
        protected void InitializeLists()
        {

        }

        /// <summary>
        /// RunLocal keeps child creation in the calling process. Identity fields and lists are
        /// initialized first, then every rule is checked, so a new object starts with its
        /// broken-rule state already computed.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<WrkDetailFiscalPeriodEntity, WrkDetailEntity> criteria)
        {
            base.InitializeIdentityFields();
            InitializeLists();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Opens its own connection and transaction instead of joining a caller's, so the stored
        /// procedure's work commits or rolls back on its own.
        /// </summary>
        protected void DataPortal_Create(CriteriaDetailUpdateFromGrid criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)database.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_SaveTmpDetWorkSheet"))
                    {
                        command.Connection = connection;
                        // SqlClient requires a command on a connection with a pending local
                        // transaction to carry that transaction, so the command gets both the
                        // connection and tx before it executes.
                        command.Transaction = tx;
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                        database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                        database.AddInParameter(command, "@sXML", DbType.String, criteria.sXML);
                        command.ExecuteNonQuery();
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    // Any failure, including one from Commit, rolls back, and the bare throw
                    // rethrows with the original stack trace.
                    tx.Rollback();
                    throw;
                }
                // Reached only on success; on failure the using block still disposes and closes
                // the connection.
                connection.Close();
            }
        }

        protected void DataPortal_Create(CriteriaInsertTmpDetails criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)database.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_InsertTmpDetails"))
                    {
                        command.Connection = connection;
                        command.Transaction = tx;
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                        // The criteria stores this value as UserResourceId, but the procedure
                        // receives it as @ResourceId.
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.UserResourceId);
                        database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        database.AddInParameter(command, "@PeriodsChanged", DbType.Boolean, criteria.FPChanged);
                        command.ExecuteNonQuery();
                    }
                    tx.Commit();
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
        /// Follows the same self-contained transaction pattern, running
        /// Opp_OverrideTmpDetFiscalPeriods.
        /// </summary>
        protected void DataPortal_Create(CriteriaOverrideFiscalPeriods criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)database.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_OverrideTmpDetFiscalPeriods"))
                    {
                        command.Connection = connection;
                        command.Transaction = tx;
                        // The product id held by the criteria is sent as @OpportunityDetailId.
                        database.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, criteria.OpportunityProductId);
                        database.AddInParameter(command, "@sXML", DbType.String, criteria.sXML);
                        command.ExecuteNonQuery();
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                connection.Close();
            }
        }
        #endregion // Factory Methods

        #region Data Access
        /// <summary>
        /// Loads a <see cref="WrkDetailFiscalPeriodEntity" /> object from the database, based on given criteria.
        /// </summary>
        /// <param name="reader"></param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Order matters here: identity fields are initialized first, Fetch then overwrites
            // values from the reader, and rules run last so the broken-rule state reflects the
            // loaded data.
            base.InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        private void Fetch(CPSafeDataReader reader)
        {
            // LoadProperty stores values without running rules, raising PropertyHasChanged or
            // marking the object dirty, so a freshly fetched object is not dirty.
            LoadProperty(OpportunityDetailIdProperty, reader.GetGuid("OpportunityDetailId"));
            LoadProperty(FiscalPeriodIdProperty, reader.GetGuid("FiscalPeriodId"));
            LoadProperty(TypeProperty, reader.GetInt32("Type"));
            LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
            LoadProperty(BillingAmountProperty, reader.GetDecimal("BillingAmount"));
            LoadProperty(CostAmountProperty, reader.GetDecimal("CostAmount"));
            LoadProperty(MarginProperty, reader.GetDecimal("Margin"));
            LoadProperty(ReQuantityProperty, reader.GetDecimal("ReQuantity"));
            LoadProperty(ReBillingAmountProperty, reader.GetDecimal("ReBillingAmount"));
            LoadProperty(ReCostAmountProperty, reader.GetDecimal("ReCostAmount"));
            LoadProperty(ReMarginProperty, reader.GetDecimal("ReMargin"));
            // Each DateTime column is cast to SmartDate; DetailDateRangeRule compares DetailDate
            // against these values.
            LoadProperty(FPStartDateProperty, (SmartDate)reader.GetDateTime("FPStartDate"));
            LoadProperty(FPEndDateProperty, (SmartDate)reader.GetDateTime("FPEndDate"));
            // load product id
            LoadProperty(ProductProperty, reader.GetNullableIdentityField("ProductId", "ProductName"));
            LoadProperty(PriceProperty, reader.GetDecimal("Price"));
            LoadProperty(AdjustedPriceProperty, reader.GetDecimal("AdjustedPrice"));
            LoadProperty(CostProperty, reader.GetDecimal("Cost"));
            LoadProperty(NegotiatedCostProperty, reader.GetDecimal("NegotiatedCost"));
            LoadProperty(StandardUnitCostProperty, reader.GetDecimal("StandardUnitCost"));
            LoadProperty(DetailDateProperty, (SmartDate)reader.GetDateTime("DetailDate"));
            // Capital, ManualRecord and IsLinkedToFundingSource arrive as integers, and
            // Convert.ToBoolean maps 0 to false and any other value, such as 2, to true.
            LoadProperty(CapitalProperty, Convert.ToBoolean(reader.GetInt32("Capital")));
            LoadProperty(ManualRecordProperty, Convert.ToBoolean(reader.GetInt32("ManualRecord")));
            LoadProperty(DiscountProperty, reader.GetDecimal("Discount"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(RowPosProperty, reader.GetInt32("RowPos"));
            LoadProperty(MinSDateProperty, (SmartDate)reader.GetDateTime("MinSDate"));
            LoadProperty(MinEDateProperty, (SmartDate)reader.GetDateTime("MinEDate"));
            LoadProperty(MinRDateProperty, (SmartDate)reader.GetDateTime("MinRDate"));
            LoadProperty(RowsCountProperty, reader.GetInt32("RowsCount"));
            LoadProperty(IsLinkedToFundingSourceProperty, Convert.ToBoolean(reader.GetInt32("IsLinkedToFundingSource")));
            // ResourceId does not come from the row. It is read from
            // GlobalContext["LoggedInUser"], which must hold a GUID string: a missing entry makes
            // ToString fail on null, and a non-GUID string makes the Guid constructor throw
            // FormatException.
            LoadProperty(ResourceIdProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
        }

        /// <summary>
        /// Inserts a new, child <see cref="WrkDetailFiscalPeriodEntity" /> in the database.
        /// </summary>
        /// <param name="tx"></param>
        protected void Child_Insert(DbTransaction tx)
        {
            // Builds a parameterized INSERT that writes only the nine listed columns, reading each
            // value with ReadProperty, which skips authorization checks.
            SqlDatabase database = CPUtilities.CreateDatabase();


            StringBuilder sb = new StringBuilder();
            sb.Append("INSERT INTO  [OpportunityWrkDetFiscalPeriods] (");
            sb.Append("             OpportunityDetailId ");
            sb.Append("            ,FiscalPeriodId ");
            sb.Append("            ,FiscalYearId ");
            sb.Append("            ,OpportunityId ");
            sb.Append("            ,Quantity ");
            sb.Append("            ,UnitPrice ");
            sb.Append("            ,UnitCost ");
            sb.Append("            ,BillingAmount ");
            sb.Append("            ,CostAmount ");
            sb.Append(") VALUES (");
            sb.Append("             @OpportunityDetailId ");
            sb.Append("            ,@FiscalPeriodId ");
            sb.Append("            ,@FiscalYearId ");
            sb.Append("            ,@OpportunityId ");
            sb.Append("            ,@Quantity ");
            sb.Append("            ,@UnitPrice ");
            sb.Append("            ,@UnitCost ");
            sb.Append("            ,@BillingAmount ");
            sb.Append("            ,@CostAmount ");
            sb.Append(")");


            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                // Runs on the parent's connection and transaction, so the caller decides whether
                // this insert commits or rolls back.
                command.Connection = tx.Connection;
                command.Transaction = tx;
                database.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, ReadProperty(OpportunityDetailIdProperty));
                database.AddInParameter(command, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                database.AddInParameter(command, "@FiscalYearId", DbType.Guid, ReadProperty(FiscalYearIdProperty));
                database.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                database.AddInParameter(command, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                database.AddInParameter(command, "@UnitPrice", DbType.Decimal, ReadProperty(UnitPriceProperty));
                database.AddInParameter(command, "@UnitCost", DbType.Decimal, ReadProperty(UnitCostProperty));
                database.AddInParameter(command, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                database.AddInParameter(command, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                command.ExecuteNonQuery();
            }

            // Update child objects...
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Updates in the database all changes made to the <see cref="WrkDetailFiscalPeriodEntity" /> object.
        /// </summary>
        /// <param name="tx"></param>
        protected void Child_Update(DbTransaction tx)
        {
            // Updates the row matching OpportunityDetailId and FiscalPeriodId. Those two key
            // columns appear only in the WHERE clause and are never changed.
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("UPDATE  [OpportunityWrkDetFiscalPeriods] ");
            // NULLIF turns the parameter into NULL when it equals the literal, and ISNULL then
            // keeps the current column value; any other GUID overwrites the column.
            sb.Append("SET     FiscalYearId = ISNULL(NULLIF(@FiscalYearId, '00000000-0000-0000-0000-000000000000'), FiscalYearId) ");
            sb.Append("       ,OpportunityId = ISNULL(NULLIF(@OpportunityId, '00000000-0000-0000-0000-000000000000'), OpportunityId) ");
            // Quantity, the unit values and the amounts are always overwritten with the object's
            // current values.
            sb.Append("       ,Quantity = @Quantity ");
            sb.Append("       ,UnitPrice = @UnitPrice ");
            sb.Append("       ,UnitCost = @UnitCost ");
            sb.Append("       ,BillingAmount = @BillingAmount ");
            sb.Append("       ,CostAmount = @CostAmount ");
            sb.Append("WHERE   OpportunityDetailId = @OpportunityDetailId ");
            sb.Append("AND     FiscalPeriodId = @FiscalPeriodId ");




            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                // Joins the caller's transaction in the same way Child_Insert does.
                command.Connection = tx.Connection;
                command.Transaction = tx;
                database.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, ReadProperty(OpportunityDetailIdProperty));
                database.AddInParameter(command, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                database.AddInParameter(command, "@FiscalYearId", DbType.Guid, ReadProperty(FiscalYearIdProperty));
                database.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                database.AddInParameter(command, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                database.AddInParameter(command, "@UnitPrice", DbType.Decimal, ReadProperty(UnitPriceProperty));
                database.AddInParameter(command, "@UnitCost", DbType.Decimal, ReadProperty(UnitCostProperty));
                database.AddInParameter(command, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                database.AddInParameter(command, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                command.ExecuteNonQuery();
            }

            // Update child objects...
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Root save path that Save reaches through DataPortal.Update. Instead of writing this
        /// row's columns, it calls the same worksheet procedure as UpdateTmpDetailFromGrid, using
        /// this object's OpportunityId, FPBillingOfficeId, ResourceId and sXML in its own
        /// transaction.
        /// </summary>
        protected override void DataPortal_Update()
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)database.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "Opp_SaveTmpDetWorkSheet"))
                    {
                        command.Connection = connection;
                        command.Transaction = tx;
                        database.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                        database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                        // .Id unwraps the IdentityField; on a fetched object it holds the
                        // logged-in user's id set by Fetch.
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).Id);
                        database.AddInParameter(command, "@sXML", DbType.String, ReadProperty(sXMLProperty));
                        command.ExecuteNonQuery();
                    }

                    tx.Commit();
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
        /// Self deletes the <see cref="WrkDetailFiscalPeriodEntity" /> object from database.
        /// </summary>
        /// <param name="tx"></param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            // Deletes by the same two-part key through a stored procedure on the caller's
            // transaction, declaring @Deleted as a boolean output of size 1.
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "daOpportunityWrkDetFiscalPeriods_Delete"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                database.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, ReadProperty(OpportunityDetailIdProperty));
                database.AddInParameter(command, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                database.AddOutParameter(command, "@Deleted", DbType.Boolean, 1);
                command.ExecuteNonQuery();
                //If the row was deleted beacause it "exists" just say that Deleted == true
                var result = Convert.ToBoolean(database.GetParameterValue(command, "@Deleted"));
            }
        }

        /// <summary>
        /// The base call runs the changed property's own rules and marks the object dirty;
        /// object-level rules are then re-run only for the three names below. Matching is by
        /// string, so renaming one of those properties requires updating this list.
        /// </summary>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            base.PropertyHasChanged(property);
            string propertyName = property.Name;
            // For example, setting Quantity to -2 while Price is -1 re-runs
            // PriceQuantityAndCostRule and breaks it, whereas setting Price alone does not reach
            // this branch.
            if (propertyName == "AdjustedPrice" || propertyName == "Quantity" || propertyName == "Cost")
            {
                BusinessRules.CheckObjectRules();
            }
        }

        /// <summary>
        /// Replaces the standard save flow. It refuses while an edit level is open, when rules are
        /// broken unless the object is marked deleted, or while the object is busy. Only a dirty
        /// object goes through DataPortal.Update, and OnSaved is raised in both cases.
        /// </summary>
        public override WrkDetailFiscalPeriodEntity Save()
        {
            WrkDetailFiscalPeriodEntity result = this;
            if (EditLevel > 0)
            {
                throw new InvalidOperationException(Csla.Properties.Resources.NoSaveEditingException);
            }
            // A deleted object may be saved even while it has broken rules.
            if (!IsValid && !IsDeleted)
            {
                throw new ValidationException(Csla.Properties.Resources.NoSaveInvalidException);
            }
            if (IsBusy)
            {
                throw new InvalidOperationException(Csla.Properties.Resources.BusyObjectsMayNotBeSaved);
            }
            // A clean object skips the data portal entirely and is returned unchanged.
            if (IsDirty)
            {
                result = DataPortal.Update<WrkDetailFiscalPeriodEntity>(this);
            }
            else
            {
                result = this;
            }
            // Raised with a null exception and null user state, whether or not the data portal
            // ran.
            OnSaved(result, null, null);
            return result;
        }
        #endregion

        #region Private Methods

        #region Business Rule

        /// <summary>
        /// Object-level check on sign combinations. CheckNumbers picks the message id, and the
        /// message text is fetched from page content each time the rule fails.
        /// </summary>
        private class PriceQuantityAndCostRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "70012";

            /// <summary>
            /// This constructor supplies the default message id and the request-attribute API error
            /// code.
            /// </summary>
            public PriceQuantityAndCostRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int) Albezo.BusinessServices.ApiErrorCode.AttributeInvalidInRequest)
            {
            }

            public PriceQuantityAndCostRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// Returns false at the first failing test and passes that test's message id back
            /// through ref. Each test needs both values to be negative: Price -5 with Quantity -2
            /// fails, while Price -5 with Quantity 3 passes.
            /// </summary>
            private bool CheckNumbers(WrkDetailFiscalPeriodEntity obj, ref string pageContentId)
            {
                if (obj.Price < 0.0M && obj.Quantity < 0.0M)
                {
                    pageContentId = "70447"; //price must be positive 
                    return false;
                }

                // Reached only after the price test passes; for example Price 10, Cost -1 and
                // Quantity -2 fail here.
                if (obj.Cost < 0.0M && obj.Quantity < 0.0M)
                {
                    pageContentId = "70451"; //"Billing Quantity cannot be set to a negative value when Standard Unit Cost exist."
                    return false;
                }

                return true;
            }

            protected override void Execute(IRuleContext context)
            {
                WrkDetailFiscalPeriodEntity target = (WrkDetailFiscalPeriodEntity)context.Target;
                // This starting value is overwritten by CheckNumbers on every path that returns
                // false.
                string pageContentId = DEFAULT_PAGECONTENTID;
                if (!CheckNumbers(target, ref pageContentId))
                {
                    var errorMessage = PageContentNameValueList.GetStrings(new[] { pageContentId }).GetPageContentValue(pageContentId);
                    // The error is added without a property, so it belongs to the object rather
                    // than to a single field.
                    context.AddErrorResult(errorMessage);
                }
            }
        }

        /// <summary>
        /// Property rule on DetailDate that accepts either of two inclusive date windows.
        /// </summary>
        private class DetailDateRangeRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "70294";

            /// <summary>
            /// Chains to the four-argument constructor with the default message id and the
            /// request-attribute API error code.
            /// </summary>
            public DetailDateRangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : this(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)Albezo.BusinessServices.ApiErrorCode.AttributeInvalidInRequest)
            {
            }

            public DetailDateRangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            private bool CheckDate(WrkDetailFiscalPeriodEntity obj)
            {
                // If DetailDate is later than MinEDate but still between FPStartDate and
                // FPEndDate, the first test fails and the second one accepts it; a date outside
                // both windows returns false.
                if (obj.DetailDate >= obj.MinSDate && obj.DetailDate <= obj.MinEDate)
                {//Date falls in the range of the workplan
                    return true;
                }
                else if (obj.DetailDate >= obj.FPStartDate && obj.DetailDate <= obj.FPEndDate)
                {//Date falls in the range of its fiscal period
                    return true;
                }

                return false;
            }

            protected override void Execute(IRuleContext context)
            {
                WrkDetailFiscalPeriodEntity target = (WrkDetailFiscalPeriodEntity)context.Target;
                if (!CheckDate(target))
                {
                    // Looks up the message text through the PageContentId inherited from
                    // CPBusinessRule and attaches it to the primary property.
                    string errorMessage = PageContentNameValueList.GetStrings(new[] { PageContentId }).GetPageContentValue(PageContentId);
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
            }
        }
        #endregion
        #endregion // Business Methods

        #region Criteria

        /// <summary>
        /// Serializable so it can cross the data portal; it carries the four values that
        /// DataPortal_Create passes to Opp_SaveTmpDetWorkSheet.
        /// </summary>
        [Serializable]
        protected internal class CriteriaDetailUpdateFromGrid : CPCriteriaBase<CriteriaDetailUpdateFromGrid>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            /// <summary>
            /// The accessors use ReadProperty and LoadProperty, so values are stored and read
            /// without authorization or rule checks.
            /// </summary>
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }

            #endregion //Properties

            #region Constructors

            internal CriteriaDetailUpdateFromGrid()
            { }

            /// <summary>
            /// Assigns through the internal setters; the sXML parameter shadows the property, which
            /// is why this.sXML is needed.
            /// </summary>
            internal CriteriaDetailUpdateFromGrid(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, string sXML)
            {
                OpportunityId = opportunityId;
                FPBillingOfficeId = fpBillingOfficeId;
                ResourceId = resourceId;
                this.sXML = sXML;
            }

            #endregion //Constructors
        }
        #endregion

        #region Criteria

        [Serializable]
        protected internal class CriteriaInsertTmpDetails : CPCriteriaBase<CriteriaInsertTmpDetails>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> UserResourceIdProperty = RegisterProperty<Guid>(c => c.UserResourceId);
            internal Guid UserResourceId
            {
                get { return ReadProperty(UserResourceIdProperty); }
                set { LoadProperty(UserResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Boolean> FPChangedProperty = RegisterProperty<Boolean>(c => c.FPChanged);
            internal Boolean FPChanged
            {
                get { return ReadProperty(FPChangedProperty); }
                set { LoadProperty(FPChangedProperty, value); }
            }
            #endregion //Properties

            #region Constructors
            internal CriteriaInsertTmpDetails()
            { }

            /// <summary>
            /// The parameter order is opportunity, resource, billing office, flag, and
            /// InsertTmpDetails passes its arguments in that order.
            /// </summary>
            internal CriteriaInsertTmpDetails(Guid opportunityId, Guid resourceId, Guid fpBillingOfficeId, Boolean fpChanged)
            {
                OpportunityId = opportunityId;
                UserResourceId = resourceId;
                FPBillingOfficeId = fpBillingOfficeId;
                FPChanged = fpChanged;
            }
            #endregion //Constructors

        }
        #endregion

        #region Criteria

        [Serializable]
        protected internal class CriteriaOverrideFiscalPeriods : CPCriteriaBase<CriteriaOverrideFiscalPeriods>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> OpportunityProductIdProperty = RegisterProperty<Guid>(c => c.OpportunityProductId);
            internal Guid OpportunityProductId
            {
                get { return ReadProperty(OpportunityProductIdProperty); }
                set { LoadProperty(OpportunityProductIdProperty, value); }
            }

            public static readonly PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }

            /// <summary>
            /// Stores both values directly through the internal setters.
            /// </summary>
            internal CriteriaOverrideFiscalPeriods(Guid opportunityProductId, string xml)
            {
                OpportunityProductId = opportunityProductId;
                this.sXML = xml;
            }

            #endregion //Properties
        }
        #endregion

    }
}
