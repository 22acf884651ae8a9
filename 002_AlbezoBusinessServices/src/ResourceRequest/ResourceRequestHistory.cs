/*
 * Holds one history row of a resource request as a CSLA child object, plus a list of such rows;
 * both are loaded from one CPSafeDataReader and saved inside a transaction the parent owns. The
 * list's Child_Fetch walks the reader and passes each current row to GetItem, whose Child_Fetch
 * sets defaults, maps the columns through Fetch and then checks rules. On save, new rows go
 * through Child_Insert, which stamps the logged-in user and writes dbo.ProjectedResourcesHistory,
 * and deleted rows go through Child_DeleteSelf, keyed on RequestHistoryId. Child_Update writes
 * nothing for the row itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.Common;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Shared.CommandObjects;

namespace Albezo.BusinessServices.ResourceRequest
{
	#region Business Object

	/// <summary>
	/// Each IdentityField property pairs an id or code with display names read from extra columns,
	/// and the formatting extensions show those names through Name.
	/// </summary>
	[Serializable]
	public class ResourceRequestHistoryEntity : CPBusinessBase<ResourceRequestHistoryEntity>
	{
		#region Properties

        /// <summary>Gets/Sets the RequestId</summary>
        public System.Guid RequestId
        {
            get { return GetProperty<System.Guid>(RequestIdProperty); }
            set { SetProperty<System.Guid>(RequestIdProperty,value); }
        }

        /// <summary>Gets/Sets the RequestHistoryId</summary>
        public System.Guid RequestHistoryId
        {
            get { return GetProperty<System.Guid>(RequestHistoryIdProperty); }
            set { SetProperty<System.Guid>(RequestHistoryIdProperty,value); }
        }

        /// <summary>Gets/Sets the CreatedOn</summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>Gets/Sets the CreatedBy</summary>
        public IdentityField<System.Guid> CreatedBy
        {
            // Child_Insert overwrites this with the logged-in user, so a value a caller sets here
            // is not what gets stored.
            get { return GetProperty<IdentityField<System.Guid>>(CreatedByProperty); }
            set { SetProperty<IdentityField<System.Guid>>(CreatedByProperty, value); }
        }

        /// <summary>Gets/Sets the FromRMV</summary>
        public System.Boolean FromRMV
        {
            // Fetch loads this column, but it is not among the columns Child_Insert writes.
            get { return GetProperty<System.Boolean>(FromRMVProperty); }
            set { SetProperty<System.Boolean>(FromRMVProperty,value); }
        }

        /// <summary>Gets/Sets the HistoryResourceId</summary>
        public IdentityField<System.Nullable<System.Guid>> HistoryResourceId
        {
            get { return GetProperty<IdentityField<System.Nullable<System.Guid>>>(HistoryResourceIdProperty); }
            set { SetProperty<IdentityField<System.Nullable<System.Guid>>>(HistoryResourceIdProperty, value); }
        }

        /// <summary>Gets/Sets the HistoryRMResourceId</summary>
        public IdentityField<System.Nullable<System.Guid>> HistoryRMResourceId
        {
            get { return GetProperty<IdentityField<System.Nullable<System.Guid>>>(HistoryRMResourceIdProperty); }
            set { SetProperty<IdentityField<System.Nullable<System.Guid>>>(HistoryRMResourceIdProperty, value); }
        }
             
        /// <summary>Gets/Sets the Details</summary>
        public System.String Details
        {
            // Holds either free text, shown as a note, or a delimited list that FormatList parses
            // when it contains Delimiter3.
            get { return GetProperty<System.String>(DetailsProperty); }
            set { SetProperty<System.String>(DetailsProperty,value); }
        }

        /// <summary>Gets/Sets the Status</summary>
        public IdentityField<System.String> Status
        {
            // Fetch fills this from a code column and its description column, and only its DBValue
            // is sent on insert.
            get { return GetProperty<IdentityField<System.String>>(StatusProperty); }
            set { SetProperty<IdentityField<System.String>>(StatusProperty, value); }
        }

        /// <summary>Gets/Sets the HistoryRequestedResourceId</summary>
        public IdentityField<System.Nullable<System.Guid>> HistoryRequestedResourceId
        {
            get { return GetProperty<IdentityField<System.Nullable<System.Guid>>>(HistoryRequestedResourceIdProperty); }
            set { SetProperty<IdentityField<System.Nullable<System.Guid>>>(HistoryRequestedResourceIdProperty, value); }
        }

        /// <summary>Gets/Sets the HistoryRMWorkgroupId</summary>
        public IdentityField<System.Nullable<System.Guid>> HistoryRMWorkgroupId
        {
            get { return GetProperty<IdentityField<System.Nullable<System.Guid>>>(HistoryRMWorkgroupIdProperty); }
            set { SetProperty<IdentityField<System.Nullable<System.Guid>>>(HistoryRMWorkgroupIdProperty, value); }
        }
        
		#endregion

		#region Registered Properties

        /// <summary>RequestId property definition.</summary>
        public static readonly PropertyInfo<System.Guid> RequestIdProperty = RegisterProperty<System.Guid>(c => c.RequestId);

        /// <summary>RequestHistoryId property definition.</summary>
        public static readonly PropertyInfo<System.Guid> RequestHistoryIdProperty = RegisterProperty<System.Guid>(p => p.RequestHistoryId);

        /// <summary>CreatedOn property definition.</summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

        /// <summary>CreatedBy property definition.</summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);

        /// <summary>FromRMV property definition.</summary>
        public static readonly PropertyInfo<System.Boolean> FromRMVProperty = RegisterProperty<System.Boolean>(c => c.FromRMV);

        /// <summary>HistoryResourceId property definition.</summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> HistoryResourceIdProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(c => c.HistoryResourceId);

        /// <summary>HistoryRMResourceId property definition.</summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> HistoryRMResourceIdProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(c => c.HistoryRMResourceId);

        /// <summary>Details property definition.</summary>
        public static readonly PropertyInfo<System.String> DetailsProperty = RegisterProperty<System.String>(c => c.Details);

        /// <summary>Status property definition.</summary>
        public static readonly PropertyInfo<IdentityField<System.String>> StatusProperty = RegisterProperty<IdentityField<System.String>>(c => c.Status);

        /// <summary>HistoryRequestedResourceId property definition.</summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> HistoryRequestedResourceIdProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(c => c.HistoryRequestedResourceId);

        /// <summary>HistoryRMWorkgroupId property definition.</summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> HistoryRMWorkgroupIdProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(c => c.HistoryRMWorkgroupId);
        
		#endregion

		#region Constructor

		/// <summary>
		/// Setting DisableIEditableObject keeps data-binding controls from driving the object's
		/// edit levels through IEditableObject.
		/// </summary>
		public ResourceRequestHistoryEntity()
		{
			this.DisableIEditableObject = true;
		}

		#endregion

		#region Factory Methods

		/// <summary>
		/// The reader must already be positioned on a row, as the list's Child_Fetch loop ensures.
		/// FetchChild marks the result as an existing child rather than a new one.
		/// </summary>
		internal static ResourceRequestHistoryEntity GetItem(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<ResourceRequestHistoryEntity>(reader);
		}
		#endregion

		#region Initialization

		protected void InitializeLists()
		{
		}

		#endregion

		#region Base Overrides

		/// <summary>
		/// The criteria carries the parent request, but the body does not read it. Defaults are set
		/// first so that the rule check runs against initialized fields.
		/// </summary>
		protected void Child_Create(SingleCriteria<ResourceRequestHistoryEntity, ResourceRequestEntity> criteria)
		{

			/* set identity and other non-null property defaults */
			this.InitializeIdentityFields();

			/* initialize any object lists */
			InitializeLists();

            BusinessRules.CheckRules();
		}

		/// <summary>
		/// Defaults are set before Fetch so that every column Fetch loads overwrites them, and
		/// rules are checked last so they see the loaded values.
		/// </summary>
		protected void Child_Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			/* set identity and other non-null property defaults */
			InitializeIdentityFields();

			/* initialize any object lists */
			InitializeLists();

			Fetch(reader);
            BusinessRules.CheckRules();
		}

		protected void Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
            // Column names must match the result set exactly; note the lowercase "details" and
            // "workgroupname" columns below.
            LoadProperty(RequestIdProperty, reader.GetGuid("RequestId"));
            LoadProperty(RequestHistoryIdProperty, reader.GetGuid("RequestHistoryId"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // Builds the identity from the id column plus two name columns, the second being an
            // alternate name.
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(FromRMVProperty, reader.GetBoolean("FromRMV"));
            LoadProperty(HistoryResourceIdProperty, reader.GetNullableIdentityField("HistoryResourceId", "HistoryResourceName", "HistoryResourceAlternateName"));
            LoadProperty(HistoryRMResourceIdProperty, reader.GetNullableIdentityField("HistoryRMResourceId", "RMResourceName", "RMResourceAlternateName"));
            LoadProperty(DetailsProperty, reader.GetString("details"));
            LoadProperty(StatusProperty, reader.GetCodeField("Status", "StatusDescription"));
            LoadProperty(HistoryRequestedResourceIdProperty, reader.GetNullableIdentityField("HistoryRequestedResourceId", "RequestedResourceName", "RequestedResourceAlternateName"));
            // Unlike the other nullable identities, the workgroup is built from only one name
            // column.
            LoadProperty(HistoryRMWorkgroupIdProperty, reader.GetNullableIdentityField("HistoryRMWorkgroupId", "workgroupname"));
        }
		
       
		/// <summary>
		/// Runs only for new children, joining the parent's transaction so the insert commits or
		/// rolls back with the rest of the save.
		/// </summary>
		protected void Child_Insert(DbTransaction tx)
		{
			// Parses GlobalContext["LoggedInUser"] as a Guid. If the entry is missing or not in
			// Guid form, this throws before any SQL runs.
			LoadProperty(CreatedByProperty, new IdentityField<System.Guid>(new System.Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

			/* Insert business object */
			Database db = CPUtilities.CreateDatabase();
			var sbSql = new StringBuilder(512);

			sbSql.Append("INSERT INTO   dbo.ProjectedResourcesHistory (");
            sbSql.Append("             Requestid ");
            sbSql.Append("            ,RequestHistoryId ");
            sbSql.Append("            ,Details ");
            sbSql.Append("            ,Status ");
            sbSql.Append("            ,HistoryResourceId ");
            sbSql.Append("            ,HistoryRMResourceid ");
            sbSql.Append("            ,HistoryRequestedResourceId ");
            sbSql.Append("            ,HistoryRMWorkgroupId ");
            sbSql.Append("            ,CreatedOn ");
            sbSql.Append("            ,CreatedBy ");
			sbSql.Append(") VALUES (");
            sbSql.Append("             @Requestid ");
            // RequestHistoryId and CreatedOn are generated by the server (Newid(), GetDate()). The
            // object's own values for them are not sent, and they are not read back after the
            // insert.
            sbSql.Append("            ,Newid() ");
            sbSql.Append("            ,@Details ");
            sbSql.Append("            ,@Status ");
            sbSql.Append("            ,@HistoryResourceId ");
            sbSql.Append("            ,@HistoryRMResourceid ");
            sbSql.Append("            ,@HistoryRequestedResourceId ");
            sbSql.Append("            ,@HistoryRMWorkgroupId ");
            sbSql.Append("            ,GetDate() ");
            sbSql.Append("            ,@CreatedBy ");
			sbSql.Append(")");


			// The command is built from the Database object but run on the transaction's
			// connection, not on a new connection.
			using (DbCommand dbSelectCommand = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
			{
				dbSelectCommand.Connection = tx.Connection;
				dbSelectCommand.Transaction = tx;

				db.AddInParameter(dbSelectCommand, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty));
				db.AddInParameter(dbSelectCommand, "@Details", DbType.String, ReadProperty(DetailsProperty));
				// For IdentityField properties only DBValue is bound, so the display names are
				// never written; they come back only through the fetch query's joined columns.
				db.AddInParameter(dbSelectCommand, "@Status", DbType.String, ReadProperty(StatusProperty).DBValue);
				db.AddInParameter(dbSelectCommand, "@HistoryResourceId", DbType.Guid, ReadProperty(HistoryResourceIdProperty).DBValue);
				db.AddInParameter(dbSelectCommand, "@HistoryRMResourceid", DbType.Guid, ReadProperty(HistoryRMResourceIdProperty).DBValue);
				db.AddInParameter(dbSelectCommand, "@HistoryRequestedResourceId", DbType.Guid, ReadProperty(HistoryRequestedResourceIdProperty).DBValue);
				db.AddInParameter(dbSelectCommand, "@HistoryRMWorkgroupId", DbType.Guid, ReadProperty(HistoryRMWorkgroupIdProperty).DBValue);
				db.AddInParameter(dbSelectCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
				 
				// The number of affected rows is not checked.
				dbSelectCommand.ExecuteNonQuery();
			}
			// Passes the same transaction to any child objects registered in the FieldManager.
			FieldManager.UpdateChildren(tx);
		}

        /// <summary>
        /// Returns the property's current Id only when OriginalValueMaps has an entry under the
        /// property's name; otherwise it returns null.
        /// </summary>
        private Guid? CheckChanged(PropertyInfo<IdentityField<System.Nullable<System.Guid>>> property)
        {
            if (OriginalValueMaps.ContainsKey(property.Name))
            {
                return ReadProperty(property).Id;
            }
            return null;
        }
       
		/// <summary>
		/// Issues no SQL for this row, so edits to a fetched history entry are not saved. Only
		/// child objects are updated.
		/// </summary>
		protected void Child_Update(DbTransaction tx)
		{
			FieldManager.UpdateChildren(tx);
		}
			
		protected void Child_DeleteSelf(DbTransaction tx)
		{
			Database db = CPUtilities.CreateDatabase();
			StringBuilder sbSql = new StringBuilder(512);

			// This deletes from dbo.ProjectedResourcesHistory, the same table the insert writes to.
			sbSql.Append("DELETE   dbo.ProjectedResourcesHistory ");
			// Matches on RequestHistoryId alone, which Fetch loads from the stored row.
			sbSql.Append("WHERE   RequestHistoryId = @RequestHistoryId ");

			using (DbCommand dbDeleteCommand = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
			{
				dbDeleteCommand.Connection = tx.Connection;
				dbDeleteCommand.Transaction = tx;

				// The id bound here is the object's in-memory RequestHistoryId.
				db.AddInParameter(dbDeleteCommand, "@RequestHistoryId", DbType.Guid, ReadProperty(RequestHistoryIdProperty));
				dbDeleteCommand.ExecuteNonQuery();
			}
		}
		#endregion 
	}

	#endregion 

	#region Business Object List

	/// <summary>
	/// Child collection of history entries. NewItem expects the list's Parent to be a
	/// ResourceRequestEntity.
	/// </summary>
	[Serializable]
	public class ResourceRequestHistoryEntityList : CPBusinessListBase<ResourceRequestHistoryEntityList, ResourceRequestHistoryEntity>
	{
		#region Factory Methods

		public ResourceRequestHistoryEntity NewItem()
		{
			// Casts Parent to ResourceRequestEntity. If the parent is another type, the cast
			// throws. The created item is added to this list before it is returned.
			var newItem = DataPortal.CreateChild<ResourceRequestHistoryEntity>(new SingleCriteria<ResourceRequestHistoryEntity, ResourceRequestEntity>( (ResourceRequestEntity)Parent));
			Add(newItem);

			return newItem;
		}

		/// <summary>
		/// Creates an empty list without going through the data portal.
		/// </summary>
		internal static ResourceRequestHistoryEntityList NewList()
		{
			return new ResourceRequestHistoryEntityList();
		}

		/// <summary>
		/// The reader is consumed to its end by Child_Fetch, one entity per row.
		/// </summary>
		internal static ResourceRequestHistoryEntityList GetList(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<ResourceRequestHistoryEntityList>(reader);
		}

		/// <summary>
		/// Linear scan that returns the first entry with a matching RequestHistoryId, or null if
		/// none matches.
		/// </summary>
		public ResourceRequestHistoryEntity FindItem(System.Guid RequestHistoryId)
		{
			foreach (var ResourceRequestHistory in this)
			{
				if (ResourceRequestHistory.RequestHistoryId.Equals(RequestHistoryId))
				{
					return ResourceRequestHistory;
				}
			}

			return null;
		}

		#endregion

		#region Data Access

		protected void Child_Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			// List-changed events are switched off during the bulk load so that bound controls are
			// not notified once per row. They are switched back on after the last row.
			RaiseListChangedEvents = false;
			while (reader.Read())
			{
				Add(ResourceRequestHistoryEntity.GetItem(reader));
			}
			RaiseListChangedEvents = true;
		}

		#endregion 
	}

	#endregion
}
