/*
 * Models one fiscal-period row of a budget fixed fee as a CSLA child object, stored in the working
 * table [~BudgetWrkFFFiscalPeriods]. An entity is built either by Child_Create from a
 * CriteriaCreateFixedFeeFiscalPeriodEntity (ids and exchange rate) or by Child_Fetch copying one
 * reader row. When its parent is saved, CSLA calls Child_Insert, Child_Update or Child_DeleteSelf
 * with the parent's transaction. Each of these runs its SQL text through
 * TempDbUtility.ParseQueryForTempDb with the logged-in user id and BudgetId before executing it.
 * Two static methods pass criteria objects to DataPortal.Create only for their effect and return
 * nothing.
 */
using System;
using System.Text;
using Csla;
using Csla.Data;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Serializable so the data portal can move the object and its registered property values
    /// between client and server.
    /// </summary>
    [Serializable()]
    public class FixedFeeFiscalPeriodEntity : CPBusinessBase<FixedFeeFiscalPeriodEntity>
    {
        #region Properties

        public static readonly PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
        public System.Guid BudgetId
        {
            get { return GetProperty(BudgetIdProperty); }
            set { SetProperty(BudgetIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> BudgetFixedFeeIdProperty = RegisterProperty<System.Guid>(p => p.BudgetFixedFeeId);
        public System.Guid BudgetFixedFeeId
        {
            get { return GetProperty(BudgetFixedFeeIdProperty); }
            set { SetProperty(BudgetFixedFeeIdProperty, value); }
        }

        public static readonly PropertyInfo<decimal> DeliverableAmountProperty = RegisterProperty<decimal>(c => c.DeliverableAmount);
        public decimal DeliverableAmount
        {
            get { return GetProperty(DeliverableAmountProperty); }
            set { SetProperty(DeliverableAmountProperty, value); }
        }

        /// <summary>
        /// Filled from the reader column named BudgetFixedFeeDate, not FixedFeeDate, and never
        /// written back by insert or update.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> FixedFeeDateProperty = RegisterProperty<SmartDate>(c => c.FixedFeeDate);
        public SmartDate FixedFeeDate
        {
            get { return GetProperty(FixedFeeDateProperty); }
            set { SetProperty(FixedFeeDateProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> FiscalYearIdProperty = RegisterProperty<System.Guid>(c => c.FiscalYearId);
        public System.Guid FiscalYearId
        {
            get { return GetProperty(FiscalYearIdProperty); }
            set { SetProperty(FiscalYearIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> FiscalPeriodIdProperty = RegisterProperty<System.Guid>(c => c.FiscalPeriodId);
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
        /// Declared nullable, but Fetch always wraps the reader's DateTime in a new SmartDate, so a
        /// fetched entity never holds null here.
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> FPStartDateProperty = RegisterProperty<SmartDate?>(c => c.FPStartDate);
        public SmartDate? FPStartDate
        {
            get { return GetProperty(FPStartDateProperty); }
            set { SetProperty(FPStartDateProperty, value); }
        }

        /// <summary>
        /// Insert always writes 0 for this column, so a newly inserted row starts as false in the
        /// table whatever this property holds; only Child_Update writes its value.
        /// </summary>
        public static readonly PropertyInfo<bool> PastReplacedProperty = RegisterProperty<bool>(c => c.PastReplaced);
        public bool PastReplaced
        {
            get { return GetProperty(PastReplacedProperty); }
            set { SetProperty(PastReplacedProperty, value); }
        }

        /// <summary>
        /// Set on create from the criteria and on fetch from the reader, and written by both insert
        /// and update.
        /// </summary>
        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
        public decimal ExchangeRate
        {
            get { return GetProperty(ExchangeRateProperty); }
            set { SetProperty(ExchangeRateProperty, value); }
        }
        /// <summary>
        /// Loaded by Fetch only; neither insert nor update writes it, so changes to it stay in
        /// memory.
        /// </summary>
        public static readonly PropertyInfo<decimal> OrigDeliverableAmountProperty = RegisterProperty<decimal>(c => c.OrigDeliverableAmount);
        public decimal OrigDeliverableAmount
        {
            get { return GetProperty(OrigDeliverableAmountProperty); }
            set { SetProperty(OrigDeliverableAmountProperty, value); }
        }

        #endregion

        #region Validation Rules
        protected override void AddBusinessRules()
        {
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
        }

        #endregion
        #region Constructor
        public FixedFeeFiscalPeriodEntity()
        {
            // Turns off CSLA's IEditableObject handling, so data-bound grids calling BeginEdit,
            // CancelEdit or EndEdit do not open or roll back edit levels on this object.
            DisableIEditableObject = true;
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// Called by the parent list once per reader row; FetchChild runs Child_Fetch locally and
        /// marks the result as an existing child, so a later save of a changed entity goes to
        /// Child_Update rather than Child_Insert.
        /// </summary>
        internal static FixedFeeFiscalPeriodEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FixedFeeFiscalPeriodEntity>(reader);
        }
        /// <summary>
        /// The criteria constructor takes resourceId before fpBillingOfficeId, the reverse of this
        /// method's parameters, so the call swaps them; keep that order if either signature
        /// changes. The object returned by Create is discarded.
        /// </summary>
        public static void InsertTmpFixedFees(Guid BudgetId, Guid fpBillingOfficeId, Guid resourceId, bool fpChanged)
        {
            DataPortal.Create<FixedFeeFiscalPeriodEntity>(new CriteriaInsertTmpFixedFees(BudgetId, resourceId, fpBillingOfficeId, fpChanged));
        }
        /// <summary>
        /// Passes the fixed-fee id and the XML text to the data portal unchanged; no parsing or
        /// checking of the XML happens here.
        /// </summary>
        public static void OverrideFiscalPeriods(Guid BudgetFixeFeeId, string sXML)
        {
            DataPortal.Create<FixedFeeFiscalPeriodEntity>(new CriteriaOverrideFiscalPeriods(BudgetFixeFeeId, sXML));
        }
        #endregion
        protected void InitializeLists()
        {

        }

        #region DataAccess

        /// <summary>
        /// Reached through DataPortal.CreateChild with a create criteria; RunLocal keeps it on the
        /// calling side. Ids and exchange rate are loaded with LoadProperty, which skips rule
        /// checks per value, so CheckRules runs once at the end. DeliverableAmount is left at its
        /// default until the caller sets it.
        /// </summary>
        [RunLocal]
        protected void Child_Create(CriteriaCreateFixedFeeFiscalPeriodEntity criteria)
        {
            // Identity fields are set up before any value is loaded so the later LoadProperty
            // calls are not overwritten.
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(BudgetFixedFeeIdProperty, criteria.BudgetFixedFeeId);
            LoadProperty(BudgetIdProperty, criteria.BudgetId);
            LoadProperty(FiscalPeriodIdProperty, criteria.FiscalPeriodId);
            LoadProperty(ExchangeRateProperty, criteria.ExchangeRate);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Same order as Child_Create: identity fields and lists first, then the row values, then a
        /// single rule check over the loaded state.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Reads the current reader row by column name, so every named column must be present in
        /// the result set. PastReplaced goes through Convert.ToBoolean, so a bit, an integer 1 or
        /// 0, or a true/false string all load as a bool.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetId"));
            LoadProperty(BudgetFixedFeeIdProperty, reader.GetGuid("BudgetFixedFeeId"));
            LoadProperty(DeliverableAmountProperty, reader.GetDecimal("DeliverableAmount"));
            // The reader column name BudgetFixedFeeDate differs from the property name
            // FixedFeeDate.
            LoadProperty(FixedFeeDateProperty, reader.GetSmartDate("BudgetFixedFeeDate"));
            LoadProperty(FiscalYearIdProperty, reader.GetGuid("FiscalYearId"));
            LoadProperty(FiscalPeriodIdProperty, reader.GetGuid("FiscalPeriodId"));
            LoadProperty(PeriodProperty, reader.GetString("Period"));
            // A DateTime is always wrapped here, which is why FPStartDate is non-null after a
            // fetch.
            LoadProperty(FPStartDateProperty, new SmartDate(reader.GetDateTime("FPStartDate")));
            LoadProperty(PastReplacedProperty, Convert.ToBoolean(reader.GetValue("PastReplaced")));
            LoadProperty(OrigDeliverableAmountProperty, reader.GetDecimal("OrigDeliverableAmount"));
            LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));
        }

        #region Child Insert
        /// <summary>
        /// Writes the ids, amount and exchange rate under the parent's transaction; FiscalYearId,
        /// Period, FixedFeeDate, FPStartDate and OrigDeliverableAmount are not inserted. The
        /// SqlDatabase instance is used only to build the command and add parameters.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase dbo = CPUtilities.CreateDatabase();

            StringBuilder SQLString = new StringBuilder();
            SQLString.Append("INSERT INTO [~BudgetWrkFFFiscalPeriods] ");
            SQLString.Append("([BudgetId],[BudgetFixedFeeId],[FiscalPeriodId],[DeliverableAmount],[PastReplaced], [ExchangeRate]) ");
            // PastReplaced is a literal 0, so a new row is never inserted as replaced.
            SQLString.Append("VALUES(@BudgetId,@BudgetFixedFeeId,@FiscalPeriodId,@DeliverableAmount, 0, @ExchangeRate) ");
            // GlobalContext must hold LoggedInUser as a GUID string; a missing entry gives a
            // NullReferenceException on ToString and a malformed one a FormatException from the
            // Guid constructor, before any SQL runs. BudgetId goes to ParseQueryForTempDb as well
            // as into the @BudgetId parameter.
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dbo, Albezo.CommonServices.Extensions.TempDbUtility.ParseQueryForTempDb(SQLString.ToString(), new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                // The command is tied to the transaction's own connection so the insert commits or
                // rolls back together with the other children saved in the same parent save.
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;
                dbo.AddInParameter(dbCommand, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));
                dbo.AddInParameter(dbCommand, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                dbo.AddInParameter(dbCommand, "@DeliverableAmount", DbType.Decimal, ReadProperty(DeliverableAmountProperty));
                dbo.AddInParameter(dbCommand, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
                // Parameters are bound by name, so @BudgetId being added last does not matter to
                // the VALUES list.
                dbo.AddInParameter(dbCommand, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                dbCommand.ExecuteNonQuery();
            }
        }


        #endregion
        #region Child Update
        /// <summary>
        /// Rewrites only DeliverableAmount, ExchangeRate and PastReplaced. Rows are matched on
        /// BudgetFixedFeeId plus FiscalPeriodId using their current values; BudgetId is not in the
        /// WHERE clause and serves only for ParseQueryForTempDb.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase dbo = CPUtilities.CreateDatabase();
            StringBuilder SQLString = new StringBuilder();

            SQLString.Append("UPDATE [~BudgetWrkFFFiscalPeriods] ");
            // Unlike insert, PastReplaced is taken from the property, so a true value set in
            // memory is saved here.
            SQLString.Append("SET [DeliverableAmount] = @DeliverableAmount, ExchangeRate=@ExchangeRate, PastReplaced=@PastReplaced  ");
            // If more than one row shares this fixed-fee and period pair, all of them receive the
            // new values; if none match, nothing is written and no error is raised.
            SQLString.Append("WHERE BudgetFixedFeeId = @BudgetFixedFeeId AND FiscalPeriodId = @FiscalPeriodId ");
            // Same LoggedInUser requirement as in Child_Insert: the entry must exist and parse as
            // a GUID.
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dbo, Albezo.CommonServices.Extensions.TempDbUtility.ParseQueryForTempDb(SQLString.ToString(), new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                // Runs on the parent's connection and transaction so it joins the same unit of
                // work as the other child saves.
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                dbo.AddInParameter(dbCommand, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));
                dbo.AddInParameter(dbCommand, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                dbo.AddInParameter(dbCommand, "@DeliverableAmount", DbType.Decimal, ReadProperty(DeliverableAmountProperty));
                dbo.AddInParameter(dbCommand, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
                dbo.AddInParameter(dbCommand, "@PastReplaced", DbType.Boolean, ReadProperty(PastReplacedProperty));
                dbCommand.ExecuteNonQuery();
            }
        }
        #endregion


        #region Child DeleteSelf
        /// <summary>
        /// CSLA calls this for entities removed from the parent list that were not new. Rows are
        /// matched on the same key pair as Child_Update, so every row with that fixed-fee and
        /// period pair is deleted.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase dbo = CPUtilities.CreateDatabase();
            StringBuilder SQLString = new StringBuilder();

            SQLString.Append("DELETE FROM [~BudgetWrkFFFiscalPeriods] ");
            SQLString.Append("WHERE [BudgetFixedFeeId] = @BudgetFixedFeeId AND [FiscalPeriodId] = @FiscalPeriodId ");
            // BudgetId is needed only to build the query text here; it is not a parameter of the
            // DELETE.
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dbo, Albezo.CommonServices.Extensions.TempDbUtility.ParseQueryForTempDb(SQLString.ToString(), new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                // Shares the parent's transaction, so the delete is undone if a later child save
                // in the same transaction fails.
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;
                dbo.AddInParameter(dbCommand, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));
                dbo.AddInParameter(dbCommand, "@FiscalPeriodId", DbType.Guid, ReadProperty(FiscalPeriodIdProperty));
                dbCommand.ExecuteNonQuery();
            }
        }
        #endregion



        #endregion

        #region Criteria Classes
        /// <summary>
        /// Carries a budget id, billing office id, resource id and an XML string for a data portal
        /// call; its properties use ReadProperty and LoadProperty, which skip authorization and
        /// rule checks.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaUpdateFromGrid : CPCriteriaBase<CriteriaUpdateFromGrid>
        {
            internal static PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
            internal System.Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal static PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }

            /// <summary>
            /// Parameterless constructor kept for the data portal and serialization.
            /// </summary>
            internal CriteriaUpdateFromGrid()
            { }
            internal CriteriaUpdateFromGrid(Guid BudgetId, Guid fpBillingOfficeId, Guid resourceId, string sXML)
            {
                this.BudgetId = BudgetId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.ResourceId = resourceId;
                this.sXML = sXML;
            }
        }
        [Serializable()]

        protected internal class CriteriaInsertTmpFixedFees : CPCriteriaBase<CriteriaInsertTmpFixedFees>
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

            internal static PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }
            /// <summary>
            /// The flag given to InsertTmpFixedFees as fpChanged.
            /// </summary>
            internal static PropertyInfo<bool> FPChangedProperty = RegisterProperty<bool>(c => c.FPChanged);
            internal bool FPChanged
            {
                get { return ReadProperty(FPChangedProperty); }
                set { LoadProperty(FPChangedProperty, value); }
            }

            internal CriteriaInsertTmpFixedFees()
            { }
            /// <summary>
            /// The argument order here is resource id then billing office id; InsertTmpFixedFees
            /// reorders its own arguments to match.
            /// </summary>
            internal CriteriaInsertTmpFixedFees(Guid BudgetId, Guid resourceId, Guid fpBillingOfficeId, bool fpChanged)
            {
                this.BudgetId = BudgetId;
                this.UserResourceId = resourceId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.FPChanged = fpChanged;
            }
        }
        [Serializable()]

        protected internal class CriteriaOverrideFiscalPeriods : CPCriteriaBase<CriteriaOverrideFiscalPeriods>
        {
            internal static PropertyInfo<System.Guid> BudgetFixedFeeIdProperty = RegisterProperty<System.Guid>(c => c.BudgetFixedFeeId);
            internal System.Guid BudgetFixedFeeId
            {
                get { return ReadProperty(BudgetFixedFeeIdProperty); }
                set { LoadProperty(BudgetFixedFeeIdProperty, value); }
            }
            internal static PropertyInfo<string> sXMLProperty = RegisterProperty<string>(c => c.sXML);
            internal string sXML
            {
                get { return ReadProperty(sXMLProperty); }
                set { LoadProperty(sXMLProperty, value); }
            }
            /// <summary>
            /// The only constructor takes both values; there is no parameterless overload in this
            /// class.
            /// </summary>
            internal CriteriaOverrideFiscalPeriods(Guid BudgetFixeFeeId, string xml)
            {
                BudgetFixedFeeId = BudgetFixeFeeId;
                sXML = xml;
            }


        }
        /// <summary>
        /// Input to Child_Create: the fixed-fee, budget and fiscal-period ids plus the exchange
        /// rate copied into a new entity.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFixedFeeFiscalPeriodEntity : CPCriteriaBase<CriteriaCreateFixedFeeFiscalPeriodEntity>
        {
            internal static PropertyInfo<System.Guid> BudgetFixedFeeIdProperty = RegisterProperty<System.Guid>(c => c.BudgetFixedFeeId);
            internal System.Guid BudgetFixedFeeId
            {
                get { return ReadProperty(BudgetFixedFeeIdProperty); }
                set { LoadProperty(BudgetFixedFeeIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
            internal System.Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> FiscalPeriodIdProperty = RegisterProperty<System.Guid>(c => c.FiscalPeriodId);
            internal System.Guid FiscalPeriodId
            {
                get { return ReadProperty(FiscalPeriodIdProperty); }
                set { LoadProperty(FiscalPeriodIdProperty, value); }
            }

            internal static PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
            internal decimal ExchangeRate
            {
                get { return ReadProperty(ExchangeRateProperty); }
                set { LoadProperty(ExchangeRateProperty, value); }
            }

            internal CriteriaCreateFixedFeeFiscalPeriodEntity() { }

            /// <summary>
            /// Arguments are stored in the order given; Child_Create copies each one into the
            /// property of the same name.
            /// </summary>
            internal CriteriaCreateFixedFeeFiscalPeriodEntity(Guid BudgetFixedFeeId, Guid BudgetId, Guid FiscalPeriodId, decimal ExchangeRate)
            {
                this.BudgetFixedFeeId = BudgetFixedFeeId;
                this.BudgetId = BudgetId;
                this.FiscalPeriodId = FiscalPeriodId;
                this.ExchangeRate = ExchangeRate;
            }
        }
        #endregion
    }

}
