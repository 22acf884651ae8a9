/*
 * Represents one history entry of a request as a CSLA child object. It is created from its parent
 * RequestEntity, filled from a data reader row, or written to the RequestHistory table, and is
 * never saved on its own. Child_Create and Child_Fetch both start by giving CreatedBy a
 * placeholder identity and end by running the business rules. Those rules are built from metadata
 * and page content loaded for this entity name. Child_Insert runs a parameterized INSERT on a
 * connection supplied by the caller and stamps the creator from the logged-in user, while
 * Child_Update writes nothing. The owning list reaches these methods through
 * DataPortal.CreateChild and DataPortal.FetchChild.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;

#region Albezo Using Statements

using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using System.Linq.Expressions;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

#endregion

namespace Albezo.BusinessServices.Request
{
    #region RequestHistoryEntity

    [Serializable()]
    public class RequestHistoryEntity : CPBusinessBase<RequestHistoryEntity>, IMetadata
    {

        #region Biz

        #region Properties

        /// <summary>
        /// Has no setter and is set only through LoadProperty. The id is therefore fixed by
        /// Child_Create, which assigns a new Guid, or by Child_Fetch, which loads the stored value.
        /// </summary>
        public static readonly PropertyInfo<Guid> RequestHistoryIdProperty = RegisterProperty<Guid>(p => p.RequestHistoryId);
        /// <summary>
        /// Gets the Request History Id.
        /// </summary>
        /// <value>The Request History Id.</value>
        public Guid RequestHistoryId
        {
            get { return GetProperty(RequestHistoryIdProperty); }
        }
        public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(p => p.RequestId);
        /// <summary>
        /// Gets the Request Id.
        /// </summary>
        /// <value>The Request Id.</value>
        public Guid RequestId
        {
            get { return GetProperty(RequestIdProperty); }
        }
        /// <summary>
        /// Child_Create seeds this from the parent request's CustomerId.Id; a later set replaces
        /// that value before insert.
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);
        /// <summary>
        /// Gets or sets the Customer Id.
        /// </summary>
        /// <value>The Customer Id.</value>
        public Guid CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }
        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(p => p.EngagementId);
        /// <summary>
        /// Gets or sets the Engagement Id.
        /// </summary>
        /// <value>The Engagement Id.</value>
        public Guid EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }
        public static readonly PropertyInfo<string> TraceProperty = RegisterProperty<string>(p => p.Trace);
        /// <summary>
        /// Gets or sets the Trace.
        /// </summary>
        /// <value>The Trace.</value>
        public string Trace
        {
            get { return GetProperty(TraceProperty); }
            set { SetProperty(TraceProperty, value); }
        }
        public static readonly PropertyInfo<string> DetailsProperty = RegisterProperty<string>(p => p.Details);
        /// <summary>
        /// Gets or sets the Details.
        /// </summary>
        /// <value>The Details.</value>
        public string Details
        {
            get { return GetProperty(DetailsProperty); }
            set { SetProperty(DetailsProperty, value); }
        }
        public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(p => p.Status);
        /// <summary>
        /// Gets or sets the Status.
        /// </summary>
        /// <value>The Status.</value>
        public string Status
        {
            get { return GetProperty(StatusProperty); }
            set { SetProperty(StatusProperty, value); }
        }
        /// <summary>
        /// Has no setter and is not sent by Child_Insert. The stored value comes from the
        /// database's GETDATE(), and this property holds it only after Child_Fetch.
        /// </summary>
        public static readonly PropertyInfo<DateTime> CreatedOnProperty = RegisterProperty<DateTime>(p => p.CreatedOn);
        /// <summary>
        /// Gets the Created On.
        /// </summary>
        /// <value>The Created On.</value>
        public DateTime CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }
        /// <summary>
        /// A reference type, so InitializeReferenceTypeProperties gives it an empty-Guid identity
        /// before any create or fetch, keeping it non-null. Child_Insert later replaces it with the
        /// logged-in user.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Gets the Created By.
        /// </summary>
        /// <value>The Created By.</value>
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }
        public static readonly PropertyInfo<bool> PublicCommentProperty = RegisterProperty<bool>(p => p.PublicComment);
        /// <summary>
        /// Gets or sets the Public Comment.
        /// </summary>
        /// <value>The Public Comment.</value>
        public bool PublicComment
        {
            get { return GetProperty(PublicCommentProperty); }
            set { SetProperty(PublicCommentProperty, value); }
        }
        #endregion

        public MetaDataEntityList MetaData
        {
            //with built-in cache we rarely will pay for a trip to the database
            get
            {
                // This entity and RequestHistoryEntityList ask the cache for the same key, so they
                // share one metadata set. Each read builds a new MetadataCache wrapper.
                return new MetadataCache().Get("RequestHistoryEntity");
            }
        }
        #region Rules
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            // The two tab id strings are passed unchanged to the loader along with the entity
            // name. The page content and metadata it returns then drive AddRules.
            var tabIds = new MobileList<string> {"99999", "99998"};
            var bizrulesLoader = BusinessRulesLoaderCommand.Execute(tabIds, "RequestHistoryEntity");
            AddRules(bizrulesLoader.PageContent, bizrulesLoader.MetaData);
        }


        #endregion

        //Internal methods
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            #region Metadata rules
            // Null metadata skips the metadata-driven rules instead of failing.
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }
            #endregion

            #region Pagecontent rules
            if (pc != null)
            {
                // The page content only decides whether this rule is added; nothing inside pc is
                // read. Any non-null result therefore adds the Status length rule with 3 as its
                // limit.
                BusinessRules.AddRule(new StringMaxLengthRule(StatusProperty, "X-History Status", 3)); 
            }
            #endregion
        }



        #endregion


        #region From Old Entity Class

        /// <summary>
        /// The public parameterless constructor lets DataPortal.CreateChild and FetchChild build
        /// the object. MarkAsChild makes it save only through its parent, and disabling
        /// IEditableObject keeps data binding from opening or cancelling edit levels on it.
        /// </summary>
        public RequestHistoryEntity()
        {
            // Use factory methods and do not use direct creation.

            MarkAsChild();
            DisableIEditableObject = true;
        }

        protected void InitializeReferenceTypeProperties()
        {
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(Guid.Empty));
        }

        /// <summary>
        /// criteria.Value is the parent RequestEntity. Its CustomerId and EngagementId are identity
        /// fields, so only their Id Guids are copied, while RequestId is copied directly.
        /// </summary>
        protected void Child_Create(SingleCriteria<RequestHistoryEntity, RequestEntity> criteria)
        {
            InitializeReferenceTypeProperties();

            LoadProperty(RequestHistoryIdProperty, Guid.NewGuid());
            LoadProperty(RequestIdProperty, criteria.Value.RequestId);
            LoadProperty(CustomerIdProperty, criteria.Value.CustomerId.Id);
            LoadProperty(EngagementIdProperty, criteria.Value.EngagementId.Id);
            

            // Rules run right away, so a new entry's broken rules are known before any save.
            BusinessRules.CheckRules();
        }

        internal static RequestHistoryEntity GetRequestHistoryEntity(CPSafeDataReader reader)
        {
            // Reads the reader's current row, so the caller must already have called Read, as
            // RequestHistoryEntityList.Child_Fetch does.
            return DataPortal.FetchChild<RequestHistoryEntity>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeReferenceTypeProperties();

            // Column names must match the query that produced the reader. CreatedBy is assembled
            // from an id column plus two name columns.
            LoadProperty(RequestHistoryIdProperty, reader.GetGuid("RequestHistoryId"));
            LoadProperty(RequestIdProperty, reader.GetGuid("RequestId"));
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty(TraceProperty, reader.GetString("Trace"));
            LoadProperty(DetailsProperty, reader.GetString("Details"));
            LoadProperty(StatusProperty, reader.GetString("Status"));
            LoadProperty(CreatedOnProperty, reader.GetDateTime("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(PublicCommentProperty, reader.GetBoolean("PublicComment"));

            BusinessRules.CheckRules();
        }

        protected void Child_Insert(SqlConnection connection)
        {
            // The creator is taken from GlobalContext at insert time, overriding whatever was
            // loaded. A missing entry or a value that is not a Guid string throws here, before any
            // SQL runs.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            var db = CPUtilities.CreateDatabase();

            // CreatedOn is filled by the server's GETDATE() rather than by a parameter, so the
            // insert leaves the in-memory CreatedOn unchanged.
            const string insertProc = @"INSERT INTO RequestHistory 
                                    (RequestId, 
                                     CustomerId, 
                                     EngagementId, 
                                     RequestHistoryId, 
                                     Trace, 
                                     Details, 
                                     [Status], 
                                     CreatedOn, 
                                     CreatedBy, 
                                     PublicComment) 
                            VALUES     (@RequestId,@CustomerId,@EngagementId,@RequestHistoryId,@Trace,@Details,@Status,GETDATE(),@CreatedBy,@PublicComment)";

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, insertProc))
            {
                // Runs on the caller's open connection rather than one from db, so the insert
                // shares the parent's connection; db only builds the command and its parameters.
                dbCommand.Connection = connection;

                db.AddInParameter(dbCommand, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty));
                db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(dbCommand, "@RequestHistoryId", DbType.Guid, ReadProperty(RequestHistoryIdProperty));
                db.AddInParameter(dbCommand, "@Trace", DbType.String, ReadProperty(TraceProperty));
                db.AddInParameter(dbCommand, "@Details", DbType.String, ReadProperty(DetailsProperty));
                db.AddInParameter(dbCommand, "@Status", DbType.String, ReadProperty(StatusProperty));
                // Only the creator's Id is stored; the name parts of the identity stay in memory.
                db.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                db.AddInParameter(dbCommand, "@PublicComment", DbType.Boolean, ReadProperty(PublicCommentProperty));

                // execute
                dbCommand.ExecuteNonQuery();
            }
        }

        protected void Child_Update(SqlConnection connection)
        {
            // not needed (there are no editable columns)
        }

        #endregion
    }
    #endregion
}
