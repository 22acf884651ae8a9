/*
 * Represents one audit row of an engagement as a CSLA editable child. A row is created blank for a
 * parent engagement, loaded from a reader row, and written with an INSERT into
 * dbo.EngagementAudit. EngagementAuditEntityList calls GetItem once per reader row and NewItem for
 * new entries; the parent's save hands a DbTransaction down to Child_Insert or Child_Update. In
 * both the create and fetch paths, identity fields are set up before any property is loaded, and
 * business rules are checked last. Child_DeleteSelf issues no SQL, so deleting an entry leaves the
 * stored row in place.
 */
using System;
using System.Data;
using System.Text;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO;
using Csla;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;

namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// EngagementAuditEntity (editable child)
    /// </summary>
    [Serializable]
    public class EngagementAuditEntity : CPBusinessBase<EngagementAuditEntity>, IMetadata
    {

        #region Properties

        /// <summary>
        /// Gets or sets the EngagementAuditId value
        /// </summary>
        public Guid EngagementAuditId
        {
            // GetProperty and SetProperty go through CSLA's field manager, so callers' reads and
            // writes are subject to authorization checks, and SetProperty also marks the object
            // dirty and reruns rules. The data methods below use LoadProperty and ReadProperty to
            // bypass both.
            get { return GetProperty(EngagementAuditIdProperty); }
            set { SetProperty(EngagementAuditIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets the EngagementId value
        /// </summary>
        public Guid EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Trace value
        /// </summary>
        public string Trace
        {
            get { return GetProperty(TraceProperty); }
            set { SetProperty(TraceProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Details value
        /// </summary>
        public string Details
        {
            get { return GetProperty(DetailsProperty); }
            set { SetProperty(DetailsProperty, value); }
        }

        /// <summary>
        /// Gets or sets the ContractAmount value
        /// </summary>
        public decimal? ContractAmount
        {
            // Nullable so an audit row can hold no contract amount; Fetch reads it with
            // GetNullableDecimal, which keeps a database NULL as null rather than zero.
            get { return GetProperty(ContractAmountProperty); }
            set { SetProperty(ContractAmountProperty, value); }
        }

        /// <summary>
        /// Gets or sets the EffectiveDate value
        /// </summary>
        public SmartDate EffectiveDate
        {
            // SmartDate lets an empty date stand for a missing value. On insert its DBValue is
            // sent, which is DBNull for an empty date.
            get { return GetProperty(EffectiveDateProperty); }
            set { SetProperty(EffectiveDateProperty, value); }
        }

        /// <summary>
        /// Gets or sets the ContractEndDate value
        /// </summary>
        public SmartDate ContractEndDate
        {
            get { return GetProperty(ContractEndDateProperty); }
            set { SetProperty(ContractEndDateProperty, value); }
        }

        /// <summary>
        /// Gets or sets the SplitChangeDate value
        /// </summary>
        public SmartDate SplitChangeDate
        {
            get { return GetProperty(SplitChangeDateProperty); }
            set { SetProperty(SplitChangeDateProperty, value); }
        }

        /// <summary>
        /// Gets the CreatedOn value
        /// </summary>
        public SmartDate CreatedOn
        {
            // There is no setter. Fetch fills CreatedOn from the stored row, and the INSERT takes
            // its value from the server clock rather than from this property.
            get { return GetProperty(CreatedOnProperty); }
        }

        /// <summary>
        /// Gets the CreatedBy value
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            // Read-only to callers. Child_Insert loads it from the logged-in user before writing,
            // and Fetch loads it from the CreatedBy and CreatedByName columns.
            get { return GetProperty(CreatedByProperty); }
        }

        /// <summary>
        /// Gets the UpdatedOn value
        /// </summary>
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        /// <summary>
        /// Gets the UpdatedBy value
        /// </summary>
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        #endregion

        #region MetaData

        /// <summary>
        /// MetaData
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get
            {
                // A new cache object is built on every read. The lookup key is the engagement
                // entity's name, so an audit row reports the same metadata as its engagement.
                var cache = new MetadataCache();
                return cache.Get("EngagementEntity");
            }
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Default constructor.
        /// </summary>
        public EngagementAuditEntity()
        {
            // Turns off CSLA's IEditableObject handling, so BeginEdit and EndEdit calls from
            // data-binding controls do not open or close undo levels on this child.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// EngagementAuditEntityList.Child_Fetch calls this once per row after reader.Read, so the
        /// reader is already positioned on the row to load.
        /// </summary>
        internal static EngagementAuditEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<EngagementAuditEntity>(reader);
        }

        /// <summary>
        /// Holds no child lists. Create and fetch still call it before any property is loaded.
        /// </summary>
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Factory method. Creates a new object.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<EngagementAuditEntity, EngagementEntity> criteria)
        {

            // Runs before any LoadProperty call, in the same order as Child_Fetch.
            InitializeIdentityFields();

            InitializeLists();

            // A new Guid becomes the row's key here, so the key exists before the row is stored;
            // Child_Insert writes this same value.
            LoadProperty(EngagementAuditIdProperty, Guid.NewGuid());

            // When called from NewItem, criteria.Value is the list's Parent cast to
            // EngagementEntity; that cast throws if the list has a different parent type.
            LoadProperty(EngagementIdProperty, criteria.Value.EngagementId);

            // Rules run only after the keys are loaded, because LoadProperty itself triggers no
            // rule checks.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Factory method. Loads a <see cref="EngagementAuditEntity"/> object from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {

            InitializeIdentityFields();
            InitializeLists();

            // Values come from the current reader row; Fetch does not advance the reader.
            Fetch(reader);

            BusinessRules.CheckRules();
        }

        private void Fetch(CPSafeDataReader reader)
        {

            LoadProperty(EngagementAuditIdProperty, reader.GetGuid("EngagementAuditId"));
            LoadProperty(EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty(TraceProperty, reader.GetString("Trace"));
            LoadProperty(DetailsProperty, reader.GetString("Details"));
            LoadProperty(ContractAmountProperty, reader.GetNullableDecimal("ContractAmount"));
            LoadProperty(EffectiveDateProperty, reader.GetSmartDate("EffectiveDate"));
            LoadProperty(ContractEndDateProperty, reader.GetSmartDate("ContractEndDate"));
            LoadProperty(SplitChangeDateProperty, reader.GetSmartDate("SplitChangeDate"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // The identity field is built from two columns, the user id and a display name.
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName"));
        }

        /// <summary>
        /// Inserts a new <see cref="EngagementAuditEntity"/> object in the database.
        /// </summary>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {

            // Sets the creating user just before the write. A missing LoggedInUser entry makes the
            // ToString call throw NullReferenceException. A value that is not a Guid string makes
            // the Guid constructor throw FormatException. Either way, the INSERT does not run.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            var db = CPUtilities.CreateDatabase();

            StringBuilder sbInsert;
            sbInsert = new StringBuilder();

            // The column list and the VALUES list must stay in the same order. CreatedOn is filled
            // by the server's GetDate() rather than a parameter, so the in-memory CreatedOn stays
            // unchanged until the row is fetched again.
            sbInsert.Append("INSERT INTO   dbo.EngagementAudit (");
            sbInsert.Append("             EngagementAuditId ");
            sbInsert.Append("             ,EngagementId ");
            sbInsert.Append("             ,Trace ");
            sbInsert.Append("             ,Details ");
            sbInsert.Append("             ,ContractAmount ");
            sbInsert.Append("             ,EffectiveDate ");
            sbInsert.Append("             ,ContractEndDate ");
            sbInsert.Append("             ,SplitChangeDate ");
            sbInsert.Append("            ,CreatedOn ");
            sbInsert.Append("            ,CreatedBy ");
            sbInsert.Append(") VALUES (");
            sbInsert.Append("             @EngagementAuditId ");
            sbInsert.Append("             ,@EngagementId ");
            sbInsert.Append("             ,@Trace ");
            sbInsert.Append("             ,@Details ");
            sbInsert.Append("             ,@ContractAmount ");
            sbInsert.Append("             ,@EffectiveDate ");
            sbInsert.Append("             ,@ContractEndDate ");
            sbInsert.Append("             ,@SplitChangeDate ");
            sbInsert.Append("            ,GetDate() ");
            sbInsert.Append("            ,@CreatedBy ");
            sbInsert.Append(")");

            using (var dbCommand = CPUtilities.GetSqlStringCommand(db, sbInsert.ToString()))
            {
                // Enlisting on the caller's connection and transaction makes this INSERT commit or
                // roll back together with the rest of the parent's save.
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;
                db.AddInParameter(dbCommand, "@EngagementAuditId", DbType.Guid, ReadProperty(EngagementAuditIdProperty));
                db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(dbCommand, "@Trace", DbType.String, ReadProperty(TraceProperty));
                db.AddInParameter(dbCommand, "@Details", DbType.String, ReadProperty(DetailsProperty));
                db.AddInParameter(dbCommand, "@ContractAmount", DbType.Decimal, ReadProperty(ContractAmountProperty));
                // DBValue turns an empty SmartDate into a database null instead of a fixed minimum
                // date.
                db.AddInParameter(dbCommand, "@EffectiveDate", DbType.DateTime, ReadProperty(EffectiveDateProperty).DBValue);
                db.AddInParameter(dbCommand, "@ContractEndDate", DbType.DateTime, ReadProperty(ContractEndDateProperty).DBValue);
                db.AddInParameter(dbCommand, "@SplitChangeDate", DbType.DateTime, ReadProperty(SplitChangeDateProperty).DBValue);
                db.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
            
                // Runs the single INSERT. Any SQL error propagates out of Child_Insert before
                // UpdateChildren is reached.
                dbCommand.ExecuteNonQuery();
              }
            
            // Passes the same transaction on to any child objects held by the field manager.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Records the updating user and updates the children of the <see cref="EngagementAuditEntity"/> object.
        /// </summary>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            // Records the updating user on the object only; this method sends no SQL for the row
            // itself, so a saved audit row is not rewritten. The LoggedInUser entry must hold a
            // Guid string, as in Child_Insert.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Called on delete of the <see cref="EngagementAuditEntity"/> object; the audit record is kept.
        /// </summary>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
        }

        #endregion

        #region PropertyInfos

        /// <summary>
        /// EngagementAuditId Property 
        /// </summary>
        public static readonly PropertyInfo<Guid> EngagementAuditIdProperty = RegisterProperty<Guid>(p => p.EngagementAuditId);

        /// <summary>
        /// EngagementId property
        /// </summary>
        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

        /// <summary>
        /// Trace property
        /// </summary>
        public static readonly PropertyInfo<string> TraceProperty = RegisterProperty<string>(c => c.Trace);

        /// <summary>
        /// Details property
        /// </summary>
        public static readonly PropertyInfo<string> DetailsProperty = RegisterProperty<string>(c => c.Details);

        /// <summary>
        /// ContractAmount property
        /// </summary>
        public static readonly PropertyInfo<decimal?> ContractAmountProperty = RegisterProperty<decimal?>(c => c.ContractAmount);

        /// <summary>
        /// EffectiveDate property
        /// </summary>
        public static readonly PropertyInfo<SmartDate> EffectiveDateProperty = RegisterProperty<SmartDate>(c => c.EffectiveDate);

        /// <summary>
        /// ContractEndDate property
        /// </summary>
        public static readonly PropertyInfo<SmartDate> ContractEndDateProperty = RegisterProperty<SmartDate>(c => c.ContractEndDate);

        /// <summary>
        /// SplitChangeDate property
        /// </summary>
        public static readonly PropertyInfo<SmartDate> SplitChangeDateProperty = RegisterProperty<SmartDate>(c => c.SplitChangeDate);

        /// <summary>
        /// CreatedOn Property 
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

        /// <summary>
        /// CreatedBy Property 
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);

        /// <summary>
        /// UpdatedOn Property 
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);

        /// <summary>
        /// UpdatedBy Property 
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);

        #endregion

    }
}
