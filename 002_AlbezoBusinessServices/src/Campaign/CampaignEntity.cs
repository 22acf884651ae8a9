/*
 * Holds one Campaign record as a CSLA business object. It loads the record from SQL Server and
 * saves it back, keeps the campaign's cost lines as a child list, and loads its attachments on
 * first read. Callers use the static factory methods, which go through the data portal to
 * DataPortal_Create, DataPortal_Fetch or DataPortal_Delete; saving a new or changed object reaches
 * DataPortal_Insert or DataPortal_Update, which write the campaign row and then the children in
 * one transaction. Fetch, insert, update and delete each read the acting user's id from the
 * "LoggedInUser" entry of the global context, and fetch also sends the "Language" entry.
 * Validation rules get their captions and messages from page content, and PropertyHasChanged
 * re-runs the paired property's rules so date-order and revenue/currency errors appear or clear on
 * both fields together.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Collections.Generic;
using System.Data.Common;
using Albezo.BusinessServices.Shared;

namespace Albezo.BusinessServices.Campaign
{
    /// <summary>
    /// Business Services Entity for the Campaign table
    /// </summary>
    [Serializable]
    public class CampaignEntity : CPBusinessBase<CampaignEntity>, IMetadata
    {
        #region Constructors
        /// <summary>
        /// CampaignEntity Constructor
        /// </summary>
        public CampaignEntity()
        {
            // Turns off the IEditableObject support CSLA gives data-bound objects, so
            // BeginEdit/EndEdit/CancelEdit calls from binding controls do not snapshot or roll
            // back this object's fields.
            DisableIEditableObject = true;
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// create new CampaignEntity.
        /// </summary>
        /// <returns>new instance of CampaignEntity populated with a new PK</returns>
        public static CampaignEntity NewCampaign()
        {
            // The key is generated here, before the portal call, and travels as the criteria;
            // DataPortal_Create writes it into CampaignId, so the object has its final primary key
            // before it is ever inserted.
            Guid newGuid = Guid.NewGuid();
            return DataPortal.Create<CampaignEntity>(new SingleCriteria<CampaignEntity, Guid>(newGuid));
        }

        /// <summary>
        /// Creates a new instance of the CampaignEntity object.
        /// </summary>
        /// <param name="newId">Guid : The CampaignId of the new Campaign</param>
        /// <returns>A reference to the newly created CampaignEntity object</returns>
        public static CampaignEntity NewCampaign(Guid newId)
        {
            // Use this overload when the caller already has the key it wants; nothing here checks
            // that the id is unused.
            return DataPortal.Create<CampaignEntity>(new SingleCriteria<CampaignEntity, Guid>(newId));
        }

        /// <summary>
        /// Gets an instance of the CampaignEntity object.
        /// </summary>
        /// <param name="id">Guid : the CampaignId of the campaign to retrieve.</param>
        /// <returns>A populated instance of the CampaignEntity object</returns>
        public static CampaignEntity GetCampaign(Guid id)
        {
            // Ends in DataPortal_Fetch, which throws RecordNotFoundException when the stored
            // procedure returns no row for the id.
            return DataPortal.Fetch<CampaignEntity>(new SingleCriteria<CampaignEntity, Guid>(id));
        }

        /// <summary>
        /// Executes the DataPortal_Delete method on the server.
        /// </summary>
        /// <param name="id">Guid : The Guid criteria for this data portal call.</param>
        public static void DeleteCampaign(Guid id)
        {
            // Ends in DataPortal_Delete, which throws RecordNotDeletedWarning when the stored
            // procedure reports that nothing was deleted.
            DataPortal.Delete<CampaignEntity>(new SingleCriteria<CampaignEntity, Guid>(id));
        }

        #endregion

        #region Property Registrations

        /// <summary>
        /// The getters and setters below go through these registrations, so the CSLA field manager
        /// tracks changes and runs rules per property. The IdentityField values are filled in Fetch
        /// from an id column plus one or more name columns.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CampaignCategoryIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CampaignCategoryId);
        public static readonly PropertyInfo<System.Guid> CampaignIdProperty = RegisterProperty<System.Guid>(p => p.CampaignId);
        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public static readonly PropertyInfo<string> WebPageProperty = RegisterProperty<string>(p => p.WebPage);
        public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(p => p.StartDate);
        public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(p => p.EndDate);
        public static readonly PropertyInfo<decimal?> ProjectedRevenueProperty = RegisterProperty<decimal?>(p => p.ProjectedRevenue);
        public static readonly PropertyInfo<IdentityField<System.Guid?>> MarketingContactIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.MarketingContactId);
        public static readonly PropertyInfo<IdentityField<System.Guid?>> OrganizerIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.OrganizerId);
        public static readonly PropertyInfo<IdentityField<System.Guid?>> PrimaryContactIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.PrimaryContactId);
        public static readonly PropertyInfo<IdentityField<System.Guid?>> SecondContactIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.SecondContactId);
        public static readonly PropertyInfo<bool> IncludeCalendarProperty = RegisterProperty<bool>(p => p.IncludeCalendar);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public static readonly PropertyInfo<IdentityField<System.Guid?>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.CreatedBy);
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public static readonly PropertyInfo<IdentityField<System.Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.UpdatedBy);
        public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
        public static readonly PropertyInfo<IdentityField<string>> BudgetCurrencyProperty = RegisterProperty<IdentityField<string>>(p => p.BudgetCurrency);
        /// <summary>
        /// This property has no setter; the CampaignAttachments getter loads its value on first
        /// read.
        /// </summary>
        public static readonly PropertyInfo<KnowledgeManagementAttachmentList> CampaignAttachmentsProperty = RegisterProperty<KnowledgeManagementAttachmentList>(p => p.CampaignAttachments);
        /// <summary>
        /// The child cost list starts empty for new objects and is read from the second result set
        /// on fetch. It is saved through FieldManager.UpdateChildren in the same transaction as the
        /// campaign row.
        /// </summary>
        public static readonly PropertyInfo<CampaignCostEntityList> CostsProperty = RegisterProperty<CampaignCostEntityList>(c => c.Costs);

        #endregion

        #region Properties

        /// <summary>
        /// Checked by a GuidRequiredRule added in AddRules.
        /// </summary>
        public IdentityField<System.Guid> CampaignCategoryId
        {
            get { return GetProperty(CampaignCategoryIdProperty); }
            // SetProperty marks the object dirty and calls PropertyHasChanged, which runs this
            // property's rules; LoadProperty, used in the data-access methods, does neither.
            set { SetProperty(CampaignCategoryIdProperty, value); }
        }
        /// <summary>
        /// Gets or sets the CampaignId value
        /// </summary>
        public System.Guid CampaignId
        {
            get { return GetProperty(CampaignIdProperty); }
            // Set from the criteria on create and from the row on fetch. Update uses it only in
            // its WHERE clause, so on a saved object this value decides which row is written.
            set { SetProperty(CampaignIdProperty, value); }
        }
        /// <summary>
        /// Gets or sets the Name value
        /// </summary>
        public string Name
        {
            get { return GetProperty(NameProperty); }
            // AddRules requires a non-empty value of at most 255 characters.
            set { SetProperty(NameProperty, value); }
        }
        /// <summary>
        /// Gets or sets the Description value
        /// </summary>
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }
        /// <summary>
        /// Gets or sets the WebPage value
        /// </summary>
        public string WebPage
        {
            get { return GetProperty(WebPageProperty); }
            set { SetProperty(WebPageProperty, value); }
        }
        /// <summary>
        /// Gets or sets the StartDate value
        /// </summary>
        public SmartDate StartDate
        {
            // An empty SmartDate means no date; ValidateDateRule compares the two dates only when
            // both are set.
            get { return GetProperty(StartDateProperty); }
            set { SetProperty(StartDateProperty, value); }
        }
        /// <summary>
        /// Gets or sets the EndDate value
        /// </summary>
        public SmartDate EndDate
        {
            get { return GetProperty(EndDateProperty); }
            set { SetProperty(EndDateProperty, value); }
        }
        /// <summary>
        /// Gets or sets the ProjectedRevenue value
        /// </summary>
        public decimal? ProjectedRevenue
        {
            get { return GetProperty(ProjectedRevenueProperty); }
            // Nullable. Null is treated as zero in both currency checks, and
            // ValidateProjectedRevenueRule skips its range checks for null.
            set { SetProperty(ProjectedRevenueProperty, value); }
        }
        /// <summary>
        /// A GuidRequiredRule in AddRules requires this field, although its Guid type is nullable.
        /// </summary>
        public IdentityField<System.Guid?> MarketingContactId
        {
            get { return GetProperty(MarketingContactIdProperty); }
            set { SetProperty(MarketingContactIdProperty, value); }
        }
        public IdentityField<System.Guid?> OrganizerId
        {
            get { return GetProperty(OrganizerIdProperty); }
            set { SetProperty(OrganizerIdProperty, value); }
        }
        public IdentityField<System.Guid?> PrimaryContactId
        {
            get { return GetProperty(PrimaryContactIdProperty); }
            set { SetProperty(PrimaryContactIdProperty, value); }
        }
        public IdentityField<System.Guid?> SecondContactId
        {
            get { return GetProperty(SecondContactIdProperty); }
            set { SetProperty(SecondContactIdProperty, value); }
        }
        /// <summary>
        /// Gets or sets the IncludeCalendar value
        /// </summary>
        public bool IncludeCalendar
        {
            get { return GetProperty(IncludeCalendarProperty); }
            set { SetProperty(IncludeCalendarProperty, value); }
        }
        /// <summary>
        /// Gets or sets the CreatedOn value
        /// </summary>
        public SmartDate CreatedOn
        {
            // Filled only by Fetch. Insert writes the database server's GetDate() instead of this
            // value, and the object is not refreshed afterwards.
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }
        /// <summary>
        /// Gets or sets the CreatedBy value
        /// </summary>
        public IdentityField<System.Guid?> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            // DataPortal_Insert overwrites this with the logged-in user, and the UPDATE statement
            // leaves it out, so a value set through this setter is not saved.
            set { SetProperty(CreatedByProperty, value); }
        }
        /// <summary>
        /// Gets or sets the UpdatedOn value
        /// </summary>
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            // As with CreatedOn, the stored value comes from GetDate() on insert and on update,
            // not from this property.
            set { SetProperty(UpdatedOnProperty, value); }
        }
        /// <summary>
        /// Gets or sets the UpdatedBy value
        /// </summary>
        public IdentityField<System.Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            // Insert, update and delete each replace this with the logged-in user before their SQL
            // runs.
            set { SetProperty(UpdatedByProperty, value); }
        }
        /// <summary>
        /// Gets or sets the Deleted value
        /// </summary>
        public bool Deleted
        {
            get { return GetProperty(DeletedProperty); }
            // Insert and update save this as a plain column; DataPortal_Delete calls the
            // DeleteCampaign stored procedure and does not use this flag.
            set { SetProperty(DeletedProperty, value); }
        }
        public IdentityField<string> BudgetCurrency
        {
            get { return GetProperty(BudgetCurrencyProperty); }
            // Read by Fetch as a code with its description. Both the revenue rule and the currency
            // rule require it once ProjectedRevenue is above zero.
            set { SetProperty(BudgetCurrencyProperty, value); }
        }

        /// <summary>
        /// Guard for the lazy load below; the getter fetches attachments only while this is false.
        /// </summary>
        private Boolean m_loadingCampaignAttachments = false;

        public KnowledgeManagementAttachmentList CampaignAttachments
        {
            get
            {
                if (!m_loadingCampaignAttachments)
                {
                    // Loads when the field was never set or holds null, so the attachment query
                    // runs once per object and runs again only if the field is cleared.
                    if (!FieldManager.FieldExists(CampaignAttachmentsProperty) || ReadProperty(CampaignAttachmentsProperty) == null)
                    {
                        // Attachments are looked up by the entity name "Campaign" and this
                        // campaign's id. ReadProperty reads the id without the authorization check
                        // that GetProperty applies.
                        var kmAttachments = KnowledgeManagementAttachmentList.GetKnowledgeManagementAttachments("Campaign", ReadProperty(CampaignIdProperty));
                        // LoadProperty stores the list without marking the campaign dirty, so
                        // reading the attachments does not make the object need saving.
                        LoadProperty(CampaignAttachmentsProperty, kmAttachments);
                    }
                }
                return GetProperty(CampaignAttachmentsProperty);
            }
        }

        public MetaDataEntityList MetaData
        {
            get
            {
                // Each read creates a new MetadataCache and asks it for the "CampaignEntity"
                // entry; nothing is kept on this object.
                return new Albezo.CommonServices.MetaDataV2.MetadataCache().Get("CampaignEntity");
            }
        }

        /// <summary>
        /// Gets or sets the Costs
        /// </summary>
        public CampaignCostEntityList Costs
        {
            get { return GetProperty(CostsProperty); }
            set { SetProperty(CostsProperty, value); }
        }

        #endregion

        #region Business Rules

        /// <summary>
        /// Adds the business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // The base rules are added first, and the campaign rules are added after them.
            base.AddBusinessRules();

            // Ids of the page-content strings used for rule captions and messages. All of them are
            // fetched in one call, so each rule in AddRules reads its text from the returned list.
            MobileList<string> pageContentIds = new MobileList<string>();
            pageContentIds.Add("99999");   // STR_INVALID_FOR
            pageContentIds.Add("99998");   // STR_IS_A_REQUIRED_FIELD
            pageContentIds.Add("64447");   // f_campaign_u_campaign_category_id
            pageContentIds.Add("63144");   // f_campaign_u_name
            pageContentIds.Add("63137");   // f_campaign_u_marketing_contact_id
            pageContentIds.Add("98159");  // STR_IS_A_MAXIMUM_OF_OUT_OF_DIGITS	
			pageContentIds.Add("41232");  // STR_chars

			// A single command call loads the texts for all listed ids. Its PageContent and
			// MetaData are handed to AddRules.
			BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(pageContentIds, string.Empty);
            AddRules(command.PageContent, command.MetaData);
        }

        void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // If no page content came back, none of the rules in this method are added, and the
            // object then runs only the base rules.
            if (pc != null)
            {
                // "60055" and -9 are passed as given; the field caption comes from page content
                // 64447.
                BusinessRules.AddRule(new GuidRequiredRule(CampaignCategoryIdProperty, pc.GetPageContentValue("64447"), "60055", -9));
                BusinessRules.AddRule(new StringRequiredRule(NameProperty, pc.GetPageContentValue("63144")));
                // Template 98159 is requested with the text of 41232 and "255" as arguments, which
                // matches the 255-character limit this rule enforces, so the message and the limit
                // must be changed together.
                BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, pc.GetPageContentValue("98159", pc.GetPageContentValue("41232"), "255"), 255));
                BusinessRules.AddRule(new GuidRequiredRule(MarketingContactIdProperty, pc.GetPageContentValue("63137"), "60055", -9));
                // The rule reports only on ProjectedRevenue; BudgetCurrency is listed as an
                // affected property, and the rule reads it from the target object.
                BusinessRules.AddRule(new ValidateProjectedRevenueRule(ProjectedRevenueProperty, BudgetCurrencyProperty, string.Empty, string.Empty, -9));
                // The same rule class is added for both dates, so an out-of-order pair marks both
                // StartDate and EndDate.
                BusinessRules.AddRule(new ValidateDateRule(StartDateProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateDateRule(EndDateProperty, string.Empty, string.Empty, -9));
                // This rule and the revenue rule each check the case where revenue is above zero
                // and no currency is set, from their own property, so the message can show on both
                // fields.
                BusinessRules.AddRule(new ValidateBudgetCurrencyRule(BudgetCurrencyProperty, string.Empty, -9));  
            }
        }

        /// <summary>
        /// Custom primary property has changed action.
        /// </summary>
        /// <param name="property">Changed property.</param>
        protected override void PropertyHasChanged(Csla.Core.IPropertyInfo property)
        {
            // The base call runs the changed property's own rules before the switch re-checks the
            // paired property.
            base.PropertyHasChanged(property);
            // Each case re-runs the other field of a cross-field pair so its error appears or
            // clears. Example: StartDate 10 March with EndDate 1 March marks both fields; moving
            // EndDate to 20 March re-checks EndDate through the base call and StartDate through
            // this switch, which clears both errors.
            switch (property.Name)
            {
                case "StartDate":
                    BusinessRules.CheckRules(EndDateProperty);
                    break;
                case "EndDate":
                    BusinessRules.CheckRules(StartDateProperty);
                    break;
                case "BudgetCurrency":
                    BusinessRules.CheckRules(ProjectedRevenueProperty);
                    break;
                case "ProjectedRevenue":
                    BusinessRules.CheckRules(BudgetCurrencyProperty);
                    break;
                default:
                    break;
            }
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Initialize nested lists
        /// </summary>
        protected void InitializeLists()
        {

            // Gives Costs an empty list so that create and fetch both start with a non-null child;
            // Fetch replaces it with the loaded list afterwards.
            LoadProperty(CostsProperty, CampaignCostEntityList.NewList());
        }

        #region Create
        /// <summary>
        /// Override the create methiod to set default values for new objects.
        /// </summary>
        /// <param name="criteria"></param>
        [RunLocal]
        protected void DataPortal_Create(SingleCriteria<CampaignEntity, Guid> criteria)
        {
            // RunLocal keeps create on the calling side instead of the server; nothing in this
            // method touches the database.
            InitializeIdentityFields();
            InitializeLists();
            // The id is loaded after the fields and lists are initialized, so it is not
            // overwritten by them.
            LoadProperty(CampaignIdProperty, criteria.Value);

            // Rules run over the blank object so that required-field errors, such as an empty
            // Name, show before the user edits anything; the LoadProperty calls above ran no
            // rules.
            BusinessRules.CheckRules();
        }

        #endregion

        #region Fetch

        /// <summary>
        /// Loads this instance from the database.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        private void DataPortal_Fetch(SingleCriteria<CampaignEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            SqlDatabase SqlDB = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(SqlDB, "daCampaign_GetPK"))
            {

                SqlDB.AddInParameter(dbCommand, "CampaignId", System.Data.DbType.Guid, criteria.Value);
                // The logged-in user and the language from the global context are sent to the
                // stored procedure along with the id. new Guid throws FormatException if the
                // stored user text is not a GUID.
                SqlDB.AddInParameter(dbCommand, "LoggedInUserId", System.Data.DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                SqlDB.AddInParameter(dbCommand, "Language", System.Data.DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                // The procedure must return the campaign row first and the cost rows in a second
                // result set; the code below relies on this order.
                using (CPSafeDataReader dr = new CPSafeDataReader(SqlDB.ExecuteReader(dbCommand)))
                {
                    if (dr.Read())
                    {
                        Fetch(dr);
                    }
                    else
                    {
                        // With no matching row, fetch fails instead of returning a blank object.
                        throw new RecordNotFoundException();
                    }
                    // Moves to the second result set before the cost list is built from it.
                    dr.NextResult();
                    LoadProperty(CostsProperty, CampaignCostEntityList.GetList(dr));
                }
            }
            // LoadProperty does not run rules, so they are checked once after all fields are
            // loaded; stored data that breaks current rules shows as broken at once.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Data Read
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            // These column names must match the stored procedure's output. Identity fields read an
            // id column and its name column, and CreatedBy and UpdatedBy also read an
            // alternate-name column.
            LoadProperty(CampaignCategoryIdProperty, reader.GetIdentityField("CampaignCategoryId", "CampaignCategoryName"));
            LoadProperty(CampaignIdProperty, reader.GetGuid("CampaignId"));
            LoadProperty(NameProperty, reader.GetString("Name"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(WebPageProperty, reader.GetString("WebPage"));
            LoadProperty(StartDateProperty, reader.GetSmartDate("StartDate"));
            LoadProperty(EndDateProperty, reader.GetSmartDate("EndDate"));
            LoadProperty(ProjectedRevenueProperty, reader.GetNullableDecimal("ProjectedRevenue"));
            LoadProperty(MarketingContactIdProperty, reader.GetNullableIdentityField("MarketingContactId", "MarketingContactName"));
            LoadProperty(OrganizerIdProperty, reader.GetNullableIdentityField("OrganizerId", "OrganizerName"));
            LoadProperty(PrimaryContactIdProperty, reader.GetNullableIdentityField("PrimaryContactId", "PrimaryContact"));
            LoadProperty(SecondContactIdProperty, reader.GetNullableIdentityField("SecondContactId", "SecondContact"));
            LoadProperty(IncludeCalendarProperty, reader.GetBoolean("IncludeCalendar"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetNullableIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            // Reads the currency code together with its CurrencyDescription column; the true
            // argument is passed as given.
            LoadProperty(BudgetCurrencyProperty, reader.GetCodeField("BudgetCurrency", true, "CurrencyDescription"));
        }

        #endregion

        #region Insert


        /// <summary>
        /// Called when inserting a new campaign into the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // Both audit users are set to the logged-in user before the SQL is built, so the
            // parameters below read these values.
            LoadProperty(CreatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase SqlDB = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            // The statement is fixed text with named parameters, and values are bound rather than
            // spliced in. Each @name here needs a matching AddInParameter call below.
            sb.Append("INSERT INTO  [Campaign] (");
            sb.Append("             CampaignCategoryId ");
            sb.Append("            ,CampaignId ");
            sb.Append("            ,Name ");
            sb.Append("            ,Description ");
            sb.Append("            ,WebPage ");
            sb.Append("            ,StartDate ");
            sb.Append("            ,EndDate ");
            sb.Append("            ,ProjectedRevenue ");
            sb.Append("            ,MarketingContactId ");
            sb.Append("            ,OrganizerId ");
            sb.Append("            ,PrimaryContactId ");
            sb.Append("            ,SecondContactId ");
            sb.Append("            ,IncludeCalendar ");
            sb.Append("            ,CreatedOn ");
            sb.Append("            ,CreatedBy ");
            sb.Append("            ,UpdatedOn ");
            sb.Append("            ,UpdatedBy ");
            sb.Append("            ,Deleted ");
            sb.Append("            ,BudgetCurrency ");
            sb.Append(") VALUES (");
            sb.Append("             @CampaignCategoryId ");
            sb.Append("            ,@CampaignId ");
            sb.Append("            ,@Name ");
            sb.Append("            ,@Description ");
            sb.Append("            ,@WebPage ");
            sb.Append("            ,@StartDate ");
            sb.Append("            ,@EndDate ");
            sb.Append("            ,@ProjectedRevenue ");
            sb.Append("            ,@MarketingContactId ");
            sb.Append("            ,@OrganizerId ");
            sb.Append("            ,@PrimaryContactId ");
            sb.Append("            ,@SecondContactId ");
            sb.Append("            ,@IncludeCalendar ");
            // CreatedOn and UpdatedOn take the database server's current time; the object's own
            // values for them are not sent.
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@CreatedBy ");
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@UpdatedBy ");
            sb.Append("            ,@Deleted ");
            sb.Append("            ,@BudgetCurrency ");
            sb.Append(")");
            // The cast requires the configured database to be SQL Server; any other provider's
            // connection makes it throw InvalidCastException.
            using (System.Data.SqlClient.SqlConnection connection = (System.Data.SqlClient.SqlConnection)SqlDB.CreateConnection())
            {
                connection.Open();
                // One transaction covers the campaign row and all child saves, so either
                // everything is kept or nothing is.
                System.Data.Common.DbTransaction tran = connection.BeginTransaction();
                try
                {
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(SqlDB, sb.ToString()))
                    {
                        // The command gets this connection and transaction attached by hand;
                        // without the Transaction, SqlClient rejects a command on a connection
                        // that has a pending transaction.
                        dbCommand.Connection = connection;
                        dbCommand.Transaction = tran;

                        // Identity and date fields pass their DBValue; an empty SmartDate gives
                        // DBNull and is stored as NULL.
                        SqlDB.AddInParameter(dbCommand, "CampaignCategoryId", System.Data.DbType.Guid, ReadProperty(CampaignCategoryIdProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "CampaignId", System.Data.DbType.Guid, ReadProperty(CampaignIdProperty));
                        SqlDB.AddInParameter(dbCommand, "Name", System.Data.DbType.String, ReadProperty(NameProperty));
                        SqlDB.AddInParameter(dbCommand, "Description", System.Data.DbType.String, ReadProperty(DescriptionProperty));
                        // WebPage and BudgetCurrency are sent as AnsiString (non-Unicode), unlike
                        // Name and Description.
                        SqlDB.AddInParameter(dbCommand, "WebPage", System.Data.DbType.AnsiString, ReadProperty(WebPageProperty));
                        SqlDB.AddInParameter(dbCommand, "StartDate", System.Data.DbType.DateTime, ReadProperty(StartDateProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "EndDate", System.Data.DbType.DateTime, ReadProperty(EndDateProperty).DBValue);
                        // DbType.Currency maps to the SQL Server money type.
                        SqlDB.AddInParameter(dbCommand, "ProjectedRevenue", System.Data.DbType.Currency, ReadProperty(ProjectedRevenueProperty));
                        SqlDB.AddInParameter(dbCommand, "MarketingContactId", System.Data.DbType.Guid, ReadProperty(MarketingContactIdProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "OrganizerId", System.Data.DbType.Guid, ReadProperty(OrganizerIdProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "PrimaryContactId", System.Data.DbType.Guid, ReadProperty(PrimaryContactIdProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "SecondContactId", System.Data.DbType.Guid, ReadProperty(SecondContactIdProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "IncludeCalendar", System.Data.DbType.Boolean, ReadProperty(IncludeCalendarProperty));
                        SqlDB.AddInParameter(dbCommand, "CreatedBy", System.Data.DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "Deleted", System.Data.DbType.Boolean, ReadProperty(DeletedProperty));
                        SqlDB.AddInParameter(dbCommand, "BudgetCurrency", System.Data.DbType.AnsiString, ReadProperty(BudgetCurrencyProperty).DBValue);

                        dbCommand.ExecuteNonQuery();
                    }
                    // Children are saved after the campaign row, inside the same transaction,
                    // which is passed to them.
                    FieldManager.UpdateChildren(tran);

                    tran.Commit();
                }
                catch (Exception)
                {
                    // A failure in the insert or in any child save rolls everything back; throw;
                    // then rethrows the original exception with its stack trace.
                    tran.Rollback();
                    throw;
                }

                connection.Close();
            }

        }
        #endregion

        #region Update


        /// <summary>
        /// Called when the object is updated in the database.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // Only UpdatedBy is refreshed. CreatedBy and CreatedOn are not in the SET list, so an
            // update never changes them.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase SqlDB = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append("UPDATE  [Campaign] ");
            sb.Append("SET     CampaignCategoryId = @CampaignCategoryId ");
            sb.Append("       ,Name = @Name ");
            sb.Append("       ,Description = @Description ");
            sb.Append("       ,WebPage = @WebPage ");
            sb.Append("       ,StartDate = @StartDate ");
            sb.Append("       ,EndDate = @EndDate ");
            sb.Append("       ,ProjectedRevenue = @ProjectedRevenue ");
            sb.Append("       ,MarketingContactId = @MarketingContactId ");
            sb.Append("       ,OrganizerId = @OrganizerId ");
            sb.Append("       ,PrimaryContactId = @PrimaryContactId ");
            sb.Append("       ,SecondContactId = @SecondContactId ");
            sb.Append("       ,IncludeCalendar = @IncludeCalendar ");
            sb.Append("       ,UpdatedOn = GetDate() ");
            sb.Append("       ,UpdatedBy = @UpdatedBy ");
            sb.Append("       ,Deleted = @Deleted ");
            sb.Append("       ,BudgetCurrency = @BudgetCurrency ");
            // CampaignId appears only in the WHERE clause. If no row matches, ExecuteNonQuery
            // affects zero rows and this method raises no error.
            sb.Append("WHERE   CampaignId = @CampaignId ");
            using (System.Data.SqlClient.SqlConnection connection = (System.Data.SqlClient.SqlConnection)SqlDB.CreateConnection())
            {
                connection.Open();
                System.Data.Common.DbTransaction tran = connection.BeginTransaction();
                try
                {
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(SqlDB, sb.ToString()))
                    {
                        dbCommand.Connection = connection;
                        dbCommand.Transaction = tran;

                        SqlDB.AddInParameter(dbCommand, "CampaignCategoryId", System.Data.DbType.Guid, ReadProperty(CampaignCategoryIdProperty).DBValue);
                        // Parameters bind by name, so their order need not follow the SQL text.
                        SqlDB.AddInParameter(dbCommand, "CampaignId", System.Data.DbType.Guid, ReadProperty(CampaignIdProperty));
                        SqlDB.AddInParameter(dbCommand, "Name", System.Data.DbType.String, ReadProperty(NameProperty));
                        SqlDB.AddInParameter(dbCommand, "Description", System.Data.DbType.String, ReadProperty(DescriptionProperty));
                        SqlDB.AddInParameter(dbCommand, "WebPage", System.Data.DbType.AnsiString, ReadProperty(WebPageProperty));
                        SqlDB.AddInParameter(dbCommand, "StartDate", System.Data.DbType.DateTime, ReadProperty(StartDateProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "EndDate", System.Data.DbType.DateTime, ReadProperty(EndDateProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "ProjectedRevenue", System.Data.DbType.Currency, ReadProperty(ProjectedRevenueProperty));
                        SqlDB.AddInParameter(dbCommand, "MarketingContactId", System.Data.DbType.Guid, ReadProperty(MarketingContactIdProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "OrganizerId", System.Data.DbType.Guid, ReadProperty(OrganizerIdProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "PrimaryContactId", System.Data.DbType.Guid, ReadProperty(PrimaryContactIdProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "SecondContactId", System.Data.DbType.Guid, ReadProperty(SecondContactIdProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "IncludeCalendar", System.Data.DbType.Boolean, ReadProperty(IncludeCalendarProperty));
                        SqlDB.AddInParameter(dbCommand, "UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        SqlDB.AddInParameter(dbCommand, "Deleted", System.Data.DbType.Boolean, ReadProperty(DeletedProperty));
                        SqlDB.AddInParameter(dbCommand, "BudgetCurrency", System.Data.DbType.AnsiString, ReadProperty(BudgetCurrencyProperty).DBValue);

                        dbCommand.ExecuteNonQuery();
                    }
                    // As in insert, children are saved after the campaign row inside the same
                    // transaction.
                    FieldManager.UpdateChildren(tran);

                    tran.Commit();
                }
                catch (Exception)
                {
                    tran.Rollback();
                    throw;
                }

                connection.Close();
            }

        }
        #endregion

        #region Self Delete

        /// <summary>
        /// Deletes this instance from the database.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Passes the object's own CampaignId, so a self delete and DeleteCampaign(id) run the
            // same code.
            DataPortal_Delete(new SingleCriteria<CampaignEntity, Guid>(ReadProperty(CampaignIdProperty)));
        }

        #endregion

        #region Delete

        /// <summary>
        /// Deletes the specified campaign
        /// </summary>
        private void DataPortal_Delete(SingleCriteria<CampaignEntity, Guid> criteria)
        {
            // The logged-in user is put in UpdatedBy here so that it can be sent as ResourceId
            // below.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));


            SqlDatabase SqlDB = CPUtilities.CreateDatabase();
            // No transaction is opened here; the stored procedure runs as a single command.
            using (System.Data.SqlClient.SqlConnection connection = (System.Data.SqlClient.SqlConnection)SqlDB.CreateConnection())
            {
                connection.Open();
                using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(SqlDB, "DeleteCampaign"))
                {
                    dbCommand.Connection = connection;
                    SqlDB.AddInParameter(dbCommand, "CampaignId", System.Data.DbType.Guid, criteria.Value);
                    SqlDB.AddInParameter(dbCommand, "ResourceId", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    // Boolean output parameter that the procedure sets to report whether it
                    // deleted the campaign.
                    SqlDB.AddOutParameter(dbCommand, "Deleted", System.Data.DbType.Boolean, 1);
                    dbCommand.ExecuteNonQuery();
                    // A false result raises RecordNotDeletedWarning, so callers see a refused
                    // delete as an exception. If the output is left NULL, Convert.ToBoolean throws
                    // InvalidCastException.
                    var result = Convert.ToBoolean(SqlDB.GetParameterValue(dbCommand, "Deleted"));
                    if (!result)
                    {
                        throw new RecordNotDeletedWarning();
                    }
                }
                connection.Close();
            }

        }
        #endregion
        #endregion

        #region Business Rules

        /// <summary>
        /// This rule checks that revenue is not negative and does not exceed the money range, and
        /// that a currency is chosen for revenue above zero. Only the first problem found is reported.
        /// </summary>
        private class ValidateProjectedRevenueRule : CPBusinessRule
        {
            /// <summary>
            /// Only ProjectedRevenue is an input property; BudgetCurrency is read from the target
            /// object and is registered as an affected property.
            /// </summary>
            public ValidateProjectedRevenueRule(Csla.Core.IPropertyInfo primaryProperty, Csla.Core.IPropertyInfo affectedProperty, string fieldCaption, string fieldCaption2, int apiErrorCode) : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
                AffectedProperties.Add(affectedProperty);
            }

            protected override void Execute(IRuleContext context)
            {
                CampaignEntity campaign = (CampaignEntity)context.Target;
                // Values above this limit fail: 922337203685478 is rejected and 922337203685477
                // passes.
                decimal upperLimit = 922337203685477M;

                // The checks run in order and each error returns at once. For example, -5 reports
                // only the negative-value message, even when no currency is set.
                if (campaign.ProjectedRevenue != null && campaign.ProjectedRevenue < 0)
                {
                    var pn = PageContentNameValueList.GetStrings(new string[] { "91326" });
                    string message = pn.GetPageContentValue("91326");
                    context.AddErrorResult(PrimaryProperty, message);
                    return;
                }

                if (campaign.ProjectedRevenue != null && campaign.ProjectedRevenue > upperLimit)
                {
                    var pn = PageContentNameValueList.GetStrings(new string[] { "98257", "98796" });
                    // The message template is given the text of 98796 and the limit written out as
                    // a number.
                    string message = pn.GetPageContentValue("98257", pn.GetPageContentValue("98796"), upperLimit.ToString());
                    context.AddErrorResult(PrimaryProperty, message);
                    return;
                }

                // This rule is also listed against BudgetCurrency. Revenue above zero then needs a
                // currency, as in the currency rule; a null or zero revenue needs none.
                if ((campaign.ProjectedRevenue ?? 0) > 0 && (campaign.BudgetCurrency == null || campaign.BudgetCurrency.Id.Length == 0))
                {
                    var pn = PageContentNameValueList.GetStrings(new string[] { "91931" });
                    string message = pn.GetPageContentValue("91931");
                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// Reports on whichever date the rule was added for, but always compares the campaign's
        /// StartDate with its EndDate.
        /// </summary>
        private class ValidateDateRule : CPBusinessRule
        {
            public ValidateDateRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode) : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                CampaignEntity campaign = (CampaignEntity)context.Target;

                // Only the order of the dates is checked: either date may be empty, and equal
                // dates pass. Example: start 1 May with end 1 May passes; start 2 May with end 1
                // May fails on both date fields.
                if (!campaign.StartDate.IsEmpty)
                {
                    if (!campaign.EndDate.IsEmpty && campaign.StartDate > campaign.EndDate)
                    {
                        var endDateCaption = PageContentNameValueList.GetStrings(new string[] { "63159" });
                        string message = endDateCaption.GetPageContentValue("63159");
                        context.AddErrorResult(PrimaryProperty, message);
                    }
                }
            }
        }

        /// <summary>
        /// Reports on BudgetCurrency when revenue is above zero and no currency is chosen; a null
        /// revenue is treated as 0.
        /// </summary>
        private class ValidateBudgetCurrencyRule : CPBusinessRule
        {
            /// <summary>
            /// fieldCaption is passed as the base's second caption, with the first caption left
            /// empty.
            /// </summary>
            public ValidateBudgetCurrencyRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                CampaignEntity campaign = (CampaignEntity)context.Target;

                // Uses the code field's IsEmpty, while the revenue rule tests the length of Id.
                // Example: revenue 250 with no currency gives this message on BudgetCurrency and
                // the revenue rule's message on ProjectedRevenue.
                if (campaign.BudgetCurrency.IsEmpty && (campaign.ProjectedRevenue??0) > 0)
                {
                    var pn = PageContentNameValueList.GetStrings(new string[] { "91931" });
                    string message = pn.GetPageContentValue("91931");
                    context.AddErrorResult(PrimaryProperty, message);
                }
            }
        }
        #endregion
    }
}
