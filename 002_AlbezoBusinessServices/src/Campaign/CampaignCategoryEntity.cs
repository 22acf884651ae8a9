/*
 * Represents one campaign category as a CSLA editable business object. Callers go through the
 * static factory methods, and DataPortal routes each one to the matching DataPortal_ handler
 * below. Fetch runs a stored procedure that returns two result sets: the category row, then its
 * campaigns. Insert and update build parameterized SQL text and run it in one transaction together
 * with child updates. Validation messages come from page content loaded when the rules are added.
 * Every committed write and every delete the database confirms removes the cached category
 * name-value list, and the acting user is read from the CSLA global context.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;

using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Campaign
{
    /// <summary>
    /// DataPortal serializes the object when it moves between client and server, so it must stay
    /// serializable.
    /// </summary>
    [Serializable]
    public class CampaignCategoryEntity : CPBusinessBase<CampaignCategoryEntity>
    {
        #region Business Methods

        #region property definitions
        /// <summary>
        /// Primary key. Create sets it from the criteria, Fetch loads it from the row, and update
        /// and delete use it to find the row.
        /// </summary>
        public static readonly PropertyInfo<Guid>
           CampaignCategoryIdProperty = RegisterProperty<Guid>(p => p.CampaignCategoryId);
        public Guid CampaignCategoryId
        {
            get { return GetProperty(CampaignCategoryIdProperty); }
            set { SetProperty(CampaignCategoryIdProperty, value); }
        }

        public static readonly PropertyInfo<string>
           NameProperty = RegisterProperty<string>(p => p.Name);
        public string Name
        {
            get { return GetProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }

        public static readonly PropertyInfo<string>
           DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// The value held here is never sent to the database, because insert and update both write
        /// the server's GetDate() instead.
        /// </summary>
        public static readonly PropertyInfo<SmartDate>
                                     CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>
        /// Carries the user id with display names. Only DBValue is written, while fetches fill all
        /// three parts from separate columns.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>>
                                     CreatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.CreatedBy);
        public IdentityField<Guid?> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate>
                                     UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>>
                                     UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        /// <summary>
        /// A stored flag that insert and update write as-is. It is separate from DataPortal
        /// deletion, which goes through the DeleteCampaignCategory procedure.
        /// </summary>
        public static readonly PropertyInfo<bool>
                       DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
        public bool Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }

        /// <summary>
        /// Read-only, with no setter. Only Fetch fills it, from the second result set, so a newly
        /// created category keeps the default value.
        /// </summary>
        public static readonly PropertyInfo<CampaignInfoList>
                               CampaignsProperty = RegisterProperty<CampaignInfoList>(c => c.Campaigns);
        public CampaignInfoList Campaigns
        {
            get { return GetProperty(CampaignsProperty); }
        }

        #endregion

        /// <summary>
        /// Loads the page-content texts for the listed ids in one command, then builds rules from
        /// them. AddRules looks up two of these ids as the Name messages.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            var pageContentIds = new MobileList<string>();
            pageContentIds.Add("99999");
            pageContentIds.Add("99998");
            pageContentIds.Add("63151");
            pageContentIds.Add("96348");
            var command = BusinessRulesLoaderCommand.Execute(pageContentIds, "");
            AddRules(command.PageContent, command.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // If no page content comes back, no rules are added at all, and the object then passes
            // validation whatever Name holds.
            if (pc == null)
                return;
            // Each rule pairs a property with message text looked up in the page content by key.
            // The extra arguments here are passed on unchanged.
            BusinessRules.AddRule(new GuidRequiredRule(CampaignCategoryIdProperty, pc.GetPageContentValue("X-CampaignCategoryId"), "60055", -9));
            BusinessRules.AddRule(new StringRequiredRule(NameProperty, pc.GetPageContentValue("63151")));
            // A Name of 256 characters breaks this rule, while one of 255 passes.
            BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, pc.GetPageContentValue("96348"), 255));
        }
        #endregion

        #region factory methods
        public CampaignCategoryEntity()
        {
            // Turns off CSLA's IEditableObject handling, so data-binding grids do not trigger
            // BeginEdit or CancelEdit on this object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Uses a new random key. DataPortal_Create is RunLocal, so this does not call the server
        /// or the database.
        /// </summary>
        public static CampaignCategoryEntity NewCampaignCategory()
        {
            return DataPortal.Create<CampaignCategoryEntity>(new SingleCriteria<CampaignCategoryEntity, Guid>(Guid.NewGuid()));
        }

        /// <summary>
        /// Same as the overload above, except the caller chooses the key.
        /// </summary>
        public static CampaignCategoryEntity NewCampaignCategory(Guid newId)
        {
            return DataPortal.Create<CampaignCategoryEntity>(new SingleCriteria<CampaignCategoryEntity, Guid>(newId));
        }

        /// <summary>
        /// Throws RecordNotFoundException from DataPortal_Fetch when no row matches the id.
        /// </summary>
        public static CampaignCategoryEntity GetCampaignCategory(Guid id)
        {
            return DataPortal.Fetch<CampaignCategoryEntity>(new SingleCriteria<CampaignCategoryEntity, Guid>(id));
        }

        /// <summary>
        /// Deletes by id without loading the object first, through DataPortal_Delete.
        /// </summary>
        public static void DeleteCampaignCategory(Guid id)
        {
            DataPortal.Delete<CampaignCategoryEntity>(new SingleCriteria<CampaignCategoryEntity, Guid>(id));
        }

        /// <summary>
        /// An empty hook that both Create and Fetch call before they load any values.
        /// </summary>
        protected void InitializeLists()
        {

        }
        #endregion

        #region data access

        /// <summary>
        /// Sets the key with LoadProperty and then runs CheckRules, so broken rules such as a
        /// missing Name show up as soon as the object exists.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(SingleCriteria<CampaignCategoryEntity, Guid> criteria)
        {
            // init identity fields
            this.InitializeIdentityFields();

            InitializeLists();

            // set values of not null fields
            LoadProperty(CampaignCategoryIdProperty, criteria.Value);

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Expects the stored procedure to return the category row first and its campaign rows in a
        /// second result set.
        /// </summary>
        private void DataPortal_Fetch(SingleCriteria<CampaignCategoryEntity, Guid> criteria)
        {
            // init identity fields
            this.InitializeIdentityFields();

            InitializeLists();

            SqlDatabase database = CPUtilities.CreateDatabase();
            DbCommand fetchCommand = CPUtilities.GetStoredProcCommand(database, "daCampaignCategory_GetPK");
            database.AddInParameter(fetchCommand, "@CampaignCategoryId", System.Data.DbType.Guid, criteria.Value);
            using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(fetchCommand)))
            {
                // When there is no row, it throws before reading the second result set, so the
                // caller never gets a half-loaded object.
                if (reader.Read())
                    Fetch(reader);
                else
                    throw new RecordNotFoundException();

                // The reader must move to the second result set before it is passed on, or GetList
                // would read the category row again.
                reader.NextResult();
                LoadProperty(CampaignsProperty, CampaignInfoList.GetList(reader));
            }

            // Rules are checked after loading, so IsValid reflects the stored values.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// These column names must match the output of daCampaignCategory_GetPK. Each identity
        /// field is built from three columns: id, name and alternate name.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CampaignCategoryIdProperty, reader.GetGuid("CampaignCategoryId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetNullableIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
        }

        /// <summary>
        /// Requires GlobalContext["LoggedInUser"] to hold a Guid string. If it is null, ToString
        /// throws; if it is not a Guid, new Guid throws FormatException. Either error happens
        /// before any database work.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // Both audit users are set to the current user, because a new row has the same creator
            // and last updater.
            LoadProperty(CreatedByProperty, new IdentityField<Guid?>((new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>((new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sqlText = new StringBuilder();
            sqlText.Append("INSERT INTO  [CampaignCategory] (");
            sqlText.Append("             CampaignCategoryId ");
            sqlText.Append("            ,Name ");
            sqlText.Append("            ,Description ");
            sqlText.Append("            ,CreatedOn ");
            sqlText.Append("            ,CreatedBy ");
            sqlText.Append("            ,UpdatedOn ");
            sqlText.Append("            ,UpdatedBy ");
            sqlText.Append("            ,Deleted ");
            sqlText.Append(") VALUES (");
            sqlText.Append("             @CampaignCategoryId ");
            sqlText.Append("            ,@Name ");
            sqlText.Append("            ,@Description ");
            // CreatedOn and UpdatedOn take the database server's clock, not the client's.
            sqlText.Append("            ,GetDate() ");
            sqlText.Append("            ,@CreatedBy ");
            sqlText.Append("            ,GetDate() ");
            sqlText.Append("            ,@UpdatedBy ");
            sqlText.Append("            ,@Deleted ");
            sqlText.Append(")");

            using (SqlConnection connection = database.CreateConnection() as SqlConnection)
            {
                connection.Open();
                // The row insert and the child updates share this transaction, so they are saved
                // together or not at all.
                SqlTransaction transaction = connection.BeginTransaction();
                try
                {
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sqlText.ToString()))
                    {
                        command.Connection = connection;
                        command.Transaction = transaction;
                        database.AddInParameter(command, "@CampaignCategoryId", DbType.Guid, ReadProperty(CampaignCategoryIdProperty));
                        database.AddInParameter(command, "@Name", DbType.String, ReadProperty(NameProperty));
                        database.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        database.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        database.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        database.AddInParameter(command, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
                        command.ExecuteNonQuery();
                    }

                    // update child objects
                    FieldManager.UpdateChildren(transaction);
                    // The commit runs only after the children save. An exception from either step
                    // goes to the catch, which rolls back both.
                    transaction.Commit();

                    // The cache is evicted only after the commit succeeds, so readers cannot
                    // reload a list before the row exists.
                    MemCache.CacheRemove(CacheKeys.CampaignCategoryNameValueList, CacheRegion.AppLocale, true);
                }
                catch (Exception)
                {
                    transaction.Rollback();

                    // A bare throw rethrows the original exception with its stack trace intact.
                    throw;
                }
            }
        }

        protected override void DataPortal_Update()
        {
            // Only UpdatedBy changes on update. CreatedBy and CreatedOn are not in the SET clause
            // and keep their stored values.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>((new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sqlText = new StringBuilder();
            sqlText.Append("UPDATE  [CampaignCategory] ");
            sqlText.Append("SET     Name = @Name ");
            sqlText.Append("       ,Description = @Description ");
            sqlText.Append("       ,UpdatedOn = GetDate() ");
            sqlText.Append("       ,UpdatedBy = @UpdatedBy ");
            sqlText.Append("       ,Deleted = @Deleted ");
            // If no row has this id, zero rows are affected and nothing here raises an error.
            sqlText.Append("WHERE   CampaignCategoryId = @CampaignCategoryId ");

            using (SqlConnection connection = database.CreateConnection() as SqlConnection)
            {
                connection.Open();
                DbTransaction transaction = connection.BeginTransaction();
                try
                {
                    using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sqlText.ToString()))
                    {
                        command.Connection = connection;
                        command.Transaction = transaction;
                        database.AddInParameter(command, "@CampaignCategoryId", DbType.Guid, ReadProperty(CampaignCategoryIdProperty));
                        database.AddInParameter(command, "@Name", DbType.String, ReadProperty(NameProperty));
                        database.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        database.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        database.AddInParameter(command, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
                        command.ExecuteNonQuery();
                    }

                    // update child objects
                    FieldManager.UpdateChildren(transaction);
                    transaction.Commit();

                    MemCache.CacheRemove(CacheKeys.CampaignCategoryNameValueList, CacheRegion.AppLocale, true);
                }
                catch (Exception)
                {
                    // Rolls back both the row update and any child updates before the exception is
                    // passed up.
                    transaction.Rollback();

                    throw;
                }
            }
        }

        /// <summary>
        /// Called when a loaded object marked for deletion is saved. It reuses the by-id delete
        /// with this object's current key.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            DataPortal_Delete(new SingleCriteria<CampaignCategoryEntity, Guid>(ReadProperty(CampaignCategoryIdProperty)));
        }

        private void DataPortal_Delete(SingleCriteria<CampaignCategoryEntity, Guid> criteria)
        {
            // Records the current user, who is passed to the procedure as @ResourceId. The same
            // LoggedInUser precondition applies as for insert.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>((new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (SqlConnection connection = database.CreateConnection() as SqlConnection)
            {
                connection.Open();

                // No transaction is opened here, so whatever happens inside DeleteCampaignCategory
                // is the whole unit of work.
                using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "DeleteCampaignCategory"))
                {
                    command.Connection = connection;
                    database.AddInParameter(command, "@CategoryId", DbType.Guid, criteria.Value);
                    database.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    // The procedure reports through this output flag whether it actually deleted
                    // the row.
                    database.AddOutParameter(command, "@Deleted", DbType.Boolean, 1);
                    command.ExecuteNonQuery();

                    // A false result leaves the cache untouched and raises no exception, so a
                    // delete that was refused looks the same as a success to the caller.
                    bool deleted = Convert.ToBoolean(database.GetParameterValue(command, "@Deleted"));
                    if (deleted)
                    {
                        MemCache.CacheRemove(CacheKeys.CampaignCategoryNameValueList, CacheRegion.AppLocale, true);
                    }
                }
            }
        }
        #endregion
    }
}
