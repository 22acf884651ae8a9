/*
 * Maps one row of the CampaignCostItem table to a CSLA business object and persists it. The static
 * factory methods hand a Guid criteria to DataPortal, which calls the matching DataPortal_ method.
 * Create only assigns the key, Fetch reads the row together with the creator and updater names
 * from Resources, and Insert and Update write inside a transaction and then drop the cached
 * name/value list. Delete first checks CampaignCosts and refuses when the item is in use. Insert,
 * Update and Delete read the current user id from ApplicationContext.GlobalContext under
 * "LoggedInUser", so that entry must hold a Guid string before any of them run.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.CPCache;

namespace Albezo.BusinessServices.Campaign
{
    [Serializable]
    public class CampaignCostItemEntity : CPBusinessBase<CampaignCostItemEntity>
    {

        /// <summary>
        /// Code is the row key: create sets it from the criteria, and fetch, update and delete use
        /// it in their WHERE clause or procedure argument, while the UPDATE statement never changes
        /// it.
        /// </summary>
        public static readonly PropertyInfo<Guid> CodeProperty = RegisterProperty<Guid>(p => p.Code);
        public Guid Code
        {
            get { return GetProperty(CodeProperty); }
            set { SetProperty(CodeProperty, value); }
        }

        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
        public string Name
        {
            get { return GetProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }

        /// <summary>
        /// CreatedOn and UpdatedOn have no setters and are loaded only by Fetch; insert and update
        /// let the database stamp GetDate() but do not read it back, so the object keeps its
        /// earlier values until it is fetched again.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

        /// <summary>
        /// Carries the creator id plus display names, which Fetch fills from the CreatedBy,
        /// CreatedByName and CreatedByAlternateName columns.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        /// <summary>
        /// Nullable because Fetch reads it with GetNullableIdentityField, so a row with no
        /// UpdatedBy value still loads.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        /// <summary>
        /// Deleted is written as an ordinary column by insert and update; the delete path never
        /// sets this property.
        /// </summary>
        public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(c => c.Deleted);
        public bool Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }

        #region Factory Methods

        /// <summary>
        /// In CSLA this turns off IEditableObject handling, so data binding does not start or
        /// cancel edits on the object by itself.
        /// </summary>
        public CampaignCostItemEntity()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Create a new CampaignCostItemEntity.
        /// </summary>
        public static CampaignCostItemEntity NewCampaignCostItem()
        {
            // The key is generated on the client here and first reaches the table when the object
            // is inserted.
            return DataPortal.Create<CampaignCostItemEntity>(new SingleCriteria<CampaignCostItemEntity, Guid>(Guid.NewGuid()));
        }

        /// <summary>
        /// Create a new CampaignCostItemEntity.
        /// </summary>
        public static CampaignCostItemEntity NewCampaignCostItem(Guid newCampaignCostItemEntityId)
        {
            // The caller chooses the Code; nothing here checks whether a row with that Code
            // already exists.
            return DataPortal.Create<CampaignCostItemEntity>(new SingleCriteria<CampaignCostItemEntity, Guid>(newCampaignCostItemEntityId));
        }

        /// <summary>
        /// Loads a CampaignCostItemEntity object from the given ID.
        /// </summary>
        /// <param name="id">The ID of the CampaignCostItemEntity to load.</param>
        /// <returns>A CampaignCostItemEntity object.</returns>
        public static CampaignCostItemEntity GetCampaignCostItem(Guid id)
        {
            // When no row matches, DataPortal_Fetch throws RecordNotFoundException, which reaches
            // the caller through the data portal.
            return DataPortal.Fetch<CampaignCostItemEntity>(new SingleCriteria<CampaignCostItemEntity, Guid>(id));
        }

        public static void DeleteCampaignCostItem(Guid id)
        {
            // Runs DataPortal_Delete, which throws RecordNotDeletedWarning instead of deleting
            // when any CampaignCosts row references the id.
            DataPortal.Delete<CampaignCostItemEntity>(new SingleCriteria<CampaignCostItemEntity, Guid>(id));
        }
        #endregion

        #region Initialize Lists

        /// <summary>
        /// Called by both create and fetch before properties are loaded; it currently sets up
        /// nothing.
        /// </summary>
        protected void InitializeLists()
        {

        }

        #endregion

        #region Data Access

        /// <summary>
        /// Create a new CampaignCostItemEntity object.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<CampaignCostItemEntity, Guid> criteria)
        {
            // Order matters: identity fields and lists are prepared first, then the key is loaded,
            // then rules run so they see the assigned Code.
            InitializeIdentityFields();

            InitializeLists();

            this.LoadProperty(CodeProperty, (criteria.Value));


            // Rules run against an object whose only loaded value is Code, so its validity
            // reflects an otherwise empty item.
            BusinessRules.CheckRules();
        }

        protected void DataPortal_Fetch(SingleCriteria<CampaignCostItemEntity, Guid> criteria)
        {
            InitializeIdentityFields();

            InitializeLists();

            // The SQL text is fixed; the only outside value enters through the @Code parameter.
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbSQL = new StringBuilder();

            sbSQL.Append("SELECT cci.Code, ");
            sbSQL.Append("       cci.Name, ");
            sbSQL.Append("       cci.CreatedOn, ");
            sbSQL.Append("       cci.CreatedBy, ");
            sbSQL.Append("       cci.UpdatedOn, ");
            sbSQL.Append("       cci.UpdatedBy, ");
            sbSQL.Append("       cci.Deleted, ");
            sbSQL.Append("       CB.Name          CreatedByName, ");
            sbSQL.Append("       CB.AlternateName CreatedByAlternateName, ");
            sbSQL.Append("       UB.Name          UpdatedByName, ");
            sbSQL.Append("       UB.AlternateName UpdatedByAlternateName ");
            sbSQL.Append("FROM   CampaignCostItem cci ");
            // Outer joins keep the cost item row even when CreatedBy or UpdatedBy has no matching
            // ResourceId, in which case the name columns come back null; NOLOCK reads Resources
            // without taking shared locks.
            sbSQL.Append("       LEFT OUTER JOIN Resources cb WITH (NOLOCK) ");
            sbSQL.Append("         ON cci.CreatedBy = cb.ResourceId ");
            sbSQL.Append("       LEFT OUTER JOIN Resources ub WITH (NOLOCK) ");
            sbSQL.Append("         ON cci.UpdatedBy = ub.ResourceId ");
            sbSQL.Append("WHERE  cci.Code = @Code ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sbSQL.ToString()))
            {
                database.AddInParameter(dbCommand, "@Code", DbType.Guid, criteria.Value);

                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    // Only the first row is read; any further rows with the same Code are ignored.
                    if (dr.Read())
                    {
                        Fetch(dr);
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }
                }
            }

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Column names must match the aliases in the Fetch SELECT, for example CreatedByName and
        /// UpdatedByAlternateName.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CodeProperty, reader.GetGuid("Code"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));

        }

        /// <summary>
        /// Insert a new CampaignCostItemEntity object in the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {

            // If "LoggedInUser" is missing, ToString fails on null, and if it is not a Guid string
            // the Guid constructor throws; either way this happens before any database work.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            // On insert the creator and the last updater are both the current user.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbSQL = new StringBuilder();

            sbSQL.Append("INSERT INTO  [CampaignCostItem] (");
            sbSQL.Append("             Code ");
            sbSQL.Append("            ,Name ");
            sbSQL.Append("            ,CreatedOn ");
            sbSQL.Append("            ,CreatedBy ");
            sbSQL.Append("            ,UpdatedOn ");
            sbSQL.Append("            ,UpdatedBy ");
            sbSQL.Append("            ,Deleted ");
            sbSQL.Append(") VALUES (");
            sbSQL.Append("             @Code ");
            sbSQL.Append("            ,@Name ");
            // Both timestamps come from the database server clock, not from the client.
            sbSQL.Append("            ,GetDate() ");
            sbSQL.Append("            ,@CreatedBy ");
            sbSQL.Append("            ,GetDate() ");
            sbSQL.Append("            ,@UpdatedBy ");
            sbSQL.Append("            ,@Deleted ");
            sbSQL.Append(")");
            
            // An explicit connection and transaction make the row insert and any child updates
            // commit or roll back together.
            using (SqlConnection conn = (SqlConnection)database.CreateConnection())
            {
                conn.Open();
                SqlTransaction cmdTransaction = conn.BeginTransaction();
                try
                {
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sbSQL.ToString()))
                    {
                        dbCommand.Connection = conn;
                        dbCommand.Transaction = cmdTransaction;

                        database.AddInParameter(dbCommand, "@Code", DbType.Guid, ReadProperty(CodeProperty));
                        database.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(NameProperty));
                        database.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        database.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        database.AddInParameter(dbCommand, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
                        dbCommand.ExecuteNonQuery();
                    }

                    // Children receive the same transaction, so their writes join this one.
                    FieldManager.UpdateChildren(cmdTransaction);

                    cmdTransaction.Commit();
                    // Runs only after a successful commit; the cached list is removed so the next
                    // read rebuilds it with this item included.
                    MemCache.CacheRemove(CacheKeys.CampaignCostItemNameValueList, CacheRegion.RemoteQuickReference, true);
                }
                catch (Exception)
                {
                    // The transaction is rolled back and the original exception is rethrown with
                    // its stack trace intact.
                    cmdTransaction.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// Update a CampaignCostItemEntity object in the database.
        /// </summary>
        protected override void DataPortal_Update()
        {

            // Only UpdatedBy is refreshed; CreatedBy and CreatedOn are neither changed here nor
            // included in the UPDATE.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbSQL = new StringBuilder();

            sbSQL.Append("UPDATE  [CampaignCostItem] ");
            sbSQL.Append("SET     Name = @Name ");
            sbSQL.Append("       ,UpdatedOn = GetDate() ");
            sbSQL.Append("       ,UpdatedBy = @UpdatedBy ");
            sbSQL.Append("       ,Deleted = @Deleted ");
            // If no row has this Code, the statement affects zero rows and nothing reports it,
            // because the ExecuteNonQuery result is not checked.
            sbSQL.Append("WHERE   Code = @Code ");
            
            using (SqlConnection conn = (SqlConnection)database.CreateConnection())
            {
                conn.Open();
                SqlTransaction cmdTransaction = conn.BeginTransaction();
                try
                {
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sbSQL.ToString()))
                    {
                        dbCommand.Connection = conn;
                        dbCommand.Transaction = cmdTransaction;

                        database.AddInParameter(dbCommand, "@Code", DbType.Guid, ReadProperty(CodeProperty));
                        database.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(NameProperty));
                        database.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        database.AddInParameter(dbCommand, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
                        dbCommand.ExecuteNonQuery();
                    }

                    FieldManager.UpdateChildren(cmdTransaction);

                    cmdTransaction.Commit();
                    // Runs after commit, as in insert, so a failed update leaves the cache
                    // untouched.
                    MemCache.CacheRemove(CacheKeys.CampaignCostItemNameValueList, CacheRegion.RemoteQuickReference, true);
                    
                }
                catch (Exception)
                {
                    cmdTransaction.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// Self deletes the CampaignCostItemEntity object from database.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Self-delete reuses DataPortal_Delete with the object's own Code, so both delete
            // paths run the same reference check.
            DataPortal_Delete(new SingleCriteria<CampaignCostItemEntity, Guid>(ReadProperty(CodeProperty)));
        }

        /// <summary>
        /// Delete the CampaignCostItemEntity object from database.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<CampaignCostItemEntity, Guid> criteria)
        {

            // The current user id is stored in UpdatedBy so it can be passed to the procedure as
            // @ResourceId.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbSQL = new StringBuilder();
            // Finds campaigns whose cost rows point at this item; any result blocks the delete.
            sbSQL.Append("SELECT DISTINCT CampaignId ");
            sbSQL.Append("FROM CampaignCosts ");
            sbSQL.Append("WHERE CampaignCostItemId = @CostItemid ");

            using (SqlConnection conn = (SqlConnection)database.CreateConnection())
            {
                conn.Open();

                try
                {
                    using (DbCommand dbSqlStringCommand = CPUtilities.GetSqlStringCommand(database, sbSQL.ToString()))
                    {
                        database.AddInParameter(dbSqlStringCommand, "@CostItemid", DbType.Guid, (criteria.Value));

                        using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbSqlStringCommand)))
                        {
                            if (dr.Read())
                            {
                                // Thrown before the procedure runs, so nothing is deleted when,
                                // for example, one campaign still lists this item.
                                throw new RecordNotDeletedWarning();
                            }

                            // The procedure runs on the opened connection without a transaction.
                            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(database, "daCampaignCostItem_Delete"))
                            {
                                dbCommand.Connection = conn;

                                database.AddInParameter(dbCommand, "@CampaignCostItemId", DbType.Guid, (criteria.Value));
                                database.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                                // The procedure reports through this one-byte output flag whether
                                // it deleted the row.
                                database.AddOutParameter(dbCommand, "@Deleted", DbType.Boolean, 1);
                                dbCommand.ExecuteNonQuery();

                                // The cache is dropped only when the procedure reports a delete; a
                                // false result leaves both the row and the cache as they were.
                                if (Convert.ToBoolean(database.GetParameterValue(dbCommand, "@Deleted")))
                                {
                                    MemCache.CacheRemove(CacheKeys.CampaignCostItemNameValueList, CacheRegion.RemoteQuickReference, true);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Every exception, including RecordNotDeletedWarning, still propagates to the
                    // caller.
                    throw ex;
                }
            }
        }

        #endregion
    }
}
