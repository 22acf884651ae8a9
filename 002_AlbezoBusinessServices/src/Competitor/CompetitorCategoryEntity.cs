/*
 * Loads, creates, updates and soft-deletes single rows of the CompetitorCategory table as a CSLA
 * editable object, along with audit fields and a child list of category links that is loaded
 * lazily. The static factory methods call the CSLA data portal, which runs the matching
 * DataPortal_ method. Insert and update then write this row and save any loaded children inside
 * one shared SQL transaction. Every write first stamps UpdatedBy from the "LoggedInUser" entry of
 * the CSLA global context. Delete never removes the row: it sets Deleted to true, but only after a
 * pre-check finds no subcategories and no links. Validation rules are built from page content that
 * is fetched when the rules are registered.
 */
using System;
using System.Data;
using System.Text;
using Csla;
using System.Data.SqlClient;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using System.Linq;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Competitor
{
    /// <summary>
    /// Serializable so the object can be moved across the CSLA data portal between client and
    /// server.
    /// </summary>
    [Serializable]
    public class CompetitorCategoryEntity : CPBusinessBase<CompetitorCategoryEntity>
    {
        #region Business Properties
        /// <summary>
        /// Field Name:CategoryId

        /// </summary>
        public static readonly PropertyInfo<Guid> CategoryIdProperty = RegisterProperty<Guid>(p => p.CategoryId);
        /// <summary>
        /// Primary key of the row. It is set from the criteria on create and is the only column
        /// used in the WHERE clause of update and delete.
        /// </summary>
        public Guid CategoryId
        {
            get { return GetProperty(CategoryIdProperty); }
            set { SetProperty(CategoryIdProperty, value); }
        }

        /// <summary>
        /// Field Name:Name

        /// </summary>
        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
        /// <summary>
        /// Name is checked by two rules: it is required and may hold at most 255 characters. Both
        /// are added only when page content loads.
        /// </summary>
        public string Name
        {
            get { return GetProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }

        /// <summary>
        /// Field Name:Description

        /// </summary>
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// Field Name:ParentCategoryId

        /// </summary>
        public static readonly PropertyInfo<Nullable<Guid>> ParentCategoryIdProperty = RegisterProperty<Nullable<Guid>>(p => p.ParentCategoryId);
        /// <summary>
        /// Nullable parent key. The delete pre-check counts undeleted rows whose ParentCategoryId
        /// equals this category's id.
        /// </summary>
        public Nullable<Guid> ParentCategoryId
        {
            get { return GetProperty(ParentCategoryIdProperty); }
            set { SetProperty(ParentCategoryIdProperty, value); }
        }

        /// <summary>
        /// Field Name:CreatedOn

        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// Read-only. Insert writes GetDate() on the server, so the in-memory value stays empty
        /// until the object is fetched again.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

        /// <summary>
        /// Field Name:CreatedBy

        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Read-only identity. On fetch it is built from three columns (id, name, alternate name);
        /// on insert it is set from the logged-in user.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }

        /// <summary>
        /// Field Name:UpdatedOn

        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        /// <summary>
        /// Field Name:UpdatedBy

        /// </summary>
        public static readonly PropertyInfo<IdentityField<Nullable<Guid>>> UpdatedByProperty = RegisterProperty<IdentityField<Nullable<Guid>>>(p => p.UpdatedBy);
        /// <summary>
        /// Nullable identity, restamped from the logged-in user before each insert, update and
        /// delete.
        /// </summary>
        public IdentityField<Nullable<Guid>> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        /// <summary>
        /// Field Name:Deleted

        /// </summary>
        public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
        /// <summary>
        /// The fetch query returns only rows where Deleted is false, so a soft-deleted category
        /// cannot be fetched. Update never writes this column; only delete sets it.
        /// </summary>
        public bool Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }

        /// <summary>
        /// Field Name:Itd

        /// </summary>
        public static readonly PropertyInfo<bool> ItdProperty = RegisterProperty<bool>(p => p.Itd);
        /// <summary>
        /// Read from the ITD column and written by both insert and update.
        /// </summary>
        public bool Itd
        {
            get { return GetProperty(ItdProperty); }
            set { SetProperty(ItdProperty, value); }
        }

        /// <summary>
        /// Child list of category links. It has no setter and is loaded only when Competitors is
        /// first read.
        /// </summary>
        public static readonly PropertyInfo<CompetitorCategoryLinkEntityList> CompetitorsProperty = RegisterProperty<CompetitorCategoryLinkEntityList>(c => c.Competitors);
        public CompetitorCategoryLinkEntityList Competitors
        {
            get
            {
                // The field stays absent until first read. If it was never read,
                // FieldManager.UpdateChildren has no link list to save.
                if (!FieldManager.FieldExists(CompetitorsProperty))
                {
                    // LoadProperty puts the list in without running rules or marking the object
                    // changed. It is fetched by the current CategoryId, so on a new object it
                    // holds whatever links already carry the generated id.
                    LoadProperty(CompetitorsProperty, CompetitorCategoryLinkEntityList.GetListByCategory(this.ReadProperty(CategoryIdProperty)));
                    // Raises change notification by hand, since LoadProperty alone does not tell
                    // bound listeners about the new value.
                    OnPropertyChanged(CompetitorsProperty);
                }
                return GetProperty(CompetitorsProperty);
            }
        }

        #endregion

        #region Business Methods
        /// <summary>
        /// Registers the rules in two steps. The base rules come first, then the rules built from
        /// page content, which is fetched through a command using three page codes.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // We need to call the base class implementation so that we don't lose any inherited/overloaded rules
            base.AddBusinessRules();

            // Get the page content for my business rules
            var pageArray = new Csla.Core.MobileList<string> { "99999",
                                  "99998",
                                  "91361" };

            // Runs synchronously at rule registration and returns both the page content and the
            // metadata for the listed pages.
            var da = BusinessRulesLoaderCommand.Execute(pageArray, "");

            AddRules(da.PageContent, da.MetaData);
        }

        /// <summary>
        /// This page bring in my page content and MetaData values so that I can throw business rule alerts
        /// </summary>
        /// <param name="pc"></param>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // If no page content comes back, none of the three rules is added, so CategoryId and
            // Name go unchecked.
            if (pc != null)
            {
                // Page content keys supply the broken-rule message text. The remaining arguments
                // are passed through to GuidRequiredRule unchanged.
                BusinessRules.AddRule(new GuidRequiredRule(CategoryIdProperty, pc.GetPageContentValue("X-CategoryId"), "60055", -9));
                BusinessRules.AddRule(new StringRequiredRule(NameProperty, pc.GetPageContentValue("91361")));
                // With a 256-character name this rule breaks and the object reports as invalid.
                BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, pc.GetPageContentValue("X-The Competitor category name cannot exceed 255 characters."), 255));
            }
        }
        #endregion

        #region Factory methods

        /// <summary>
        /// Turns off the base's IEditableObject support, so data binding calls do not start or
        /// cancel edit levels on this object.
        /// </summary>
        public CompetitorCategoryEntity() { DisableIEditableObject = true; }

        /// <summary>
        /// Generates the key on the caller's side before any database access. DataPortal_Create
        /// then loads it as CategoryId.
        /// </summary>
        public static CompetitorCategoryEntity NewCompetitorCategory()
        {
            return Csla.DataPortal.Create<CompetitorCategoryEntity>(new SingleCriteria<CompetitorCategoryEntity,System.Guid>( System.Guid.NewGuid()));
        }

        /// <summary>
        /// Same as the overload above, but the caller chooses the key, which lets the id be known
        /// before the row exists.
        /// </summary>
        public static CompetitorCategoryEntity NewCompetitorCategory(System.Guid newCompetitorCategoryEntityId)
        {
            return Csla.DataPortal.Create<CompetitorCategoryEntity>(new SingleCriteria<CompetitorCategoryEntity, Guid>(newCompetitorCategoryEntityId));
        }

        /// <summary>
        /// Returns the undeleted row with this id. If none exists, RecordNotFoundException is
        /// thrown from DataPortal_Fetch.
        /// </summary>
        public static CompetitorCategoryEntity GetCompetitorCategory(System.Guid id)
        {
            return Csla.DataPortal.Fetch<CompetitorCategoryEntity>(new SingleCriteria<CompetitorCategoryEntity, Guid>(id));
        }

        /// <summary>
        /// Routes to DataPortal_Delete with only the id, so no instance is needed. It throws
        /// RecordNotDeletedWarning if subcategories or links still refer to the id.
        /// </summary>
        public static  void DeleteCompetitorCategory(System.Guid id)
        {
            Csla.DataPortal.Delete<CompetitorCategoryEntity>(new SingleCriteria<CompetitorCategoryEntity, Guid>(id));
        }

        #endregion

        #region Data Access Portal
        protected void InitializeLists()
        { 

        }

        /// <summary>
        /// Builds a new object without touching the database. The first save of that object then
        /// runs DataPortal_Insert, which is standard CSLA handling for new objects.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<CompetitorCategoryEntity,System.Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // Loaded rather than set, so the key does not trigger rules or change notification
            // while the object is being built.
            LoadProperty(CategoryIdProperty, criteria.Value);

            // Explicit Business Rules Check 
            BusinessRules.CheckRules();
        }
        
        /// <summary>
        /// Reads one undeleted row by id, together with the display names of its creator and last
        /// updater.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<CompetitorCategoryEntity,System.Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            // Database connection object       
            var databaseConnection = CPUtilities.CreateDatabase();

            // SQL command
            var selectStmt = new StringBuilder();
            selectStmt.Append("SELECT cc.CategoryId, ");
            selectStmt.Append("       cc.Name, ");
            selectStmt.Append("       cc.Description, ");
            selectStmt.Append("       cc.ParentCategoryId, ");
            // ISNULL swaps a null date for an empty string before GetSmartDate reads the column.
            selectStmt.Append("       ISNULL(cc.CreatedOn, '') CreatedOn, ");
            selectStmt.Append("       cc.CreatedBy, ");
            selectStmt.Append("       ISNULL(cc.UpdatedOn, '') UpdatedOn, ");
            selectStmt.Append("       cc.UpdatedBy, ");
            selectStmt.Append("       cc.Deleted, ");
            selectStmt.Append("       cc.ITD, ");
            selectStmt.Append("       cb.Name          CreatedByName, ");
            selectStmt.Append("       cb.AlternateName CreatedByAlternateName, ");
            selectStmt.Append("       ub.Name          UpdatedByName, ");
            selectStmt.Append("       ub.AlternateName UpdatedByAlternateName ");
            selectStmt.Append("FROM   CompetitorCategory cc ");
            // Left outer joins keep the category row even when no Resources row matches, which
            // leaves the name columns null. NOLOCK reads these rows without waiting on locks.
            selectStmt.Append("       LEFT OUTER JOIN Resources cb WITH (NOLOCK) ");
            selectStmt.Append("         ON cc.CreatedBy = cb.ResourceId ");
            selectStmt.Append("       LEFT OUTER JOIN Resources ub WITH (NOLOCK) ");
            selectStmt.Append("         ON cc.UpdatedBy = ub.ResourceId ");
            // Deleted rows are excluded here, so fetching a soft-deleted id ends in
            // RecordNotFoundException.
            selectStmt.Append("WHERE  cc.CategoryId = @CategoryId AND cc.Deleted = 0x0 ");
            using (var dbStm = CPUtilities.GetSqlStringCommand(databaseConnection, selectStmt.ToString()))

            {
                // The id is passed as a typed parameter, not concatenated into the SQL text.
                databaseConnection.AddInParameter(dbStm, "@CategoryId", DbType.Guid, criteria.Value);

                using (
                    CPSafeDataReader reader = new CPSafeDataReader(databaseConnection.ExecuteReader(dbStm)))
                {
                    // Only the first row is mapped, and an empty result throws.
                    if (reader.Read())
                    {
                        Fetch(reader);
                    
                    }
                    else
                    {
                        // No record found by given Id, throw RecordNotFoundException. 
                        throw new RecordNotFoundException(); 
                    } // end of check if record is found in select query
                } // end of using for reader
            }

            // Explicit Business Rules Check 
            BusinessRules.CheckRules();
        }
        
        /// <summary>
        /// Maps the current reader row onto the properties. Column names must match the aliases in
        /// the select, for example "ITD" for the Itd property.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CategoryIdProperty, reader.GetGuid("CategoryId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(ParentCategoryIdProperty, reader.GetNullableGuid("ParentCategoryId"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            {
                // Combines the id column with the two name columns into one IdentityField value.
                LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));

            }
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            {
                // Nullable version, since UpdatedBy is a nullable identity.
                LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));

            }
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(ItdProperty, reader.GetBoolean("ITD"));
        }
        /// <summary>
        /// Inserts the row and then saves loaded children in the same transaction, so both commit
        /// or both roll back.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            //Writing identityfield properties
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid( Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            LoadProperty(UpdatedByProperty, new IdentityField<Nullable<Guid>>(new Guid( Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));


            // Database connection object
            var databaseConnection = CPUtilities.CreateDatabase();

            // SQL command
            var insertStmt = new StringBuilder();
            // CreatedOn and UpdatedOn both take the database server's GetDate(), not client time.
            insertStmt.Append("INSERT INTO  [CompetitorCategory] (");
            insertStmt.Append("             CategoryId ");
            insertStmt.Append("            ,Name ");
            insertStmt.Append("            ,Description ");
            insertStmt.Append("            ,ParentCategoryId ");
            insertStmt.Append("            ,CreatedOn ");
            insertStmt.Append("            ,CreatedBy ");
            insertStmt.Append("            ,UpdatedOn ");
            insertStmt.Append("            ,UpdatedBy ");
            insertStmt.Append("            ,Deleted ");
            insertStmt.Append("            ,Itd ");
            insertStmt.Append(") VALUES (");
            insertStmt.Append("             @CategoryId ");
            insertStmt.Append("            ,@Name ");
            insertStmt.Append("            ,@Description ");
            insertStmt.Append("            ,@ParentCategoryId ");
            insertStmt.Append("            ,GetDate() ");
            insertStmt.Append("            ,@CreatedBy ");
            insertStmt.Append("            ,GetDate() ");
            insertStmt.Append("            ,@UpdatedBy ");
            insertStmt.Append("            ,@Deleted ");
            insertStmt.Append("            ,@Itd ");
            insertStmt.Append(")");


            // Transaction block to enclose insert and all child object inserts and updates
            using (var connection = (SqlConnection)databaseConnection.CreateConnection())
            {
                connection.Open();
                var transaction = connection.BeginTransaction();
                try
                {
                    using (var dbStm = CPUtilities.GetSqlStringCommand(databaseConnection, insertStmt.ToString()))
                    {
                        // The command must be attached to this connection and transaction. A
                        // SqlCommand on a connection with a pending local transaction fails if its
                        // Transaction is left unset.
                        dbStm.Connection = connection;
                        dbStm.Transaction = transaction;

                        databaseConnection.AddInParameter(dbStm, "@CategoryId", DbType.Guid, this.ReadProperty(CategoryIdProperty));
                        databaseConnection.AddInParameter(dbStm, "@Name", DbType.String, this.ReadProperty(NameProperty));
                        databaseConnection.AddInParameter(dbStm, "@Description", DbType.String, this.ReadProperty(DescriptionProperty));
                        databaseConnection.AddInParameter(dbStm, "@ParentCategoryId", DbType.Guid, this.ReadProperty(ParentCategoryIdProperty));
                        // DBValue is the value of the identity field that gets stored, not its
                        // display names.
                        databaseConnection.AddInParameter(dbStm, "@CreatedBy", DbType.Guid, this.ReadProperty(CreatedByProperty).DBValue);
                        databaseConnection.AddInParameter(dbStm, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                        databaseConnection.AddInParameter(dbStm, "@Deleted", DbType.Boolean, this.ReadProperty(DeletedProperty));
                        databaseConnection.AddInParameter(dbStm, "@Itd", DbType.Boolean, this.ReadProperty(ItdProperty));

                        // Execute query
                        dbStm.ExecuteNonQuery();

                    }

                    // Update child records
                    FieldManager.UpdateChildren(transaction);

                    // Commit transaction and overcome Object lost during update issue
                    transaction.Commit();

                }
                catch (Exception)
                {
                    // Rollback update if failed
                    transaction.Rollback();

                    // A bare throw rethrows the original exception with its stack trace after
                    // rollback, so the data portal caller sees the real failure.
                    throw;
                }

                connection.Close();
            }
        }

        /// <summary>
        /// Updates the editable columns only. CreatedOn, CreatedBy and Deleted are left unchanged
        /// in the database.
        /// </summary>
        protected override void DataPortal_Update()
        {
            //Setting identityfield properties
           

            LoadProperty(UpdatedByProperty, new IdentityField<Nullable<Guid>>(new Guid( Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));


            // Database connection object
            var databaseConnection = CPUtilities.CreateDatabase();

            // SQL command
            var updateStmt = new StringBuilder();
            updateStmt.Append("UPDATE  [CompetitorCategory] ");
            updateStmt.Append("SET     Name = @Name ");
            updateStmt.Append("       ,Description = @Description ");
            updateStmt.Append("       ,ParentCategoryId = @ParentCategoryId ");
            updateStmt.Append("       ,UpdatedOn = GetDate() ");
            updateStmt.Append("       ,UpdatedBy = @UpdatedBy ");
            updateStmt.Append("       ,Itd = @Itd ");
            // Matches on the key alone, so a row that is already soft-deleted would still be
            // updated.
            updateStmt.Append("WHERE   CategoryId = @CategoryId ");

            // Transaction block to enclose update and all child object inserts and updates
            using (var connection = (SqlConnection)databaseConnection.CreateConnection())
            {
                connection.Open();
                var transaction = connection.BeginTransaction();
                try
                {
                    // Same pattern as insert: the command joins the open transaction before its
                    // parameters are added.
                    using (var dbStm = CPUtilities.GetSqlStringCommand(databaseConnection, updateStmt.ToString()))
                    {
                        dbStm.Connection = connection;
                        dbStm.Transaction = transaction;

                        databaseConnection.AddInParameter(dbStm, "@CategoryId", DbType.Guid, this.ReadProperty(CategoryIdProperty));
                        databaseConnection.AddInParameter(dbStm, "@Name", DbType.String, this.ReadProperty(NameProperty));
                        databaseConnection.AddInParameter(dbStm, "@Description", DbType.String, this.ReadProperty(DescriptionProperty));
                        databaseConnection.AddInParameter(dbStm, "@ParentCategoryId", DbType.Guid, this.ReadProperty(ParentCategoryIdProperty));
                        databaseConnection.AddInParameter(dbStm, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                        databaseConnection.AddInParameter(dbStm, "@Itd", DbType.Boolean, this.ReadProperty(ItdProperty));

                        // Execute query
                        dbStm.ExecuteNonQuery();
                    }

                    // Update child records
                    FieldManager.UpdateChildren(transaction);

                    // Commit transaction and overcome Object lost during update issue
                    transaction.Commit();

                }
                catch (Exception)
                {
                    // Rollback update if failed
                    transaction.Rollback();

                    throw;
                }

                connection.Close();
            }
        }

        /// <summary>
        /// Deleting an object held in memory reuses the delete-by-id path with the current key, so
        /// the same pre-check applies.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            DataPortal_Delete(new SingleCriteria<CompetitorCategoryEntity,System.Guid>(ReadProperty(CategoryIdProperty)));
        }

        /// <summary>
        /// Soft delete. It first counts the rows that still refer to this category, refuses when
        /// any exist, and otherwise sets Deleted and the audit columns inside a transaction.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<CompetitorCategoryEntity,System.Guid> criteria)
        {
            //Setting identityfield properties
            

            LoadProperty(UpdatedByProperty, new IdentityField<Nullable<Guid>>(new Guid( Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));


            // Database connection object
            var databaseConnection = CPUtilities.CreateDatabase();

            // SQL command
            var deleteStmt = new StringBuilder();
            // An UPDATE rather than a DELETE: the row stays in the table with Deleted true, and
            // from then on the fetch query skips it.
            deleteStmt.Append("UPDATE  [CompetitorCategory] ");
            deleteStmt.Append("SET     UpdatedOn = GetDate() ");
            deleteStmt.Append("       ,UpdatedBy = @UpdatedBy ");
            deleteStmt.Append("       ,Deleted = @Deleted ");
            deleteStmt.Append("WHERE   CategoryId = @CategoryId ");

            // The pre-check adds the number of non-deleted categories whose ParentCategoryId points
            // here to the number of link rows for this category. Any total above zero blocks
            // deletion. For example, one subcategory and no links gives 1, and the delete is
            // refused.
            var preCheckStmt = new StringBuilder();
            preCheckStmt.Append("SELECT    ");
            preCheckStmt.Append("  (SELECT COUNT(DISTINCT cc.CategoryId) FROM CompetitorCategory cc WHERE cc.ParentCategoryId = @CategoryId AND cc.Deleted = 0x0) ");
            preCheckStmt.Append("  + ");
            // Every counted link row shares the same CategoryId, so COUNT(DISTINCT) here yields
            // only 0 or 1. For example, three subcategories and five links give an Occurs of 3 + 1
            // = 4.
            preCheckStmt.Append("  (Select Count(DISTINCT ccl.categoryid) from CompetitorCategoryLink ccl where ccl.CategoryId = @CategoryId)");
            preCheckStmt.Append("AS Occurs");

            // Transaction block to enclose deleted data and all child objection delete / updates
            using (var connection = (SqlConnection)databaseConnection.CreateConnection())
            {
                connection.Open();
                using(var dbStmPreCheck = CPUtilities.GetSqlStringCommand(databaseConnection, preCheckStmt.ToString()))
                {
                    databaseConnection.AddInParameter(dbStmPreCheck, "@CategoryId", DbType.Guid, criteria.Value);

                    if (dbStmPreCheck != null)
                    {
                        using (CPSafeDataReader reader = new CPSafeDataReader(databaseConnection.ExecuteReader(dbStmPreCheck)))
                        {
                            if (reader.Read())
                            {
                                // Occurs is a sum of two counts, so it is zero or more.
                                int occurs = reader.GetInt32("Occurs");
                                if (occurs > 0)
                                {
                                    // Thrown before any transaction starts, so nothing is written
                                    // when the category is still referenced.
                                    throw new RecordNotDeletedWarning();
                                }
                                else
                                {
                                    // The transaction is opened only after the pre-check passes,
                                    // on the same connection that the using block closes at the
                                    // end.
                                    var transaction = connection.BeginTransaction();
                                    try
                                    {
                                        using (var dbStm = CPUtilities.GetSqlStringCommand(databaseConnection, deleteStmt.ToString()))
                                        {
                                            dbStm.Connection = connection;
                                            dbStm.Transaction = transaction;

                                            databaseConnection.AddInParameter(dbStm, "@CategoryId", DbType.Guid, criteria.Value);
                                            databaseConnection.AddInParameter(dbStm, "@UpdatedBy", DbType.Guid, this.ReadProperty(UpdatedByProperty).DBValue);
                                            // Always true here. This method is the only writer
                                            // that sets Deleted.
                                            databaseConnection.AddInParameter(dbStm, "@Deleted", DbType.Boolean, true);

                                            // Execute query
                                            dbStm.ExecuteNonQuery();
                                        }

                                        // Update child records
                                        FieldManager.UpdateChildren(transaction);

                                        // Commit transaction and overcome Object lost during update issue
                                        transaction.Commit();
                                    }
                                    catch (Exception)
                                    {
                                        // Rollback update if failed
                                        transaction.Rollback();

                                        // Rethrows after rollback, so the caller gets the original
                                        // database error and not a silent failure.
                                        throw;
                                    }
                                }
                            }
                            else
                            {
                                // No record found by given Id, throw RecordNotFoundException. 
                                throw new RecordNotFoundException();
                            }
                        } // end of using reader
                    }
                }
                // Close database connection.
                connection.Close();
            }
        }

        #endregion

    }
}
