/*
 * Keeps the status history rows of one opportunity as a CSLA list of StatusHistoryEntity.
 * GetStatusHistoryList is the root path: DataPortal_Fetch runs a parameterized SELECT for one
 * opportunity and turns each row into an item through StatusHistoryEntity.GetItem. GetList is the
 * child path, for a parent that already holds a reader over matching rows. Both NewItem overloads
 * add unsaved entries, and DataPortal_Update saves the list as a root inside one transaction.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Opportunity
{
    #region Business Object

    [Serializable]
    public class StatusHistoryEntityList : CPBusinessListBase<StatusHistoryEntityList, StatusHistoryEntity>
    {
        #region Factory Methods
        /// <summary>
        /// Create a blank status history list.
        /// </summary>
        internal static StatusHistoryEntityList NewList()
        {
            return new StatusHistoryEntityList();
        }

        /// <summary>
        /// Create a StatusHistoryEntityList from a CPSafeDataReader
        /// </summary>
        internal static StatusHistoryEntityList GetList(CPSafeDataReader reader)
        {
            // FetchChild runs Child_Fetch below, which reads every remaining row of the reader
            // into items.
            return DataPortal.FetchChild<StatusHistoryEntityList>(reader);
        }

        /// <summary>
        /// Gets the status history of an opportunity
        /// </summary>
        /// <param name="opportunityId">Guid opportunityId</param>
        /// <returns>StatusHistoryEntityList</returns>
        public static StatusHistoryEntityList GetStatusHistoryList(Guid opportunityId)
        {
            return DataPortal.Fetch<StatusHistoryEntityList>(new CriteriaGetStatusHistory(opportunityId));
        }
        #endregion
        public StatusHistoryEntity NewItem()
        {

            // The parent is passed as a plain object. StatusHistoryEntity copies the ids only when
            // the parent is an OpportunityEntity; otherwise both ids stay Guid.Empty.
            StatusHistoryEntity entity = Csla.DataPortal.CreateChild<StatusHistoryEntity>(new SingleCriteria<StatusHistoryEntity, object>(this.Parent));
            this.Add(entity);
            return entity;
        }

        public StatusHistoryEntity NewItem(Guid customerId, Guid opportunityId)
        {
            // This overload suits a caller that knows both ids but has no OpportunityEntity
            // parent.
            StatusHistoryEntity entity = Csla.DataPortal.CreateChild<StatusHistoryEntity>(new StatusHistoryEntity.CriteriaCreateHistory(customerId, opportunityId));
            this.Add(entity);
            return entity;
        }

        #region Data Access - Child

        /// <summary>
        /// Load with existing data (child portion).
        /// </summary>
        /// <param name="reader">Data reader.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Events are off during the bulk add, so listeners get no notification per row.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(StatusHistoryEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }


        /// <summary>
        /// Loads a StatusHistoryEntityList object from the database
        /// </summary>
        /// <param name="criteria">CriteriaGetStatusHistory</param>
        protected void DataPortal_Fetch(CriteriaGetStatusHistory criteria)
        {
            var db = CPUtilities.CreateDatabase();
            var queryBuilder = new StringBuilder();
            // The column list supplies every name StatusHistoryEntity.Fetch reads. The status
            // description is aliased to StatusDescription, and the resource's name and
            // AlternateName feed ChangedBy.
            queryBuilder.Append("     SELECT  oh.Status, ");
            queryBuilder.Append("\t\t\toh.ChangeDate, ");
            queryBuilder.Append("\t\t\tr.name, ");
            queryBuilder.Append("\t\t\tr.AlternateName, ");
            queryBuilder.Append("\t\t\tos.Description StatusDescription, ");
            queryBuilder.Append("\t\t\toh.CustomerId, ");
            queryBuilder.Append("\t\t\toh.OpportunityId, ");
            queryBuilder.Append("\t\t\toh.OpportunityStatusHistoryId, ");
            queryBuilder.Append("\t\t\toh.Probability, ");
            queryBuilder.Append("\t\t\toh.ChangeDate, ");
            queryBuilder.Append("\t\t\toh.ChangedBy ");
            // NOLOCK reads without shared locks, so rows from uncommitted transactions can be
            // returned.
            queryBuilder.Append("\tFROM OpportunityStatusHistory oh  WITH (NOLOCK) ");
            // All three joins are inner joins. A history row is left out if its ChangedBy has no
            // Resources row, its Status has no OpportunityStatus code, or its opportunity has no
            // Opportunity row.
            queryBuilder.Append("\tINNER JOIN Resources r  WITH (NOLOCK) ON oh.ChangedBy = r.ResourceId ");
            queryBuilder.Append("\tINNER JOIN OpportunityStatus os  WITH (NOLOCK) ON oh.Status = os.Code ");
            queryBuilder.Append("\tINNER JOIN Opportunity o WITH (NOLOCK) ON o.OpportunityId = oh.OpportunityId ");
            queryBuilder.Append("\tWHERE oh.OpportunityId = @OpportunityId ");
            // Ascending ChangeDate puts the oldest change first.
            queryBuilder.Append("\tORDER BY oh.ChangeDate ");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, queryBuilder.ToString()))
            {
                // The opportunity id is bound as a parameter, not concatenated into the SQL text.
                db.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(StatusHistoryEntity.GetItem(reader));
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }

        protected override void DataPortal_Update()
        {
            // Here we start a connection and begin a transaction so that everything updates together. If the main record fails, the 
            // commit is not performed.
            var db = CPUtilities.CreateDatabase();
            using (var conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                // Items save through their child methods with this tx. Because the entity's
                // Child_Update and Child_DeleteSelf are empty, only new entries produce SQL.
                DbTransaction tx = conn.BeginTransaction();

                try
                {
                    // call child object update method with specified parms
                    Child_Update(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    // Rolls back any inserts already run under tx, then rethrows so the caller
                    // sees the original exception.
                    tx.Rollback();
                    throw;
                }
                conn.Close();
            }
        }




        #endregion

        #region Properties

        #endregion


        #region Criteria


        /// <summary>
        /// Criteria for get Status History.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetStatusHistory : Albezo.CommonServices.BO.CPCriteriaBase<CriteriaGetStatusHistory>
        {
            #region Properties

            /// <summary>
            /// OpportunityId.
            /// </summary>
            internal Guid OpportunityId
            {
                get
                {
                    return ReadProperty(OpportunityIdProperty);
                }
                set
                {
                    LoadProperty(OpportunityIdProperty, value);
                }
            }


            #endregion

            #region Factory Methods

            internal CriteriaGetStatusHistory()
            { /* do not allow use - must use factory method */
            }

            /// <summary>
            /// Factory Method
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            #endregion

            #region Constructor

            internal CriteriaGetStatusHistory(Guid opportunityId)
            {
                // The setter uses LoadProperty, so setting the id runs no rules and leaves the
                // criteria clean.
                this.OpportunityId = opportunityId;
            }
            #endregion
        }




        #endregion

    }
    #endregion
}
