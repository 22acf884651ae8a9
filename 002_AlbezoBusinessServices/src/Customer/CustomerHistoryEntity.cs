/*
 * Represents one customer history record as an editable child object. A new record gets a fresh id
 * for a given customer. A fetched record is loaded from a reader row holding only Trace, Comments
 * and CreatedOn. Saving writes an INSERT inside the parent's transaction. Validation rules come
 * from metadata plus a special-character check on Comments, both loaded when rules are set up, and
 * insertion first queries ServerSettings, writing nothing when no row there has
 * CustomerHistoryTracking set to 1.
 */
using System;
using System.Data;
using System.Text;

using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;
using Csla.Rules;

namespace Albezo.BusinessServices.Customer
{
	#region CustomerHistoryEntity

    [Serializable()]
    public class CustomerHistoryEntity : CPBusinessBase<CustomerHistoryEntity>, IMetadata
    {
        #region Properties

		/// <summary>
		/// HistoryId is the row key; Child_Create fills it with a new Guid, while Child_Fetch
		/// leaves it at its default because the list queries do not select it.
		/// </summary>
		public static readonly PropertyInfo<Guid> HistoryIdProperty = RegisterProperty<Guid>(p => p.HistoryId);

		public Guid HistoryId
		{
			get { return GetProperty(HistoryIdProperty); }
			set { SetProperty(HistoryIdProperty, value); }
		}

		public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);

		/// <summary>
		/// There is no setter, so outside code cannot change it; its value comes only from the
		/// criteria passed to Child_Create.
		/// </summary>
		public Guid CustomerId
		{
			get { return GetProperty(CustomerIdProperty); }
		}

		public static readonly PropertyInfo<Guid> ReferenceIdProperty = RegisterProperty<Guid>(p => p.ReferenceId);

		public Guid ReferenceId
		{
			get { return GetProperty(ReferenceIdProperty); }
			set { SetProperty(ReferenceIdProperty, value); }
		}

		public static readonly PropertyInfo<String> CustomerHistoryTypeProperty = RegisterProperty<String>(p => p.CustomerHistoryType);

		public String CustomerHistoryType
		{
			get { return GetProperty(CustomerHistoryTypeProperty); }
			set { SetProperty(CustomerHistoryTypeProperty, value); }
		}

		public static readonly PropertyInfo<Int16> FilterProperty = RegisterProperty<Int16>(p => p.Filter);

		public Int16 Filter
		{
			get { return GetProperty(FilterProperty); }
			set { SetProperty(FilterProperty, value); }
		}

		public static readonly PropertyInfo<String> TraceProperty = RegisterProperty<String>(p => p.Trace);

		public String Trace
		{
			get { return GetProperty(TraceProperty); }
			set { SetProperty(TraceProperty, value); }
		}

		public static readonly PropertyInfo<String> CommentsProperty = RegisterProperty<String>(p => p.Comments);

		public String Comments
		{
			get { return GetProperty(CommentsProperty); }
			set { SetProperty(CommentsProperty, value); }
		}

		/// <summary>
		/// The INSERT stores GETDATE() rather than this value, so setting CreatedOn before saving
		/// does not change the stored row.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

