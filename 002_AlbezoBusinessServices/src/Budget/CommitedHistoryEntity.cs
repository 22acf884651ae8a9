/*
 * Represents one row of the RevisionCommitedHistory table as a CSLA child object, recording
 * whether a budget revision was committed, when, and by whom. A new instance gets a fresh
 * RevisionCommitedHistoryId and takes its budget, revision and revision number either from a
 * parent RevisionEntity or from an explicit CriteriaCreateHistory. A fetched instance is loaded
 * column by column from the current row of a shared data reader. Saving goes through the owning
 * list, which supplies an open transaction to Child_Insert; the insert stamps ChangedBy with the
 * logged-in user and ChangeDate with the database server's clock.
 */
using System;
using System.Data;
using System.Linq;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Text;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.BusinessServices.Budget;

namespace Albezo.BusinessServices.Budget
{
    [Serializable]
    public class CommitedHistoryEntity : CPBusinessBase<CommitedHistoryEntity>
    {
        public static readonly PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
        public System.Guid BudgetId
        {
            get { return GetProperty(BudgetIdProperty); }
            set { SetProperty(BudgetIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(c => c.RevisionId);
        public System.Guid RevisionId
        {
            get { return GetProperty(RevisionIdProperty); }
            set { SetProperty(RevisionIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> RevisionCommitedHistoryIdProperty = RegisterProperty<Guid>(c => c.RevisionCommitedHistoryId);
        public Guid RevisionCommitedHistoryId
        {
            get { return GetProperty(RevisionCommitedHistoryIdProperty); }
            set { SetProperty(RevisionCommitedHistoryIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Boolean> CommitedProperty = RegisterProperty<System.Boolean>(c => c.Commited);
        public System.Boolean Commited
        {
            get { return GetProperty(CommitedProperty); }
            set { SetProperty(CommitedProperty, value); }
        }

        /// <summary>
        /// A SmartDate can hold an empty database value. On insert the column is written by
        /// GETDATE(), not from this property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ChangeDateProperty = RegisterProperty<SmartDate>(c => c.ChangeDate);
        public SmartDate ChangeDate
        {
            get { return GetProperty(ChangeDateProperty); }
            set { SetProperty(ChangeDateProperty, value); }
        }


        /// <summary>
        /// Holds the user's id together with display names. Only the Id is written on insert; Name
        /// and AlternateName come from the Resources join when the row is fetched.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> ChangedByProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.ChangedBy);
        public IdentityField<System.Guid> ChangedBy
        {
            get { return GetProperty(ChangedByProperty); }
            set { SetProperty(ChangedByProperty, value); }
        }

        /// <summary>
        /// Nullable because the RevisionNum column is read with a nullable getter and may be NULL.
        /// </summary>
        public static readonly PropertyInfo<int?> RevisionNumProperty = RegisterProperty<int?>(c => c.RevisionNum);
        public int? RevisionNum
        {
            get { return GetProperty(RevisionNumProperty); }
            set { SetProperty(RevisionNumProperty, value); }
        }

        /// <summary>
        /// Setting DisableIEditableObject turns off CSLA's IEditableObject handling, so BeginEdit,
        /// CancelEdit and EndEdit calls from data binding do not snapshot or restore property
        /// values.
        /// </summary>
        public CommitedHistoryEntity()
        {
            this.DisableIEditableObject = true;
        }

        /// <summary>
        /// The caller's Read loop must already have advanced the reader to a row. The data portal
        /// routes this call to Child_Fetch, which reads only that current row.
        /// </summary>
        internal static CommitedHistoryEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CommitedHistoryEntity>(reader);
        }

        #region Criteria

        /// <summary>
        /// Carries the explicit identifiers for the second Child_Create overload. Its properties
        /// use ReadProperty and LoadProperty, which bypass authorization and rule checks.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateHistory : CPCriteriaBase<CriteriaCreateHistory>
        {
            internal static PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
            internal System.Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(c => c.RevisionId);
            internal System.Guid RevisionId
            {
                get { return ReadProperty(RevisionIdProperty); }
                set { LoadProperty(RevisionIdProperty, value); }
            }

            internal static PropertyInfo<System.Int32?> RevisionNumProperty = RegisterProperty<System.Int32?>(c => c.RevisionNum);
            internal System.Int32? RevisionNum
            {
                get { return ReadProperty(RevisionNumProperty); }
                set { LoadProperty<System.Int32?>(RevisionNumProperty, value); }
            }

            internal CriteriaCreateHistory()
            { /* require use of factory method */ }

            internal CriteriaCreateHistory(System.Guid budgetId, System.Guid revisionId, Int32? revisionNum)
            {
                BudgetId = budgetId;
                RevisionId = revisionId;
                RevisionNum = revisionNum;
            }
        }


        #endregion Criteria

        #region Child Factory Methods

        protected void InitializeLists()
        {
        }

        #endregion CommitedHistoryEntity

        #region Data Access

        /// <summary>
        /// Reached from the list's parameterless NewItem, which passes the list's parent. When that
        /// value is a RevisionEntity, its budget id, revision id and revision number are copied.
        /// For any other object, or null, only the new history id is loaded.
        /// </summary>
        protected void Child_Create(SingleCriteria<CommitedHistoryEntity, object> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            // set parent properties
            LoadProperty<System.Guid>(RevisionCommitedHistoryIdProperty, Guid.NewGuid());

            RevisionEntity rev = criteria.Value as RevisionEntity;
            if (rev != null)
            {
                LoadProperty<System.Guid>(BudgetIdProperty, rev.BudgetId);
                LoadProperty<System.Guid>(RevisionIdProperty, rev.RevisionId);
                LoadProperty<Int32?>(RevisionNumProperty, rev.RevisionNum);
            }

            // LoadProperty does not run rules, so the rules are checked once after all loads. This
            // keeps the broken-rule state in line with the copied values.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Does the same initialization as the other overload, but the ids come straight from the
        /// criteria, so no parent object is needed.
        /// </summary>
        protected void Child_Create(CommitedHistoryEntity.CriteriaCreateHistory criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            // set parent properties
            LoadProperty<System.Guid>(RevisionCommitedHistoryIdProperty, Guid.NewGuid());

            LoadProperty<System.Guid>(BudgetIdProperty, criteria.BudgetId);
            LoadProperty<System.Guid>(RevisionIdProperty, criteria.RevisionId);
            LoadProperty<Int32?>(RevisionNumProperty, criteria.RevisionNum);

            BusinessRules.CheckRules();
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();

            // information about this child object
            Fetch(reader);

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// These column names must match the list's SELECT. ChangedBy is built from the ChangedBy,
        /// Name and AlternateName columns, and the last two come from the Resources join.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty<System.Guid>(BudgetIdProperty, reader.GetGuid("BudgetId"));
            LoadProperty<System.Guid>(RevisionIdProperty, reader.GetGuid("RevisionId"));
            LoadProperty<Guid>(RevisionCommitedHistoryIdProperty, reader.GetGuid("RevisionCommitedHistoryId"));
            LoadProperty<System.Boolean>(CommitedProperty, reader.GetBoolean("Commited"));
            LoadProperty<SmartDate>(ChangeDateProperty, reader.GetSmartDate("ChangeDate"));
            LoadProperty<IdentityField<System.Guid>>(ChangedByProperty, reader.GetIdentityField("ChangedBy", "Name", "AlternateName"));
            LoadProperty<Int32?>(RevisionNumProperty, reader.GetNullableInt32("RevisionNum"));
        }

        /// <summary>
        /// Runs for new items when the list saves, inside the transaction opened by the list's
        /// DataPortal_Update.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            // LoggedInUser must be present in GlobalContext and hold a Guid string. A missing or
            // malformed value throws here, before any SQL runs.
            LoadProperty<IdentityField<System.Guid>>(ChangedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            var database = CPUtilities.CreateDatabase();

            // insert SQL string
            StringBuilder sqlCommand = new StringBuilder();
            sqlCommand.Append("INSERT INTO RevisionCommitedHistory (");
            sqlCommand.Append("    BudgetId, ");
            sqlCommand.Append("    RevisionId, ");
            sqlCommand.Append("    RevisionNum, ");
            sqlCommand.Append("    RevisionCommitedHistoryId, ");
            sqlCommand.Append("    Commited, ");
            sqlCommand.Append("    ChangeDate, ");
            sqlCommand.Append("    ChangedBy   ");
            sqlCommand.Append(") ");
            sqlCommand.Append("    VALUES (");
            sqlCommand.Append("        @BudgetId, ");
            sqlCommand.Append("        @RevisionId, ");
            sqlCommand.Append("        @RevisionNum, ");
            sqlCommand.Append("        @RevisionCommitedHistoryId, ");
            sqlCommand.Append("        @Commited, ");
            // ChangeDate comes from the database server's clock at insert time, so the ChangeDate
            // property is neither sent nor refreshed.
            sqlCommand.Append("        GETDATE(), ");
            sqlCommand.Append("        @ChangedBy ");
            sqlCommand.Append(")");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sqlCommand.ToString()))
            {
                // Attaching the command to both the transaction's connection and the transaction
                // itself makes the insert commit or roll back with the rest of the save.
                command.Connection = tx.Connection;
                command.Transaction = tx;

                database.AddInParameter(command, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                database.AddInParameter(command, "@RevisionId", DbType.Guid, ReadProperty(RevisionIdProperty));
                database.AddInParameter(command, "@RevisionNum", DbType.Int32, ReadProperty(RevisionNumProperty));
                database.AddInParameter(command, "@RevisionCommitedHistoryId", DbType.Guid, ReadProperty(RevisionCommitedHistoryIdProperty));
                database.AddInParameter(command, "@Commited", DbType.Boolean, ReadProperty(CommitedProperty));
                // Only the Id of ChangedBy is stored. The names are resolved by joining Resources
                // when the row is read.
                database.AddInParameter(command, "@ChangedBy", DbType.Guid, ReadProperty(ChangedByProperty).Id);

                command.ExecuteNonQuery();
            }

            // update child objects
            FieldManager.UpdateChildren(tx);
        }

        protected void Child_Update(DbTransaction tx)
        {
        }

        protected void Child_DeleteSelf(DbTransaction tx)
        {
        }

        #endregion #region Data Access

    }
}
