/*
 * Holds one competitor record as a CSLA editable object, with its registered properties, localized
 * validation rules, data-portal factory methods, and data access for its row. Create and Fetch
 * both set up identity fields and an empty category list before loading values, and both then run
 * every rule. Fetch reads the row from a stored procedure and reads the category links from the
 * procedure's next result set. Insert and Update write the row with a parameterized statement and
 * save child objects in the same transaction, rolling back and rethrowing on failure.
 */
using System;
using System.Linq;
using System.Text;
using Csla;
using System.Data;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Csla.Core;

namespace Albezo.BusinessServices.Competitor
{
	[Serializable()]
    public partial class CompetitorEntity : CPBusinessBase<CompetitorEntity>
	{
        #region Business Methods

		/// <summary>
		/// Primary key. Create takes it from the criteria, Update matches the row on it in the
		/// WHERE clause without ever changing it, and Attachments and DeleteSelf look records up by
		/// it.
		/// </summary>
		public static readonly PropertyInfo<Guid> CompetitorIdProperty = RegisterProperty<Guid>(p => p.CompetitorId);
		public Guid CompetitorId
		{
			get { return GetProperty(CompetitorIdProperty); }
			set { SetProperty(CompetitorIdProperty, value); }
		}
				
		public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
		public string Name
		{
			get { return GetProperty(NameProperty); }
			set { SetProperty(NameProperty, value); }
		}
				
		public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
		public string Description
		{
			get { return GetProperty(DescriptionProperty); }
			set { SetProperty(DescriptionProperty, value); }
		}
				
		public static readonly PropertyInfo<string> WebSiteProperty = RegisterProperty<string>(p => p.WebSite);
		public string WebSite
		{
			get { return GetProperty(WebSiteProperty); }
			set { SetProperty(WebSiteProperty, value); }
		}
				
		public static readonly PropertyInfo<string> StrengthsProperty = RegisterProperty<string>(p => p.Strengths);
		public string Strengths
		{
			get { return GetProperty(StrengthsProperty); }
			set { SetProperty(StrengthsProperty, value); }
		}
				
		public static readonly PropertyInfo<string> WeaknessesProperty = RegisterProperty<string>(p => p.Weaknesses);
		public string Weaknesses
		{
			get { return GetProperty(WeaknessesProperty); }
			set { SetProperty(WeaknessesProperty, value); }
		}
				
		public static readonly PropertyInfo<string> SummaryProperty = RegisterProperty<string>(p => p.Summary);
		public string Summary
		{
			get { return GetProperty(SummaryProperty); }
			set { SetProperty(SummaryProperty, value); }
		}
				
		/// <summary>
		/// Read-only timestamp set only by Fetch. Insert and Update let the database write
		/// GetDate(), so after a save this value keeps its old content until the object is fetched
		/// again.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
		public SmartDate UpdatedOn
		{
			get { return GetProperty(UpdatedOnProperty); }
		}

        /// <summary>
        /// Nullable because a row may carry no updater. Insert, Update and Delete each overwrite it
        /// with the logged-in user before writing, and its DBValue is what goes into the SQL
        /// parameter.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }
			
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
		public SmartDate CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
		}

        /// <summary>
        /// Non-nullable creator, set only by Fetch and Insert. Update leaves both this property and
        /// the CreatedBy column untouched.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }
			
		/// <summary>
		/// Stored column written by Insert and Update. It is separate from the CSLA IsDeleted
		/// state, which the category rule checks.
		/// </summary>
		public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
		public bool Deleted
		{
			get { return GetProperty(DeletedProperty); }
			set { SetProperty(DeletedProperty, value); }
		}

        /// <summary>
        /// Child list with no public setter. InitializeLists starts it empty, Fetch replaces it
        /// from the second result set, and Insert and Update save it through
        /// FieldManager.UpdateChildren. An edited competitor needs at least one entry here to pass
        /// the category rule.
        /// </summary>
        public static readonly PropertyInfo<CompetitorCategoryLinkEntityList> CategoriesProperty = RegisterProperty<CompetitorCategoryLinkEntityList>(c => c.Categories);
        public CompetitorCategoryLinkEntityList Categories
        {
            get { return GetProperty(CategoriesProperty); }
        }