		public SmartDate CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
			set { SetProperty(CreatedOnProperty, value); }
		}

        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);

        public IdentityField<Guid> CreatedBy
		{
			get { return GetProperty(CreatedByProperty); }
			set { SetProperty(CreatedByProperty, value); }
		}

        /// <summary>
        /// Metadata is looked up by the fixed key "CustomerHistoryEntity", the same key the list
        /// class uses, so both share one metadata definition.
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get
            {
                return new MetadataCache().Get("CustomerHistoryEntity");
            }
        }
        #endregion

        #region Business Rules

        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // These two page content ids are handed to the loader command, which returns both the
            // page content and the metadata that AddRules consumes.
            MobileList<string> pageContentIdForSpecialCharCheck = new MobileList<string> { "96211", "98202" };
            var brc = BusinessRulesLoaderCommand.Execute(pageContentIdForSpecialCharCheck);
            AddRules(brc.PageContent, brc.MetaData);
        }

        /// <summary>
        /// Each source is optional: null metadata skips the metadata rules, and null page content
        /// skips the Comments special-character rule, leaving Comments unchecked.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
                metaData.AddMetaDataRules(this.BusinessRules, FieldManager);

            if (pc != null)
                BusinessRules.AddRule(new ValidateSpecialCharRule(CommentsProperty, pc.GetPageContentValue("98202"), pc.GetPageContentValue("96211"), -9));
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Marked as a child, so it is saved through its parent list rather than on its own;
        /// IEditableObject support is turned off for data binding.
        /// </summary>
        public CustomerHistoryEntity()
		{
            this.MarkAsChild();
            this.DisableIEditableObject = true;
        }

        protected void InitializeReferenceTypeProperties()
        {
            this.InitializeIdentityFields();
        }

		protected void Child_Create(SingleCriteria<CustomerHistoryEntity, Guid> customerId)
		{
			InitializeReferenceTypeProperties();

			// LoadProperty skips rule checks, so rules are run once explicitly after both ids are
			// set, giving the new item an up-to-date broken-rules state.
			LoadProperty(HistoryIdProperty, System.Guid.NewGuid());
			LoadProperty(CustomerIdProperty, customerId.Value);
			BusinessRules.CheckRules();
		}

		internal static CustomerHistoryEntity GetHistoryEntity(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<CustomerHistoryEntity>(reader);
		}

		protected void Child_Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			InitializeReferenceTypeProperties();

			// Only the three columns the list queries select are read; every other property keeps
			// its default on fetched items.
			LoadProperty(TraceProperty, reader.GetString("Trace"));
			LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
			BusinessRules.CheckRules();
		}
		
		/// <summary>
		/// Receives the parent's transaction; both commands use its connection, and the insert is
		/// also enlisted in it so it commits or rolls back with the parent's save.
		/// </summary>
		protected void Child_Insert(DbTransaction tx)
		{
			// Check is customer history tracking is active (ServerSetting)
			SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
			
			// TOP 1 1 returns a single row when at least one ServerSettings row has tracking
			// enabled, so reader.Read below acts as the on/off switch.
			sb.Append("SELECT  TOP 1 1 ");
			sb.Append("FROM    dbo.ServerSettings WITH (NOLOCK) ");
			sb.Append("WHERE   CustomerHistoryTracking = 1 ");

			DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sb.ToString());
			dbCommand.Connection = tx.Connection;
			using (Albezo.CommonServices.BO.Data.CPSafeDataReader reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(dbCommand)))
			{
				dbCommand.Dispose();
				// No row means tracking is off, and the method returns without writing anything or
				// raising an error.
				if (reader.Read())
				{
					sb = new StringBuilder();

					sb.Append("INSERT INTO CustomerHistory ");
					sb.Append("           (CustomerId, ");
					sb.Append("            HistoryId, ");
					sb.Append("            ReferenceId, ");
					sb.Append("            CustomerHistoryType, ");
					sb.Append("            Filter, ");
					sb.Append("            Trace, ");
					sb.Append("            Comments, ");
					sb.Append("            CreatedOn, ");
					sb.Append("            CreatedBy) ");
					sb.Append("VALUES     (@CustomerId,@HistoryId,@ReferenceId,@CustomerHistoryType,@Filter,@Trace,@Comments,GETDATE(),@CreatedBy)");

					using (dbCommand = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
					{
						dbCommand.Connection = tx.Connection;
						dbCommand.Transaction = tx;

						db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
						db.AddInParameter(dbCommand, "@HistoryId", DbType.Guid, ReadProperty(HistoryIdProperty));
						db.AddInParameter(dbCommand, "@ReferenceId", DbType.Guid, ReadProperty(ReferenceIdProperty));
						db.AddInParameter(dbCommand, "@CustomerHistoryType", DbType.String, ReadProperty(CustomerHistoryTypeProperty));
						db.AddInParameter(dbCommand, "@Filter", DbType.String, ReadProperty(FilterProperty));
						db.AddInParameter(dbCommand, "@Trace", DbType.String, ReadProperty(TraceProperty));
						db.AddInParameter(dbCommand, "@Comments", DbType.String, ReadProperty(CommentsProperty));
						// Only the Id part of the CreatedBy identity field is stored.
						db.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);

						dbCommand.ExecuteNonQuery();
					}
				}
			}
		}

        #endregion
    }
    #endregion

}
