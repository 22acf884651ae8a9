/*
 * Holds one product's budget figures for one fiscal period as a CSLA child business object, filled
 * from a data reader and saved to the [~BudgetWrkPrdFiscalPeriods] table inside a transaction the
 * caller supplies. Child_Fetch copies reader columns into the registered properties and then
 * checks rules, while Child_Create starts a new row from the budget, product, period and exchange
 * rate carried by a criteria object. Insert, update and delete each build parameterised SQL, pass
 * the text through ParseQueryForTempDb with the logged-in user and budget id, and enlist the
 * command in the given transaction. Three static methods wrap their arguments in criteria objects,
 * hand them to DataPortal.Create and discard the returned object. Business rules are loaded
 * through BusinessRulesLoaderCommand using the current thread's culture name.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;

using Csla;
using Csla.Core;
using Csla.Data;

using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Extensions;
using System.Data.Common;

namespace Albezo.BusinessServices.Budget
{
    //-------------------------------------------------------------------------------   
    //-------------------------------------------------------------------------------
    //      Desc:   Business Entity Object for a product's budget figures in 
    //              one fiscal period. 
    //-------------------------------------------------------------------------------
    //-------------------------------------------------------------------------------
    [Serializable()]
    public class ProductFiscalPeriodEntity : CPBusinessBase<ProductFiscalPeriodEntity>
    {
        /// <summary>
        /// The logged-in user of the context, whose temp tables the fiscal period queries read.
        /// </summary>
        private Guid LoggedInUser => new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());

        /// <summary>
        /// The user's culture name.
        /// </summary>
        private string UserCultureInfoName => System.Threading.Thread.CurrentThread.CurrentCulture.Name;

        #region Fields and type registration

        /// <summary>
        /// Identifies the budget this row belongs to. Besides being a key column in Update, its
        /// value is passed to ParseQueryForTempDb by every insert, update and delete, so it must be
        /// set before the object is saved.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BudgetIdProperty =
            RegisterProperty<System.Guid>(p => p.BudgetId);
        public System.Guid BudgetId
        {
            get { return GetProperty(BudgetIdProperty); }
            set { SetProperty(BudgetIdProperty, value); }
        }

        /// <summary>
        /// Product key within the budget. Together with FiscalPeriodId it alone identifies the row
        /// in Child_DeleteSelf, and together with BudgetId as well in Child_Update.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BudgetProductIdProperty =
            RegisterProperty<System.Guid>(p => p.BudgetProductId);
        public System.Guid BudgetProductId
        {
            get { return GetProperty(BudgetProductIdProperty); }
            set { SetProperty(BudgetProductIdProperty, value); }
        }

        /// <summary>
        /// Quantity for this period, stored as given. Nothing in this class multiplies it by price
        /// or cost, so whoever sets it must also keep BillingAmount and CostAmount consistent.
        /// </summary>
        public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(c => c.Quantity);
        public decimal Quantity
        {
            get { return GetProperty(QuantityProperty); }
            set { SetProperty(QuantityProperty, value); }
        }

        /// <summary>
        /// Read from the reader's StandardPrice column but written to the table's UnitPrice column
        /// by both Insert and Update, so the two names refer to the same stored value.
        /// </summary>
        public static readonly PropertyInfo<decimal> StandardPriceProperty = RegisterProperty<decimal>(c => c.StandardPrice);
        public decimal StandardPrice
        {
            get { return GetProperty(StandardPriceProperty); }
            set { SetProperty(StandardPriceProperty, value); }
        }

        /// <summary>
        /// Written to the UnitCost column in Insert and Update, in the same way that StandardPrice
        /// maps to UnitPrice.
        /// </summary>
        public static readonly PropertyInfo<decimal> StandardCostProperty = RegisterProperty<decimal>(c => c.StandardCost);
        public decimal StandardCost
        {
            get { return GetProperty(StandardCostProperty); }
            set { SetProperty(StandardCostProperty, value); }
        }

        public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(p => p.BillingAmount);
        public decimal BillingAmount
        {
            get { return GetProperty(BillingAmountProperty); }
            set { SetProperty(BillingAmountProperty, value); }
        }

        public static readonly PropertyInfo<decimal> CostAmountProperty = RegisterProperty<decimal>(p => p.CostAmount);
        public decimal CostAmount
        {
            get { return GetProperty(CostAmountProperty); }
            set { SetProperty(CostAmountProperty, value); }
        }

        /// <summary>
        /// Margin is loaded in Fetch but is not part of the INSERT or UPDATE statements, so
        /// changing it here does not reach the work table.
        /// </summary>
        public static readonly PropertyInfo<decimal> MarginProperty = RegisterProperty<decimal>(c => c.Margin);
        public decimal Margin
        {
            get { return GetProperty(MarginProperty); }
            set { SetProperty(MarginProperty, value); }
        }

        /// <summary>
        /// FiscalYearId, Period and FPStartDate are only loaded from the reader. None of them is
        /// written back by Insert or Update.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> FiscalYearIdProperty =
            RegisterProperty<System.Guid>(p => p.FiscalYearId);
        public System.Guid FiscalYearId
        {
            get { return GetProperty(FiscalYearIdProperty); }
            set { SetProperty(FiscalYearIdProperty, value); }
        }

        /// <summary>
        /// Third part of the key used by Update and Delete. Both statements match on the current
        /// value, so changing it after a fetch makes them target a different row.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> FiscalPeriodIdProperty =
            RegisterProperty<System.Guid>(p => p.FiscalPeriodId);
        public System.Guid FiscalPeriodId
        {
            get { return GetProperty(FiscalPeriodIdProperty); }
            set { SetProperty(FiscalPeriodIdProperty, value); }
        }

        public static readonly PropertyInfo<string> PeriodProperty = RegisterProperty<string>(c => c.Period);
        public string Period
        {
            get { return GetProperty(PeriodProperty); }
            set { SetProperty(PeriodProperty, value); }
        }

        /// <summary>
        /// Fetch fills this by casting the reader's DateTime to SmartDate. Child_Create does not
        /// set it, so a newly created row keeps the property's default.
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> FPStartDateProperty = RegisterProperty<SmartDate?>(c => c.FPStartDate);
        public SmartDate? FPStartDate
        {
            get { return GetProperty(FPStartDateProperty); }
            set { SetProperty(FPStartDateProperty, value); }
        }

        /// <summary>
        /// Insert always writes 0 for this column, whatever the property holds. Only Update sends
        /// the current value.
        /// </summary>
        public static readonly PropertyInfo<bool> PastReplacedProperty = RegisterProperty<bool>(c => c.PastReplaced);
        public bool PastReplaced
        {
            get { return GetProperty(PastReplacedProperty); }
            set { SetProperty(PastReplacedProperty, value); }
        }
        /// <summary>
        /// Copied from the creation criteria in Child_Create or from the reader in Fetch, and saved
        /// by both Insert and Update.
        /// </summary>
        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
        public decimal ExchangeRate
        {
            get { return GetProperty(ExchangeRateProperty); }
            set { SetProperty(ExchangeRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> OrigPriceProperty = RegisterProperty<decimal>(c => c.OrigPrice);
        public decimal OrigPrice
        {
            get { return GetProperty(OrigPriceProperty); }
            set { SetProperty(OrigPriceProperty, value); }
        }
        public static readonly PropertyInfo<decimal> OrigCostProperty = RegisterProperty<decimal>(c => c.OrigCost);
        public decimal OrigCost
        {
            get { return GetProperty(OrigCostProperty); }
            set { SetProperty(OrigCostProperty, value); }
        }

        #endregion

        #region Factory Methods

        #endregion


        #region Create Logic
        /// <summary>
        /// Runs the base rules first, then asks BusinessRulesLoaderCommand for page content and
        /// metadata in the current thread's culture and hands both to AddRules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // MobileList is CSLA's serialisable list, which lets the message codes travel with the
            // command through the data portal.
            MobileList<string> messageCodes = new MobileList<string>();
            messageCodes.Add(AlbezoMessageCodes.BO.GLOBAL_METADATA_RELOAD);
            messageCodes.Add(AlbezoMessageCodes.BO.BSLEVEL_ADD_BUSINESSRULES_RELOAD);

            BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(messageCodes, this.UserCultureInfoName);
            AddRules(command.PageContent, command.MetaData);

        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
        }

        #endregion

        #region Criteria

        /// <summary>
        /// Carries the arguments of UpdateTmpProductFromGrid into DataPortal.Create. It is
        /// serialisable so it can cross the data portal, and its accessors use ReadProperty and
        /// LoadProperty, which skip authorisation and rule checks.
        /// </summary>
        [Serializable]
        protected internal class CriteriaProductUpdateFromGrid : CPCriteriaBase<CriteriaProductUpdateFromGrid>
        {
            internal static PropertyInfo<System.Guid> BudgetIdProperty =
                RegisterProperty<System.Guid>(c => c.BudgetId);
            internal System.Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> FPBillingOfficeIdProperty =
                RegisterProperty<System.Guid>(p => p.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> ResourceIdProperty =
                RegisterProperty<System.Guid>(p => p.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// Grid payload as a string. This class passes it on unchanged and never parses it.
            /// </summary>
            internal static PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }

            internal CriteriaProductUpdateFromGrid() { }

            internal CriteriaProductUpdateFromGrid(System.Guid budgetId, System.Guid fpBillingOfficeId, System.Guid resourceId, string sXML)
            {
                this.BudgetId = budgetId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.ResourceId = resourceId;
                this.sXML = sXML;
            }
        }
        /// <summary>
        /// Carries the arguments of InsertTmpProducts, including the FPChanged flag, into
        /// DataPortal.Create.
        /// </summary>
        [Serializable]
        protected internal class CriteriaInsertTmpProducts : CPCriteriaBase<CriteriaInsertTmpProducts>
        {
            internal static PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
            internal System.Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> UserResourceIdProperty = RegisterProperty<System.Guid>(c => c.UserResourceId);
            internal System.Guid UserResourceId
            {
                get { return ReadProperty(UserResourceIdProperty); }
                set { LoadProperty(UserResourceIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> FPBillingOfficeIdProperty =
                RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            internal static PropertyInfo<bool> FPChangedProperty = RegisterProperty<bool>(c => c.FPChanged);
            internal bool FPChanged
            {
                get { return ReadProperty(FPChangedProperty); }
                set { LoadProperty(FPChangedProperty, value); }
            }

            internal CriteriaInsertTmpProducts() { }

            /// <summary>
            /// Parameter order here is budget, resource, billing office, flag, which differs from
            /// the public InsertTmpProducts signature. That method reorders its arguments to match,
            /// so keep both in step when either changes.
            /// </summary>
            internal CriteriaInsertTmpProducts(System.Guid budgetId, System.Guid resourceId, System.Guid fpBillingOfficeId, bool fpChanged)
            {
                this.BudgetId = budgetId;
                this.UserResourceId = resourceId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.FPChanged = fpChanged;
            }
        }
        /// <summary>
        /// Carries a product id and an XML string for OverrideFiscalPeriods. Unlike the other
        /// criteria classes, it declares no parameterless constructor.
        /// </summary>
        [Serializable]
        protected internal class CriteriaOverrideFiscalPeriods : CPCriteriaBase<CriteriaOverrideFiscalPeriods>
        {


            internal static PropertyInfo<System.Guid> BudgetProductIdProperty = RegisterProperty<System.Guid>(c => c.BudgetProductId);
            internal System.Guid BudgetProductId { get { return ReadProperty(BudgetProductIdProperty); } set { LoadProperty(BudgetProductIdProperty, value); } }


            internal static PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML { get { return ReadProperty(sXMLProperty); } set { LoadProperty(sXMLProperty, value); } }



            internal CriteriaOverrideFiscalPeriods(System.Guid budgetProductId, string xml)
            {
                BudgetProductId = budgetProductId;
                sXML = xml;
            }
        }
        /// <summary>
        /// Supplies Child_Create with the key values and exchange rate for a new period row.
        /// Quantities and amounts are not part of it, so they start at their defaults (zero for the
        /// decimals).
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateProductFiscalPeriodEntity : CPCriteriaBase<CriteriaCreateProductFiscalPeriodEntity>
        {
            internal static PropertyInfo<System.Guid> BudgetProductIdProperty = RegisterProperty<System.Guid>(c => c.BudgetProductId);
            internal System.Guid BudgetProductId { get { return ReadProperty(BudgetProductIdProperty); } set { LoadProperty(BudgetProductIdProperty, value); } }

            internal static PropertyInfo<System.Guid> FiscalPeriodIdProperty = RegisterProperty<System.Guid>(c => c.FiscalPeriodId);
            internal System.Guid FiscalPeriodId { get { return ReadProperty(FiscalPeriodIdProperty); } set { LoadProperty(FiscalPeriodIdProperty, value); } }

            internal static PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
            internal System.Guid BudgetId { get { return ReadProperty(BudgetIdProperty); } set { LoadProperty(BudgetIdProperty, value); } }
            internal static PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
            internal decimal ExchangeRate { get { return ReadProperty(ExchangeRateProperty); } set { LoadProperty(ExchangeRateProperty, value); } }
            internal CriteriaCreateProductFiscalPeriodEntity()
            {
            }
            /// <summary>
            /// Arguments arrive as product, budget, period, rate and are assigned by name, so
            /// callers must pass BudgetProductId before BudgetId even though the properties are
            /// declared in a different order.
            /// </summary>
            internal CriteriaCreateProductFiscalPeriodEntity(System.Guid BudgetProductId, System.Guid BudgetId, System.Guid FiscalPeriodId, decimal ExchangeRate)
            {
                this.BudgetProductId = BudgetProductId;
                this.FiscalPeriodId = FiscalPeriodId;
                this.BudgetId = BudgetId;
                this.ExchangeRate = ExchangeRate;
            }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Setting DisableIEditableObject turns off CSLA's IEditableObject support, so data binding
        /// does not begin, cancel or end edit levels on this object.
        /// </summary>
        public ProductFiscalPeriodEntity()
        {
            DisableIEditableObject = true;
        }
        
        /// <summary>
        /// Expects a reader already positioned on a row. FetchChild creates the object, runs
        /// Child_Fetch with that reader and marks the result as an existing child object rather
        /// than a new one.
        /// </summary>
        internal static ProductFiscalPeriodEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductFiscalPeriodEntity>(reader);
        }

        /// <summary>
        /// Wraps the arguments in CriteriaProductUpdateFromGrid and sends them through
        /// DataPortal.Create. The object it returns is dropped, so the caller gets no value back,
        /// only normal completion or an exception.
        /// </summary>
        public static void UpdateTmpProductFromGrid(System.Guid budgetId, System.Guid fpBillingOfficeId, System.Guid resourceId, string sXML)
        {
            DataPortal.Create<ProductFiscalPeriodEntity>(new CriteriaProductUpdateFromGrid(budgetId, fpBillingOfficeId, resourceId, sXML));
        }
        /// <summary>
        /// Passes resourceId before fpBillingOfficeId to match the criteria constructor's order,
        /// even though its own parameters list them the other way round. Nothing is returned to the
        /// caller.
        /// </summary>
        public static void InsertTmpProducts(System.Guid budgetId, System.Guid fpBillingOfficeId, System.Guid resourceId, bool fpChanged)
        {
            DataPortal.Create<ProductFiscalPeriodEntity>(new CriteriaInsertTmpProducts(budgetId, resourceId, fpBillingOfficeId, fpChanged));
        }
        /// <summary>
        /// Sends the product id and XML through DataPortal.Create in a
        /// CriteriaOverrideFiscalPeriods object and discards the result.
        /// </summary>
        public static void OverrideFiscalPeriods(System.Guid budgetProductId, string sXML)
        {
            DataPortal.Create<ProductFiscalPeriodEntity>(new CriteriaOverrideFiscalPeriods(budgetProductId, sXML));
        }
        #endregion

        #region Reload

        protected void InitializeLists()
        {

        }

        /// <summary>
        /// RunLocal keeps this creation on the calling side without a data portal round trip, since
        /// it only copies criteria values into properties. LoadProperty sets each value without
        /// running rules per property, so the single CheckRules at the end validates the complete
        /// set.
        /// </summary>
        [RunLocal]
        protected void Child_Create(CriteriaCreateProductFiscalPeriodEntity criteria)
        {

            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(BudgetIdProperty, criteria.BudgetId);
            LoadProperty(BudgetProductIdProperty, criteria.BudgetProductId);
            LoadProperty(FiscalPeriodIdProperty, criteria.FiscalPeriodId);
            LoadProperty(ExchangeRateProperty, criteria.ExchangeRate);
            BusinessRules.CheckRules();
        }
        
        /// <summary>
        /// Invoked through DataPortal.FetchChild from GetItem. Identity fields and lists are
        /// initialised before Fetch copies the row, and rules are checked only afterwards so they
        /// see the loaded values rather than the defaults.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();

            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Column names follow the reader, not the table: the reader's StandardPrice and
        /// StandardCost here are written back as UnitPrice and UnitCost.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetId"));
            LoadProperty(BudgetProductIdProperty, reader.GetGuid("BudgetProductId"));
            LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
            LoadProperty(StandardPriceProperty, reader.GetDecimal("StandardPrice"));
            LoadProperty(StandardCostProperty, reader.GetDecimal("StandardCost"));
            LoadProperty(BillingAmountProperty, reader.GetDecimal("BillingAmount"));
            LoadProperty(CostAmountProperty, reader.GetDecimal("CostAmount"));
            LoadProperty(MarginProperty, reader.GetDecimal("Margin"));
            LoadProperty(FiscalYearIdProperty, reader.GetGuid("FiscalYearId"));
            LoadProperty(FiscalPeriodIdProperty, reader.GetGuid("FiscalPeriodId"));
            LoadProperty(PeriodProperty, reader.GetString("Period"));
            // The reader's DateTime is explicitly wrapped in a SmartDate, which then converts to
            // the property's nullable SmartDate type.
            LoadProperty(FPStartDateProperty, (SmartDate)reader.GetDateTime("FPStartDate"));
            // Convert.ToBoolean accepts either a bit or a numeric column value. For example, 1
            // becomes true, 0 becomes false, and any other non-zero number also becomes true.
            LoadProperty(PastReplacedProperty, Convert.ToBoolean(reader.GetValue("PastReplaced")));
            LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));

        }


        #endregion


        #region Child Data Access

        /// <summary>
        /// Inserts a new ProductFiscalPeriodEntity object in the database.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            // The SqlDatabase is used only to build the command and add parameters. The command's
            // connection and transaction are then replaced with the caller's, so the insert
            // commits or rolls back with the rest of the parent's save.
            SqlDatabase dbConnection = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            // ParseQueryForTempDb receives this SQL text together with the logged-in user and the
            // budget id before the command is created, and the same happens in Update and Delete.
            sql.Append("INSERT INTO [~BudgetWrkPrdFiscalPeriods] ");
            sql.Append("([BudgetId],[BudgetProductId],[FiscalPeriodId],[Quantity],[UnitPrice],[UnitCost],[BillingAmount],[CostAmount],[PastReplaced], [ExchangeRate]) ");
            // Maps properties to columns: @StandardPrice fills UnitPrice, @StandardCost fills
            // UnitCost, and PastReplaced is the literal 0, so every inserted row starts with that
            // flag cleared.
            sql.Append("VALUES(@BudgetId,@BudgetProductId,@FiscalPeriodId,@Quantity,@StandardPrice,@StandardCost,@BillingAmount,@CostAmount,0, @ExchangeRate) ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbConnection, sql.ToString().ParseQueryForTempDb(this.LoggedInUser, ReadProperty(BudgetIdProperty))))
            {
                // Both assignments are needed, because ADO.NET refuses to execute a command whose
                // transaction belongs to a different connection.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                dbConnection.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                dbConnection.AddInParameter(cmd, "@BudgetProductId", DbType.Guid, ReadProperty(BudgetProductIdProperty));
                dbConnection.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                dbConnection.AddInParameter(cmd, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                dbConnection.AddInParameter(cmd, "@StandardPrice", DbType.Decimal, ReadProperty(StandardPriceProperty));
                dbConnection.AddInParameter(cmd, "@StandardCost", DbType.Decimal, ReadProperty(StandardCostProperty));
                dbConnection.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                dbConnection.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                dbConnection.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));

                // The affected-row count is not inspected. A database error surfaces as an
                // exception that the caller's transaction handling must deal with.
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Updates in the database all changes made to the ProductFiscalPeriodEntity object.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            // Builds the command the same way as Child_Insert and enlists it in the caller's
            // transaction.
            SqlDatabase dbConnection = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE [~BudgetWrkPrdFiscalPeriods] ");
            sql.Append("SET [Quantity] = @Quantity,[UnitPrice] = @StandardPrice,[UnitCost] = @StandardCost,[BillingAmount] = @BillingAmount, ");
            sql.Append("[CostAmount] = @CostAmount,[PastReplaced] = @PastReplaced, ExchangeRate=@ExchangeRate ");
            // The row is matched on all three keys. If none matches, zero rows are affected and no
            // error is raised, because the count is ignored.
            sql.Append("WHERE BudgetId = @BudgetId AND BudgetProductId = @BudgetProductId AND FiscalPeriodId = @FiscalPeriodId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbConnection, sql.ToString().ParseQueryForTempDb(this.LoggedInUser, ReadProperty(BudgetIdProperty))))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                dbConnection.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                dbConnection.AddInParameter(cmd, "@BudgetProductId", DbType.Guid, ReadProperty(BudgetProductIdProperty));
                dbConnection.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                dbConnection.AddInParameter(cmd, "@Quantity", DbType.Decimal, ReadProperty(QuantityProperty));
                dbConnection.AddInParameter(cmd, "@StandardPrice", DbType.Decimal, ReadProperty(StandardPriceProperty));
                dbConnection.AddInParameter(cmd, "@StandardCost", DbType.Decimal, ReadProperty(StandardCostProperty));
                dbConnection.AddInParameter(cmd, "@BillingAmount", DbType.Decimal, ReadProperty(BillingAmountProperty));
                dbConnection.AddInParameter(cmd, "@CostAmount", DbType.Decimal, ReadProperty(CostAmountProperty));
                // Unlike Insert, Update writes the current PastReplaced value.
                dbConnection.AddInParameter(cmd, "@PastReplaced", DbType.Boolean, ReadProperty(PastReplacedProperty));
                dbConnection.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Self deletes the ProductFiscalPeriodEntity object from database.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            // Prepared in the same way as Insert and Update, with only the two key parameters.
            SqlDatabase dbConnection = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append("DELETE FROM [~BudgetWrkPrdFiscalPeriods] ");
            // Deletion matches on product and period only. BudgetId enters only through the
            // ParseQueryForTempDb call that prepares the SQL text.
            sql.Append("WHERE [BudgetProductId] = @BudgetProductId AND [FiscalPeriodId] = @FiscalPeriodId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbConnection, sql.ToString().ParseQueryForTempDb(this.LoggedInUser, ReadProperty(BudgetIdProperty))))
            {
                // Runs inside the caller's transaction, so the delete is undone if the parent's
                // save rolls back.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                dbConnection.AddInParameter(cmd, "@BudgetProductId", DbType.Guid, ReadProperty(BudgetProductIdProperty));
                dbConnection.AddInParameter(cmd, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                cmd.ExecuteNonQuery();
            }

        }
        #endregion

    }
}