        public static readonly PropertyInfo<KnowledgeManagementAttachmentList> AttachmentsProperty = RegisterProperty<KnowledgeManagementAttachmentList>(c => c.Attachments);
        public KnowledgeManagementAttachmentList Attachments
        {
            get
            {
                // Loaded lazily on first read rather than in Create or Fetch, using the fixed type
                // name "Competitor" and the current id. Once the field exists it is not reloaded,
                // even if CompetitorId changes later.
                if (!FieldManager.FieldExists(AttachmentsProperty))
                {
                    LoadProperty(AttachmentsProperty, KnowledgeManagementAttachmentList.GetKnowledgeManagementAttachments("Competitor", ReadProperty(CompetitorIdProperty)));
                    // LoadProperty raises no change notification, so bound views are told about
                    // the newly loaded list here.
                    OnPropertyChanged(AttachmentsProperty);
                }

                return GetProperty(AttachmentsProperty);
            }
        }

        /// <summary>
        /// Adds the business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // Keys of the localized texts the rules need, fetched in one command. The returned
            // page content and metadata go to AddRules, which reads each message by its key.
            MobileList<string> pageContentIds = new MobileList<string>();
            pageContentIds.Add("99999");
            pageContentIds.Add("99998");
            pageContentIds.Add("65130");
            pageContentIds.Add("97793");

            var cmd = BusinessRulesLoaderCommand.Execute(pageContentIds, "");

