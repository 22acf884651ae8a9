/*
 * Represents one dated, named deliverable amount in a budget's fixed-fee schedule and saves it to
 * the [~BudgetWrkFixedFeeSchedule] table as a CSLA child object. An instance is either created by
 * Child_Create from a criteria object carrying four ids, or loaded by Child_Fetch from the reader
 * row that the owning list has already advanced to. When the parent saves, the data portal calls
 * the insert, update or delete-self method. Each of these builds SQL text, passes it through
 * ParseQueryForTempDb with the logged-in user's id and the budget id, and runs it on the caller's
 * transaction. The save methods use the Status column as a row-state code: inserts write I,
 * updates keep the current Status or write U when it is empty, and deletes either mark the row D
 * or remove it.
 */
using System;
using System.Data;
using Csla;
using Csla.Data;
using System.Text;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Extensions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Public setters go through SetProperty, while the data-access methods use LoadProperty, so
    /// loading from a reader or from criteria stores values without running rules or marking the
    /// object dirty.
    /// </summary>
    [Serializable]
    public class FixedFeeScheduleEntity : CPBusinessBase<FixedFeeScheduleEntity>
    {
        #region Business Rules

        protected override void AddBusinessRules()
        {
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
        }

        public FixedFeeScheduleEntity()
        {
            DisableIEditableObject = true;
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// Called once per row by the list's Child_Fetch. FetchChild creates the object and calls
        /// Child_Fetch with this reader, which reads whatever row the reader is on, so this must
        /// only be called after reader.Read() has returned true.
        /// </summary>
        internal static FixedFeeScheduleEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FixedFeeScheduleEntity>(reader);
        }

        #endregion

        #region Data Access

        #region Common Properties

        /// <summary>
        /// Primary key of the schedule row. It is stored in the BudgetFFScheduleId column and is
        /// the WHERE key for both the update and the delete.
        /// </summary>
        public static readonly PropertyInfo<Guid> BudgetFixedFeeScheduleIdProperty = RegisterProperty<Guid>(p => p.BudgetFixedFeeScheduleId);
        public Guid BudgetFixedFeeScheduleId
        {
            get { return GetProperty(BudgetFixedFeeScheduleIdProperty); }
            set { SetProperty(BudgetFixedFeeScheduleIdProperty, value); }
        }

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

        public static readonly PropertyInfo<Guid> BudgetFixedFeeIdProperty = RegisterProperty<Guid>(p => p.BudgetFixedFeeId);
        public Guid BudgetFixedFeeId
        {
            get { return GetProperty(BudgetFixedFeeIdProperty); }
            set { SetProperty(BudgetFixedFeeIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid?> FixedFeeIdProperty = RegisterProperty<Guid?>(p => p.FixedFeeId);
        public Guid? FixedFeeId
        {
            get { return GetProperty(FixedFeeIdProperty); }
            set { SetProperty(FixedFeeIdProperty, value); }
        }

        public static readonly PropertyInfo<decimal> DeliverableAmountProperty = RegisterProperty<decimal>(p => p.DeliverableAmount);
        public decimal DeliverableAmount
        {
            get { return GetProperty(DeliverableAmountProperty); }
            set { SetProperty(DeliverableAmountProperty, value); }
        }

        /// <summary>
        /// A SmartDate, so an empty date can be held. Insert and Update send its DBValue, which is
        /// a database null for an empty date rather than a minimum date.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> DeliverableDateProperty = RegisterProperty<SmartDate>(p => p.DeliverableDate);
        public SmartDate DeliverableDate
        {
            get { return GetProperty(DeliverableDateProperty); }
            set { SetProperty(DeliverableDateProperty, value); }
        }

        public static readonly PropertyInfo<string> DeliverableNameProperty = RegisterProperty<string>(p => p.DeliverableName);
        public string DeliverableName
        {
            get { return GetProperty(DeliverableNameProperty); }
            set { SetProperty(DeliverableNameProperty, value); }
        }

        public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(p => p.Status);
        public string Status
        {
            get { return GetProperty(StatusProperty); }
            set { SetProperty(StatusProperty, value); }
        }

        /// <summary>
        /// Written by both Insert and Update, alongside the deliverable amount.
        /// </summary>
        public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
        public decimal ExchangeRate
        {
            get { return GetProperty(ExchangeRateProperty); }
            set { SetProperty(ExchangeRateProperty, value); }
        }

        /// <summary>
        /// Only loaded by Fetch; none of the save statements in this class write this column.
        /// </summary>
        public static readonly PropertyInfo<decimal> OrigDeliverableAmountProperty = RegisterProperty<decimal>(c => c.OrigDeliverableAmount);
        public decimal OrigDeliverableAmount
        {
            get { return GetProperty(OrigDeliverableAmountProperty); }
            set { SetProperty(OrigDeliverableAmountProperty, value); }
        }

        /// <summary>
        /// Like ComparisonDeliverableDate, this is only loaded by Fetch; it is read with
        /// GetNullableDecimal, so a database null stays null instead of becoming zero.
        /// </summary>
        public static readonly PropertyInfo<decimal?> ComparisonDeliverableAmountProperty = RegisterProperty<decimal?>(p => p.ComparisonDeliverableAmount);
        public decimal? ComparisonDeliverableAmount
        {
            get { return GetProperty(ComparisonDeliverableAmountProperty); }
            set { SetProperty(ComparisonDeliverableAmountProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> ComparisonDeliverableDateProperty = RegisterProperty<SmartDate>(p => p.ComparisonDeliverableDate);
        public SmartDate ComparisonDeliverableDate
        {
            get { return GetProperty(ComparisonDeliverableDateProperty); }
            set { SetProperty(ComparisonDeliverableDateProperty, value); }
        }
        #endregion

        protected void InitializeLists()
        {
        }

        /// <summary>
        /// RunLocal lets the data portal run creation on the calling side without a server round
        /// trip. Only the four ids come from the criteria; every other property keeps its
        /// registered default until set, and Status stays unset until Child_Insert loads I.
        /// </summary>
        [RunLocal]
        protected void Child_Create(CriteriaCreateFixedFeeSchedule criteria)
        {
            this.InitializeIdentityFields();
            InitializeLists();
            LoadProperty(BudgetFixedFeeScheduleIdProperty, criteria.BudgetFixedFeeScheduleId);
            LoadProperty(BudgetIdProperty, criteria.BudgetId);
            LoadProperty(RevisionIdProperty, criteria.RevisionId);
            LoadProperty(BudgetFixedFeeIdProperty, criteria.BudgetFixedFeeId);
        }

        /// <summary>
        /// Resets identity fields and lists before copying the current reader row, so a fetched
        /// object starts from the same state as a created one.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
        }

        private void Fetch(CPSafeDataReader reader)
        {
            //fetch and load all child properties here
            LoadProperty(BudgetFixedFeeScheduleIdProperty, reader.GetGuid("BudgetFFScheduleId"));
            // The key above comes from the BudgetFFScheduleId column rather than a column named
            // after the property; the remaining columns match their property names.
            LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetId"));
            LoadProperty(RevisionIdProperty, reader.GetGuid("RevisionId"));
            LoadProperty(BudgetFixedFeeIdProperty, reader.GetGuid("BudgetFixedFeeId"));
            LoadProperty(FixedFeeIdProperty, reader.GetNullableGuid("FixedFeeId"));
            LoadProperty(DeliverableAmountProperty, reader.GetDecimal("DeliverableAmount"));
            LoadProperty(DeliverableDateProperty, reader.GetSmartDate("DeliverableDate"));
            LoadProperty(DeliverableNameProperty, reader.GetString("DeliverableName"));
            LoadProperty(StatusProperty, reader.GetString("Status"));
            LoadProperty(OrigDeliverableAmountProperty, reader.GetDecimal("OrigDeliverableAmount"));
            LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));
            LoadProperty(ComparisonDeliverableAmountProperty, reader.GetNullableDecimal("ComparisonDeliverableAmount"));
            LoadProperty(ComparisonDeliverableDateProperty, reader.GetSmartDate("ComparisonDeliverableDate"));
        }

        /// <summary>
        /// The data portal picks this overload when the save passes a FixedFeeEntity and a
        /// transaction. The parent is not used; the transaction-only overload does the work.
        /// </summary>
        private void Child_Insert(FixedFeeEntity parent, System.Data.Common.DbTransaction tx)
        {
            Child_Insert(tx);
        }

        private void Child_Insert(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();
            sbCommand.Append("INSERT INTO  [~BudgetWrkFixedFeeSchedule] ");
            sbCommand.Append("        (BudgetFFScheduleId,BudgetId,BudgetFixedFeeId,FixedFeeId,DeliverableAmount,DeliverableDate,DeliverableName,Status, ExchangeRate) ");
            sbCommand.Append(" VALUES (@BudgetFFScheduleId,@BudgetId,@BudgetFixedFeeId,@FixedFeeId,@DeliverableAmount,@DeliverableDate,@DeliverableName,@Status, @ExchangeRate)");

            string strQuery = sbCommand.ToString();

            // new Guid throws if LoggedInUser is missing from GlobalContext
            // (NullReferenceException from ToString) or is not a Guid string (FormatException),
            // and in either case nothing is inserted.
            using (var cmd = CPUtilities.GetSqlStringCommand(database, strQuery.ParseQueryForTempDb(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                // Both assignments are needed. The command must use the transaction's connection,
                // and ADO.NET refuses to run a command on a connection with an open local
                // transaction unless its Transaction is set. This way the insert commits or rolls
                // back together with the rest of the save.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                database.AddInParameter(cmd, "@BudgetFFScheduleId", DbType.Guid, ReadProperty(BudgetFixedFeeScheduleIdProperty));
                database.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                database.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));
                database.AddInParameter(cmd, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty));
                database.AddInParameter(cmd, "@DeliverableAmount", DbType.Decimal, ReadProperty(DeliverableAmountProperty));
                database.AddInParameter(cmd, "@DeliverableDate", DbType.DateTime, ReadProperty(DeliverableDateProperty).DBValue);
                database.AddInParameter(cmd, "@DeliverableName", DbType.String, ReadProperty(DeliverableNameProperty));
                database.AddInParameter(cmd, "@Status", DbType.String, 'I');
                database.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));

                cmd.ExecuteNonQuery();
                LoadProperty(StatusProperty, "I");
            }

            // update child objects
            FieldManager.UpdateChildren(this, tx);

        }

        private void Child_Update(FixedFeeEntity parent, System.Data.Common.DbTransaction tx)
        {
            Child_Update(tx);
        }


        /// <summary>
        /// Writes every saved column except the key, matched by BudgetFFScheduleId. The
        /// affected-row count from ExecuteNonQuery is ignored, so a key that matches no row raises
        /// no error.
        /// </summary>
        private void Child_Update(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sbCommand = new StringBuilder();
            sbCommand.Append("UPDATE  [~BudgetWrkFixedFeeSchedule] ");
            sbCommand.Append("SET     BudgetId = @BudgetId,BudgetFixedFeeId = @BudgetFixedFeeId,FixedFeeId = @FixedFeeId,DeliverableAmount = @DeliverableAmount ");
            sbCommand.Append("       ,DeliverableDate = @DeliverableDate,DeliverableName = @DeliverableName,Status = @Status, ExchangeRate=@ExchangeRate ");
            sbCommand.Append("WHERE   BudgetFFScheduleId = @BudgetFFScheduleId ");

            string strQuery = sbCommand.ToString(); ;

            using (var cmd = CPUtilities.GetSqlStringCommand(database, strQuery.ParseQueryForTempDb(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                database.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                database.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, ReadProperty(BudgetFixedFeeIdProperty));
                database.AddInParameter(cmd, "@FixedFeeId", DbType.Guid, ReadProperty(FixedFeeIdProperty));
                database.AddInParameter(cmd, "@DeliverableAmount", DbType.Decimal, ReadProperty(DeliverableAmountProperty));
                database.AddInParameter(cmd, "@DeliverableDate", DbType.DateTime, ReadProperty(DeliverableDateProperty).DBValue);
                database.AddInParameter(cmd, "@DeliverableName", DbType.String, ReadProperty(DeliverableNameProperty));
                var newStatus = ReadProperty(StatusProperty);
                string strStatus = newStatus;
                strStatus = string.IsNullOrEmpty(newStatus) ? "U" : strStatus;
                database.AddInParameter(cmd, "@Status", DbType.String, strStatus);
                // Parameters are bound by name, so their order here does not need to match the
                // order in the SQL text.
                database.AddInParameter(cmd, "@BudgetFFScheduleId", DbType.Guid, ReadProperty(BudgetFixedFeeScheduleIdProperty));
                database.AddInParameter(cmd, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));

                cmd.ExecuteNonQuery();
            }

            // update child objects
            FieldManager.UpdateChildren(this, tx);

        }

        private void Child_DeleteSelf(FixedFeeEntity parent, System.Data.Common.DbTransaction tx)
        {
            Child_DeleteSelf(tx);
        }


        /// <summary>
        /// The branch is chosen by the stored column, not the property. If the row's Status is
        /// anything other than I, the row is kept and marked D. If it is I, or NULL (the &lt;&gt;
        /// comparison is then not true), or there is no such row, the ELSE branch runs a DELETE,
        /// which removes nothing when the row is absent.
        /// </summary>
        private void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sbCommand = new StringBuilder();
            sbCommand.Append("IF EXISTS(SELECT TOP 1 1 FROM [~BudgetWrkFixedFeeSchedule] WITH (NOLOCK) WHERE BudgetFFScheduleId = @BudgetFFScheduleId AND Status <> 'I') ");
            sbCommand.Append("BEGIN ");
            sbCommand.Append("    UPDATE  [~BudgetWrkFixedFeeSchedule] ");
            sbCommand.Append("    SET Status='D' WHERE BudgetFFScheduleId = @BudgetFFScheduleId ");
            sbCommand.Append("END ");
            sbCommand.Append("ELSE ");
            sbCommand.Append("BEGIN ");
            sbCommand.Append("    DELETE [~BudgetWrkFixedFeeSchedule] WHERE BudgetFFScheduleId = @BudgetFFScheduleId ");
            sbCommand.Append("END ");
            string strQuery = sbCommand.ToString();

            using (var cmd = CPUtilities.GetSqlStringCommand(database, strQuery.ParseQueryForTempDb(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty(BudgetIdProperty), true)))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                // One parameter serves all three statements, since each one filters on
                // @BudgetFFScheduleId.
                database.AddInParameter(cmd, "@BudgetFFScheduleId", DbType.Guid, ReadProperty(BudgetFixedFeeScheduleIdProperty));
                cmd.ExecuteNonQuery();
            }

        }

        #region Criteria Classes
        /// <summary>
        /// Carries the four ids that Child_Create copies. It is protected internal so the list
        /// class can build one, and its setters use LoadProperty, so values are stored without rule
        /// checks.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFixedFeeSchedule : CPCriteriaBase<CriteriaCreateFixedFeeSchedule>
        {
            #region Business Methods

            internal static PropertyInfo<Guid> BudgetFixedFeeIdProperty = RegisterProperty<Guid>(c => c.BudgetFixedFeeId);
            internal Guid BudgetFixedFeeId
            {
                get { return ReadProperty(BudgetFixedFeeIdProperty); }
                set { LoadProperty(BudgetFixedFeeIdProperty, value); }
            }

            internal static PropertyInfo<Guid> BudgetFixedFeeScheduleIdProperty = RegisterProperty<Guid>(c => c.BudgetFixedFeeScheduleId);
            internal Guid BudgetFixedFeeScheduleId
            {
                get { return ReadProperty(BudgetFixedFeeScheduleIdProperty); }
                set { LoadProperty(BudgetFixedFeeScheduleIdProperty, value); }
            }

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

            internal CriteriaCreateFixedFeeSchedule() { /* Require new syntax */ }

            /// <summary>
            /// The new schedule id comes last in the argument list, after the three ids that
            /// NewItem takes from the parent.
            /// </summary>
            internal CriteriaCreateFixedFeeSchedule(Guid budgetFixedFeeId, Guid budgetId, Guid revisionId, Guid newBudgetFixedFeeScheduleId)
            {
                //Set criteria for Insert

                BudgetFixedFeeId = budgetFixedFeeId;
                BudgetId = budgetId;
                RevisionId = revisionId;
                BudgetFixedFeeScheduleId = newBudgetFixedFeeScheduleId;
            }
            #endregion
        }
        #endregion

        #endregion

    }
}
