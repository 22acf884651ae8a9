/*
 * A CSLA editable business object for one portfolio category, holding its values in registered
 * managed properties that the data portal reads, fills and saves. DataPortal_Fetch reads a stored
 * procedure's three result sets in order: the category row, its portfolios, then its viewable
 * portfolios. Insert and update each run one parameterized SQL statement inside a transaction that
 * child updates share. Delete goes through a stored procedure that reports success in an output
 * parameter. Fetch, insert, update and delete all need a Guid string under "LoggedInUser" in
 * ApplicationContext.GlobalContext. A successful insert, update or delete clears the
 * application-wide cached category name-value list.
 */
using System;
using System.Linq;
using System.Text;

using Csla;
using System.Data.SqlClient;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.CPCache;

namespace Albezo.BusinessServices.Portfolio
{
    /// <summary>
    /// Represents the PortfolioCategory business object.
    /// </summary>
    [Serializable]
    public class PortfolioCategoryEntity : CPBusinessBase<PortfolioCategoryEntity>
    {
        #region Business Methods

        /// <summary>
        /// Maintains metadata about <see cref="PortfolioCategoryId"/> property.
        /// </summary>
        public static readonly PropertyInfo<Guid> PortfolioCategoryIdProperty = RegisterProperty<Guid>(p => p.PortfolioCategoryId);
        /// <summary>
        /// Gets or Sets the PortfolioCategoryId value.
        /// </summary>
        public Guid PortfolioCategoryId
        {
            get { return this.GetProperty<Guid>(PortfolioCategoryIdProperty); }
            // SetProperty, unlike the LoadProperty calls in the data access methods, goes through
            // CSLA's property pipeline, so a changed value marks the object dirty and re-runs any
            // rules on that property.
            set { this.SetProperty(PortfolioCategoryIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Name"/> property.
        /// </summary>
        public static readonly PropertyInfo<String> NameProperty = RegisterProperty<String>(p => p.Name);
        /// <summary>
        /// Gets or sets the Name value.
        /// </summary>
        public String Name
        {
            get { return this.GetProperty<string>(NameProperty); }
            // Setting Name re-runs the required and 255-character rules added in AddRules, when
            // those rules were added.
            set { this.SetProperty(NameProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about <see cref="Description"/> property.
        /// </summary>
        public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);
        /// <summary>
        /// Gets or sets the Description value.
        /// </summary>
        public String Description
        {
            get { return this.GetProperty<string>(DescriptionProperty); }
            set { this.SetProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="CreatedOn"/> property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// Gets or sets the CreatedOn value.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return this.GetProperty<SmartDate>(CreatedOnProperty); }
            set { this.SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="CreatedBy"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Gets or sets the CreatedBy value.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get { return this.GetProperty<IdentityField<Guid>>(CreatedByProperty); }
            set { this.SetProperty(CreatedByProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="UpdatedOn"/> property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        /// <summary>
        /// Gets or sets the UpdatedOn value.
        /// </summary>
        public SmartDate UpdatedOn
        {
            get { return this.GetProperty<SmartDate>(UpdatedOnProperty); }
            set { this.SetProperty(UpdatedOnProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="UpdatedBy"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> UpdatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.UpdatedBy);
        /// <summary>
        /// Gets or sets the UpdatedBy value.
        /// </summary>
        public IdentityField<Guid> UpdatedBy
        {
            get { return this.GetProperty<IdentityField<Guid>>(UpdatedByProperty); }
            set { this.SetProperty(UpdatedByProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Deleted"/> property.
        /// </summary>
        public static readonly PropertyInfo<Boolean> DeletedProperty = RegisterProperty<Boolean>(p => p.Deleted);
        /// <summary>
        /// Gets or sets the Deleted value.
        /// </summary>
        public Boolean Deleted
        {
            get { return this.GetProperty<Boolean>(DeletedProperty); }
            set { this.SetProperty(DeletedProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Portfolios"/> property.
        /// </summary>
        public static readonly PropertyInfo<PortfolioInfoList> PortfoliosProperty = RegisterProperty<PortfolioInfoList>(c => c.Portfolios);
        /// <summary>
        /// Gets the Portfolios value.
        /// </summary>
        public PortfolioInfoList Portfolios
        {
            // There is no setter, and only DataPortal_Fetch loads this list, from the second
            // result set; a created object never loads it.
            get { return this.GetProperty<PortfolioInfoList>(PortfoliosProperty); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="ViewablePortfolios"/> property.
        /// </summary>
        public static readonly PropertyInfo<PortfolioInfoList> ViewablePortfoliosProperty = RegisterProperty<PortfolioInfoList>(c => c.ViewablePortfolios);
        /// <summary>
        /// Gets the ViewablePortfolios value.
        /// </summary>
        public PortfolioInfoList ViewablePortfolios
        {
            // Loaded only by DataPortal_Fetch, from the third result set, so it depends on the
            // stored procedure returning result sets in that order.
            get { return this.GetProperty<PortfolioInfoList>(ViewablePortfoliosProperty); }
        }

        #endregion

        #region Validation Rules

        /// <summary>
        /// Adds the business and validation rules for this object.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Base rules are registered first, and the rules added below are registered after
            // them.
            base.AddBusinessRules();

            // The loader command gets all three codes, but AddRules reads only "61375".
            Csla.Core.MobileList<string> pagecontentcodes = new Csla.Core.MobileList<string>() 
            {
                 "99999",
                 "99998",
                 "61375"
            };
            var cmd = BusinessRulesLoaderCommand.Execute(pagecontentcodes, "");
            // The loaded page content supplies the text given to the Name rules.
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // If the command returns no page content, no Name rules are added, so an empty or
            // overlong Name will not break any rule here.
            if (pc != null)
            {
                 // Both rules get the same text for code 61375 and apply only to Name.
                 base.BusinessRules.AddRule(new StringRequiredRule(NameProperty,
                                                                          pc.GetPageContentValue("61375")));
                 // Values longer than 255 characters are broken, so a 256-character name makes the
                 // object invalid until it is shortened.
                 base.BusinessRules.AddRule(new StringMaxLengthRule(NameProperty,
                                                                         pc.GetPageContentValue("61375"), 255));
                
            }
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Used to disable IEditableObject because this entity has several child collections associated with the UI and we do not want to override the base copystate, undostate, and applystate methods.
        /// </summary>
        public PortfolioCategoryEntity()
        {
            base.DisableIEditableObject = true;
        }

        /// <summary>
        /// Factory method. Creates a new <see cref="PortfolioCategoryEntity"/> object.
        /// </summary>
        public static PortfolioCategoryEntity NewPortfolioCategory()
        {
            // The new id is made on the caller's side and reaches DataPortal_Create through the
            // criteria, where it is loaded without running rules.
            return Csla.DataPortal.Create<PortfolioCategoryEntity>(new Csla.SingleCriteria<PortfolioCategoryEntity, Guid>(Guid.NewGuid()));
        }

        /// <summary>
        /// Factory method. Creates a new <see cref="PortfolioCategoryEntity"/> object.
        /// </summary>
        public static PortfolioCategoryEntity NewPortfolioCategory(Guid newId)
        {
            // Lets the caller choose the id, which DataPortal_Create loads unchanged, so the
            // caller must keep it unique before insert.
            return Csla.DataPortal.Create<PortfolioCategoryEntity>(new Csla.SingleCriteria<PortfolioCategoryEntity, Guid>(newId));
        }

        /// <summary>
        /// Factory method. Loads a <see cref="PortfolioCategoryEntity"/> object, based on given parameters.
        /// </summary>
        /// <param name="id">The PortfolioCategoryId parameter of the PortfolioCategory to fetch.</param>
        /// <returns>A reference to the fetched <see cref="PortfolioCategoryEntity"/> object.</returns>
        public static PortfolioCategoryEntity GetPortfolioCategory(Guid id)
        {
            // Goes to DataPortal_Fetch, which throws RecordNotFoundException when the stored
            // procedure returns no category row.
            return Csla.DataPortal.Fetch<PortfolioCategoryEntity>(new Csla.SingleCriteria<PortfolioCategoryEntity, Guid>(id));
        }

        /// <summary>
        /// Factory method. Deletes a <see cref="PortfolioCategoryEntity"/> object, based on given parameters.
        /// </summary>
        /// <param name="id">The PortfolioCategoryId of the PortfolioCategory to delete.</param>
        public static void DeletePortfolioCategory(Guid id)
        {
            // Goes straight to DataPortal_Delete on a new instance with no fetch first, and
            // RecordNotDeletedWarning is thrown if the procedure reports nothing was deleted.
            Csla.DataPortal.Delete<PortfolioCategoryEntity>(new Csla.SingleCriteria<PortfolioCategoryEntity, Guid>(id));
        }

        #endregion

        #region Initialise

        /// <summary>
        /// Initializes any lists that are part of this object
        /// </summary>
        protected void InitializeLists()
        {
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Loads default values for the <see cref="PortfolioCategoryEntity"/> object properties.
        /// </summary>
        /// <param name="criteria">The Criteria.</param>
        [RunLocal]
        protected void DataPortal_Create(Csla.SingleCriteria<PortfolioCategoryEntity, Guid> criteria)
        {
            // With RunLocal this runs where it is called, and it makes no database call.
            this.InitializeIdentityFields();
            this.InitializeLists();

            // LoadProperty sets the id without marking the field dirty or running rules, and
            // CheckRules then runs every rule once. A new object with an empty Name therefore
            // starts invalid whenever the Name rules were added.
            LoadProperty(PortfolioCategoryIdProperty, criteria.Value);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Private, yet the data portal finds it by its name and criteria type.
        /// </summary>
        private void DataPortal_Fetch(Csla.SingleCriteria<PortfolioCategoryEntity, Guid> criteria)
        {
            this.InitializeIdentityFields();
            this.InitializeLists();

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "daPortfolioCategory_GetPK"))
            {
                db.AddInParameter(dbCommand, "@PortfolioCategoryId", DbType.Guid, criteria.Value);
                // The logged-in user and language must already be in the global context. A missing
                // key or a non-Guid user string throws before the query runs.
                db.AddInParameter(dbCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(dbCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

                // The wrapper reads columns by name in Fetch and is passed to
                // PortfolioInfoList.GetList for the later result sets.
                using (var dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    //if we have data, populate the object
                    if (dr.Read())
                    {
                        // Only the first row of the first result set is read, and any further rows
                        // are ignored.
                        Fetch(dr);
                    }
                    else
                    {
                        // Throwing here skips both portfolio lists and the rule check, so the data
                        // portal never returns a half-loaded object.
                        throw new RecordNotFoundException(); //throw this exception because there were no rows returned, we want to ensure that the portfolio still exists
                    }

                    // Each NextResult moves forward one result set, so the two GetList calls must
                    // stay in this order to keep the lists from being swapped.
                    dr.NextResult();
                    LoadProperty(PortfoliosProperty, PortfolioInfoList.GetList(dr));
                    dr.NextResult();
                    LoadProperty(ViewablePortfoliosProperty, PortfolioInfoList.GetList(dr));
                }
            }

            // Runs after every field is loaded, so broken rules reflect the stored values, such as
            // a stored name over 255 characters.
            BusinessRules.CheckRules();

        }

        /// <summary>
        /// Maps columns by name onto fields with LoadProperty, so loading neither marks the object
        /// dirty nor runs rules.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(PortfolioCategoryIdProperty, reader.GetGuid("PortfolioCategoryId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // Builds the creator identity from three columns: the id plus two name columns.
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
        }

        /// <summary>
        /// Both audit users are set to the current user before the SQL is built, so the parameters
        /// below read the new values.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            //initialize the data
            this.LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            this.LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sql = new StringBuilder();

            sql.Append("INSERT INTO  [PortfolioCategory] (");
            sql.Append("             PortfolioCategoryId ");
            sql.Append("            ,Name ");
            sql.Append("            ,Description ");
            sql.Append("            ,CreatedOn ");
            sql.Append("            ,CreatedBy ");
            sql.Append("            ,UpdatedOn ");
            sql.Append("            ,UpdatedBy ");
            sql.Append("            ,Deleted ");
            sql.Append(") VALUES (");
            sql.Append("             @PortfolioCategoryId ");
            sql.Append("            ,@Name ");
            sql.Append("            ,@Description ");
            // Both timestamps come from the database clock, not from CreatedOn or UpdatedOn, and
            // those properties are not reloaded after the insert.
            sql.Append("            ,GetDate() ");
            sql.Append("            ,@CreatedBy ");
            sql.Append("            ,GetDate() ");
            sql.Append("            ,@UpdatedBy ");
            sql.Append("            ,@Deleted ");
            sql.Append(")");

            // The connection is cast to SqlConnection so that BeginTransaction returns a
            // transaction this command and the child updates can share.
            using (SqlConnection sqlConnection = ((SqlConnection)db.CreateConnection()))
            {
                sqlConnection.Open();
                // One transaction covers the insert and any child updates, so a failure in either
                // undoes both.
                DbTransaction dbTransaction = sqlConnection.BeginTransaction();

                try
                {
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        // The command from the helper is bound by hand to this open connection and
                        // transaction, or it would not take part in the transaction.
                        dbCommand.Connection = sqlConnection;
                        dbCommand.Transaction = dbTransaction;

                        db.AddInParameter(dbCommand, "@PortfolioCategoryId", DbType.Guid, ReadProperty(PortfolioCategoryIdProperty));
                        db.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(NameProperty));
                        db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        db.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(dbCommand, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));

                        dbCommand.ExecuteNonQuery();
                    }

                    // Child objects tracked by the field manager save through the same transaction
                    // before the commit.
                    FieldManager.UpdateChildren(dbTransaction);
                    dbTransaction.Commit();
                    // The cached list is cleared only after a successful commit, so a rolled-back
                    // insert leaves the cache as it was.
                    MemCache.CacheRemove(CacheKeys.PortfolioCategoryNameValueList, CacheRegion.Application, true);
                }
                catch (Exception)
                {
                    // Rolls back and rethrows the original exception unchanged, and the using
                    // block still disposes the connection.
                    dbTransaction.Rollback();
                    throw;
                }
                // Reached only on success; on failure the using block disposes the connection.
                sqlConnection.Close();
            }
        }

        /// <summary>
        /// Only UpdatedBy is refreshed here; CreatedOn and CreatedBy are not in the SET list, so
        /// they keep their insert values.
        /// </summary>
        protected override void DataPortal_Update()
        {
            //initialize the data
            this.LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sql = new StringBuilder();

            sql.Append("UPDATE  [PortfolioCategory] ");
            sql.Append("SET     Name = @Name ");
            sql.Append("       ,Description = @Description ");
            // UpdatedOn is set by the database clock, and the in-memory UpdatedOn keeps its old
            // value after saving.
            sql.Append("       ,UpdatedOn = GetDate() ");
            sql.Append("       ,UpdatedBy = @UpdatedBy ");
            sql.Append("       ,Deleted = @Deleted ");
            // Only the row with this object's id is changed, and Name, Description and Deleted are
            // written as they stand in memory.
            sql.Append("WHERE   PortfolioCategoryId = @PortfolioCategoryId ");

            using (SqlConnection sqlConnection = ((SqlConnection)db.CreateConnection()))
            {
                sqlConnection.Open();
                DbTransaction dbTransaction = sqlConnection.BeginTransaction();

                try
                {
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                    {
                        dbCommand.Connection = sqlConnection;
                        dbCommand.Transaction = dbTransaction;

                        db.AddInParameter(dbCommand, "@PortfolioCategoryId", DbType.Guid, ReadProperty(PortfolioCategoryIdProperty));
                        db.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(NameProperty));
                        db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(dbCommand, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));

                        dbCommand.ExecuteNonQuery();
                    }

                    // Child updates share the transaction, so the row update commits only if they
                    // succeed too.
                    FieldManager.UpdateChildren(dbTransaction);
                    dbTransaction.Commit();
                    // Runs after the commit, so other readers do not get the old category name
                    // from the cache.
                    MemCache.CacheRemove(CacheKeys.PortfolioCategoryNameValueList, CacheRegion.Application, true);
                }
                catch (Exception)
                {
                    dbTransaction.Rollback();
                    throw;
                }
                sqlConnection.Close();
            }
        }

        /// <summary>
        /// The data portal calls this when a deleted object is saved, and it reuses the criteria
        /// delete with the object's own id.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            DataPortal_Delete(new Csla.SingleCriteria<PortfolioCategoryEntity, Guid>(ReadProperty(PortfolioCategoryIdProperty)));
        }

        private void DataPortal_Delete(Csla.SingleCriteria<PortfolioCategoryEntity, Guid> criteria)
        {
            // The current user is loaded into UpdatedBy so its DBValue can be passed to the
            // procedure as @ResourceId.
            this.LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

            using (SqlConnection sqlConnection = ((SqlConnection)db.CreateConnection()))
            {
                sqlConnection.Open();

                // Runs without an explicit transaction; the stored procedure does all the deleting
                // and reports the result.
                using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "daPortfolioCategory_Delete"))
                {
                    dbCommand.Connection = sqlConnection;

                    db.AddInParameter(dbCommand, "@PortfolioCategoryId", DbType.Guid, criteria.Value);
                    db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    // The procedure sets this output flag to report whether the category was
                    // deleted.
                    db.AddOutParameter(dbCommand, "@Deleted", DbType.Boolean, 1);

                    dbCommand.ExecuteNonQuery();
                    // A false flag becomes RecordNotDeletedWarning, which skips the cache clear
                    // below so the cached list stays unchanged.
                    if (!Convert.ToBoolean(db.GetParameterValue(dbCommand, "@Deleted")))
                    {
                        throw new RecordNotDeletedWarning();
                    }
                    // Reached only after the procedure confirms the delete, so the cached name
                    // list is cleared only for categories actually removed.
                    MemCache.CacheRemove(CacheKeys.PortfolioCategoryNameValueList, CacheRegion.Application, true);
                }

                // Reached only when no exception was thrown; otherwise the using block closes the
                // connection.
                sqlConnection.Close();
            }
        }

        #endregion
    }
}