            AddRules(cmd.PageContent
                , cmd.MetaData
                );            
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // If no page content came back, none of these property rules or the category rule is
            // registered, and only what base.AddBusinessRules added applies.
            if (pc != null)
            {
                BusinessRules.AddRule(new GuidRequiredRule(CompetitorIdProperty, pc.GetPageContentValue("X-CompetitorId"), "60055", -9));
                BusinessRules.AddRule(new StringRequiredRule(NameProperty, pc.GetPageContentValue("65130")));
                // Name is both required and capped at 255 characters. WebSite has only the length
                // cap, so an empty WebSite passes.
                BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, pc.GetPageContentValue("X-Competitor name cannot be longer than 255 characters."), 255));
                BusinessRules.AddRule(new StringMaxLengthRule(WebSiteProperty, pc.GetPageContentValue("X-WebSite link cannot be longer than 255 characters."), 255));
                BusinessRules.AddRule(new ValidateCategoryRequired());
            }
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Turns off CSLA's IEditableObject support, so BeginEdit, CancelEdit and EndEdit calls
        /// from bound controls do not snapshot or roll back this object's fields.
        /// </summary>
        public CompetitorEntity()
		{
            DisableIEditableObject = true;
        }

		public static CompetitorEntity NewCompetitor()
		{
			// A fresh Guid becomes the criteria value, which DataPortal_Create loads as
			// CompetitorId. No database row exists until the object is saved.
			return DataPortal.Create<CompetitorEntity>(new SingleCriteria<CompetitorEntity, Guid>(Guid.NewGuid()));
		}

        /// <summary>
        /// Same path as the parameterless overload but with a caller-chosen id; nothing here checks
        /// that the id is unused.
        /// </summary>
        public static CompetitorEntity NewCompetitor(Guid newCompetitorEntityId)
        {
            return DataPortal.Create<CompetitorEntity>(new SingleCriteria<CompetitorEntity, Guid>(newCompetitorEntityId));
        }

		public static CompetitorEntity GetCompetitor(Guid id)
		{
            // Runs DataPortal_Fetch. An id with no matching row ends in RecordNotFoundException
            // rather than a null result.
            return DataPortal.Fetch<CompetitorEntity>(new SingleCriteria<CompetitorEntity, System.Guid>(id)); 
		}

		public static void DeleteCompetitor(Guid id)
		{
			// Deletes by id without loading the object first. The data portal calls
			// DataPortal_Delete directly, which passes the logged-in user to the stored procedure.
			DataPortal.Delete<CompetitorEntity>(new SingleCriteria<CompetitorEntity, System.Guid>(id));
		}

		protected void InitializeLists()
        {
            // Gives Categories an empty list so it is never null after Create or Fetch. Fetch
            // later replaces it with the loaded links.
            LoadProperty(CategoriesProperty, CompetitorCategoryLinkEntityList.NewList());
        }

		#endregion

		#region updated on saving events

        /// <summary>
        /// RunLocal keeps creation on the calling side with no database call. Identity fields and
        /// the empty list come first, then the id from the criteria, and CheckRules runs last so a
        /// new competitor starts with its rule results, such as the required Name.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(SingleCriteria<CompetitorEntity, System.Guid> criteria)
		{
            #region Initialize variables
            // Set the identity fields
            InitializeIdentityFields();
            InitializeLists();
            #endregion

            #region Load properties that doesn't have default values
            LoadProperty(CompetitorIdProperty, criteria.Value);
            #endregion

            BusinessRules.CheckRules(); //check each of Add Rule
		}

        private void DataPortal_Fetch(SingleCriteria<CompetitorEntity, System.Guid> criteria)
		{
			// Set the identity fields
			InitializeIdentityFields();
			InitializeLists();

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daCompetitor_GetPK"))
            {
                db.AddInParameter(cmd, "@CompetitorId", System.Data.DbType.Guid, criteria.Value);
                // GlobalContext must hold LoggedInUser as a Guid string and a Language entry. A
                // missing entry fails with NullReferenceException at ToString, and a malformed id
                // fails with FormatException, before the query runs.
                db.AddInParameter(cmd, "@LoggedInUserId", System.Data.DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Language", System.Data.DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row of the first result set is used. With no row, the
                    // exception stops loading before the categories are read.
                    if (reader.Read())
                        Fetch(reader);
                    else
                        throw new RecordNotFoundException();

                    // The stored procedure returns the category links as a second result set,
                    // which GetList reads from the same reader.
                    reader.NextResult();

                    LoadProperty(CategoriesProperty, CompetitorCategoryLinkEntityList.GetList(reader));
                }
            }

			// Check all object rules and property rules
			BusinessRules.CheckRules();
		}

        private void Fetch(CPSafeDataReader reader)
        {
            // Maps columns by name with LoadProperty, which sets values without running rules or
            // marking the object changed. The identity readers combine an id with its display-name
            // columns, and the UpdatedBy reader allows null.
            LoadProperty(CompetitorIdProperty, reader.GetGuid("CompetitorId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(WebSiteProperty, reader.GetString("WebSite"));
            LoadProperty(StrengthsProperty, reader.GetString("Strengths"));
            LoadProperty(WeaknessesProperty, reader.GetString("Weaknesses"));
            LoadProperty(SummaryProperty, reader.GetString("Summary"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
        }

        protected override void DataPortal_Insert()
        {
            // Creator and updater are both the logged-in user at insert time, so a new row starts
            // with CreatedBy equal to UpdatedBy.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();
            cmdText.Append("INSERT INTO  [Competitors] (");
            cmdText.Append("             CompetitorId ");
            cmdText.Append("            ,Name ");
            cmdText.Append("            ,Description ");
            cmdText.Append("            ,WebSite ");
            cmdText.Append("            ,Strengths ");
            cmdText.Append("            ,Weaknesses ");
            cmdText.Append("            ,Summary ");
            cmdText.Append("            ,UpdatedOn ");
            cmdText.Append("            ,UpdatedBy ");
            cmdText.Append("            ,CreatedOn ");
            cmdText.Append("            ,CreatedBy ");
            cmdText.Append("            ,Deleted ");
            cmdText.Append(") VALUES (");
            cmdText.Append("             @CompetitorId ");
            cmdText.Append("            ,@Name ");
            cmdText.Append("            ,@Description ");
            cmdText.Append("            ,@WebSite ");
            cmdText.Append("            ,@Strengths ");
            cmdText.Append("            ,@Weaknesses ");
            cmdText.Append("            ,@Summary ");
            // Both dates come from the database clock through GetDate() rather than from
            // parameters, so the object's own date values are neither sent nor refreshed by the
            // insert.
            cmdText.Append("            ,GetDate() ");
            cmdText.Append("            ,@UpdatedBy ");
            cmdText.Append("            ,GetDate() ");
            cmdText.Append("            ,@CreatedBy ");
            cmdText.Append("            ,@Deleted ");
            cmdText.Append(")");
            

            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                // The connection is opened here, and its transaction is given to the command and
                // to the children, so the parent row and its child rows commit or roll back
                // together.
                DbTransaction transaction = connection.BeginTransaction();

                try
                {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
                    {
                        cmd.Connection = connection;
                        cmd.Transaction = transaction;

                        db.AddInParameter(cmd, "@CompetitorId", DbType.Guid, ReadProperty(CompetitorIdProperty));
                        db.AddInParameter(cmd, "@Name", DbType.String, ReadProperty(NameProperty));
                        db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(cmd, "@WebSite", DbType.String, ReadProperty(WebSiteProperty));
                        db.AddInParameter(cmd, "@Strengths", DbType.String, ReadProperty(StrengthsProperty));
                        db.AddInParameter(cmd, "@Weaknesses", DbType.String, ReadProperty(WeaknessesProperty));
                        db.AddInParameter(cmd, "@Summary", DbType.String, ReadProperty(SummaryProperty));
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));

                        cmd.ExecuteNonQuery();
                    }

                    // Children are saved after the parent row exists, inside the same transaction,
                    // so a child failure also undoes the parent insert.
                    FieldManager.UpdateChildren(transaction);

                    transaction.Commit();
                }
                catch (Exception)
                {
                    // Undoes any partial write, then rethrows the original exception so the caller
                    // still sees the failure.
                    transaction.Rollback();
                    throw;
                }
                connection.Close();
            }
        }

        protected override void DataPortal_Update()
        {
            // Each update stamps the logged-in user as updater. CreatedOn and CreatedBy are not in
            // the statement and stay as stored.
            LoadProperty(UpdatedByProperty,new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();
            cmdText.Append("UPDATE  [Competitors] ");
            cmdText.Append("SET     Name = @Name ");
            cmdText.Append("       ,Description = @Description ");
            cmdText.Append("       ,WebSite = @WebSite ");
            cmdText.Append("       ,Strengths = @Strengths ");
            cmdText.Append("       ,Weaknesses = @Weaknesses ");
            cmdText.Append("       ,Summary = @Summary ");
            cmdText.Append("       ,UpdatedOn = GetDate() ");
            cmdText.Append("       ,UpdatedBy = @UpdatedBy ");
            cmdText.Append("       ,Deleted = @Deleted ");
            cmdText.Append("WHERE   CompetitorId = @CompetitorId ");

            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                DbTransaction transaction = connection.BeginTransaction();

                try
                {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
                    {
                        cmd.Connection = connection;
                        cmd.Transaction = transaction;

                        db.AddInParameter(cmd, "@CompetitorId", DbType.Guid, ReadProperty(CompetitorIdProperty));
                        db.AddInParameter(cmd, "@Name", DbType.String, ReadProperty(NameProperty));
                        db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(cmd, "@WebSite", DbType.String, ReadProperty(WebSiteProperty));
                        db.AddInParameter(cmd, "@Strengths", DbType.String, ReadProperty(StrengthsProperty));
                        db.AddInParameter(cmd, "@Weaknesses", DbType.String, ReadProperty(WeaknessesProperty));
                        db.AddInParameter(cmd, "@Summary", DbType.String, ReadProperty(SummaryProperty));
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));

                        cmd.ExecuteNonQuery();
                    }

                    // Category changes are saved in the same transaction as the row update, so
                    // both commit or neither does.
                    FieldManager.UpdateChildren(transaction);

                    transaction.Commit();
                }
                catch (Exception)
                {
                    transaction.Rollback();
                    throw;
                }
                connection.Close();
            }
        }

		protected override void DataPortal_DeleteSelf()
        {
            // Runs when a CSLA object marked for deletion is saved. It reuses DataPortal_Delete
            // with the current id instead of repeating the delete steps.
            DataPortal_Delete(new SingleCriteria<CompetitorEntity, System.Guid>(ReadProperty(CompetitorIdProperty)));
        }

		private void DataPortal_Delete(SingleCriteria<CompetitorEntity, System.Guid> criteria)
        {
            // The logged-in user is loaded into UpdatedBy so it can be passed to the stored
            // procedure as @ResourceId.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                // The delete stored procedure runs directly on the opened connection, with no
                // transaction around it.
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daCompetitor_Delete"))
                {
                    cmd.Connection = connection;

                    db.AddInParameter(cmd, "@CompetitorId", System.Data.DbType.Guid, criteria.Value);
                    db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    db.AddOutParameter(cmd, "@Deleted", DbType.Boolean, 1);

                    cmd.ExecuteNonQuery();

                    Convert.ToBoolean(db.GetParameterValue(cmd, "@Deleted"));
                }

                connection.Close();
            }
        }

        #endregion
    }
}
