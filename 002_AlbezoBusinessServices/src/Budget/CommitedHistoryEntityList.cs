/*
 * Holds the committed-history entries of a budget revision. It works either as a root list loaded
 * by revision id or as a child list filled from a reader supplied by a parent. Items are added
 * through NewItem, which builds an entity from the list's parent or from explicit ids. Saving runs
 * in DataPortal_Update, which opens a connection and transaction and hands the transaction to
 * CSLA's child update, so each new entity's Child_Insert writes its row inside it; an exception
 * rolls the whole save back.
 */
using System;
using System.Data;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data.SqlClient;
using System.Reflection;
using System.Linq;
using System.Linq.Expressions;
using System.Text;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Budget
{
    [Serializable]
    public class CommitedHistoryEntityList : CPBusinessListBase<CommitedHistoryEntityList, CommitedHistoryEntity>
    {
        #region Business Methods

        #endregion Business Methods

        #region Child Factory Methods

        /// <summary>
        /// Passes the list's Parent to the entity, which copies the ids only when that parent is a
        /// RevisionEntity.
        /// </summary>
        public CommitedHistoryEntity NewItem()
        {
            var newItem = DataPortal.CreateChild<CommitedHistoryEntity>(new SingleCriteria<CommitedHistoryEntity, object>(this.Parent));
            this.Add(newItem);
            return newItem;
        }

        /// <summary>
        /// Use this when no RevisionEntity parent is available; the given ids are stored unchanged.
        /// </summary>
        public CommitedHistoryEntity NewItem(System.Guid budgetId, System.Guid revisionId, Int32? revisionNum)
        {
            var newItem = DataPortal.CreateChild<CommitedHistoryEntity>(new CommitedHistoryEntity.CriteriaCreateHistory(budgetId, revisionId, revisionNum));
            this.Add(newItem);
            return newItem;
        }


        internal static CommitedHistoryEntityList NewList()
        {
            return new CommitedHistoryEntityList();
        }

        /// <summary>
        /// The reader must be positioned before its first row, because Child_Fetch consumes every
        /// remaining row.
        /// </summary>
        internal static CommitedHistoryEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CommitedHistoryEntityList>(reader);
        }

        #endregion Child Factory Methods

        #region Root Factory Methods

        public static CommitedHistoryEntityList GetCommitedHistoryList(System.Guid revisionId)
        {
            return DataPortal.Fetch<CommitedHistoryEntityList>(new CriteriaGetCommitedHistory(revisionId));
        }

        #endregion Root Factory Methods

        #region Criteria

        [Serializable]
        protected internal class CriteriaGetCommitedHistory : CPCriteriaBase<CriteriaGetCommitedHistory>
        {
            internal static PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(c => c.RevisionId);
            internal System.Guid RevisionId
            {
                get { return ReadProperty(RevisionIdProperty); }
                set { LoadProperty(RevisionIdProperty, value); }
            }

            internal CriteriaGetCommitedHistory()
            { /* require use of factory method */ }

            internal CriteriaGetCommitedHistory(System.Guid revisionId)
            {
                RevisionId = revisionId;
            }
        }


        #endregion Criteria

        #region Data Access

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Suppressing list-changed events avoids one notification per added row; they are
            // switched back on after the loop.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(CommitedHistoryEntity.GetItem(reader));
            }
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetCommitedHistory criteria)
        {

            var database = CPUtilities.CreateDatabase();

            // select SQL string
            StringBuilder sqlCommand = new StringBuilder();
            sqlCommand.Append("     SELECT  h.Commited, ");
            sqlCommand.Append("			h.ChangeDate, ");
            sqlCommand.Append("			r.name, ");
            sqlCommand.Append("			r.AlternateName, ");
            sqlCommand.Append("			h.BudgetId, ");
            sqlCommand.Append("			h.RevisionId, ");
            sqlCommand.Append("			h.RevisionNum, ");
            sqlCommand.Append("			h.RevisionCommitedHistoryId, ");
            sqlCommand.Append("			h.ChangeDate, ");
            sqlCommand.Append("			h.ChangedBy ");
            // NOLOCK reads without shared locks, so rows from uncommitted transactions can appear.
            // The INNER JOIN drops any history row whose ChangedBy has no matching Resources row.
            // Results are ordered oldest ChangeDate first.
            sqlCommand.Append("	FROM RevisionCommitedHistory h  WITH (NOLOCK) ");
            sqlCommand.Append("	INNER JOIN Resources r  WITH (NOLOCK) ON h.ChangedBy = r.ResourceId ");
            sqlCommand.Append("	WHERE h.RevisionId = @RevisionId ");
            sqlCommand.Append("	ORDER BY h.ChangeDate ");


            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sqlCommand.ToString()))
            {
                database.AddInParameter(command, "@RevisionId", DbType.Guid, criteria.RevisionId);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(CommitedHistoryEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// CSLA's Child_Update walks the items and calls the matching child method with tx, so new
        /// entities run their INSERT inside this one transaction.
        /// </summary>
        protected override void DataPortal_Update()
        {
            using (var dbConnection = CPUtilities.CreateDatabase().CreateConnection() as SqlConnection)
            {
                dbConnection.Open();
                DbTransaction tx = dbConnection.BeginTransaction();
                try
                {
                    this.Child_Update(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    // Rolling back before rethrowing discards every row inserted so far in this
                    // save, and the caller still receives the original exception.
                    tx.Rollback();
                    throw;
                }
                // Need to close to return connection to pool
                dbConnection.Close();
            }

        }

        #endregion #region Data Access

    }

}
