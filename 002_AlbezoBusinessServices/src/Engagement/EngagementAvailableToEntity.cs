/*
 * Links one resource to an engagement for viewing, or for editing when BEdit is set, as a CSLA
 * editable child. BEdit picks the table that each insert and delete uses: EngagementAvailableTo
 * for view access and EngagementAllowEditTo for edit access. Entries come either from NewChild
 * through the CriteriaGetResource create path, or from a reader row where the caller supplies the
 * engagement and the edit flag. An insert also copies the link to each engagement whose
 * MainEngagementId is this engagement. A delete removes only the row for this engagement and
 * resource. All SQL runs on the transaction handed in by the parent's save.
 */
using System;
using System.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;

namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// EngagementAvailableToEntity (editable child)
    /// </summary>
    [Serializable]
    public class EngagementAvailableToEntity : CPBusinessBase<EngagementAvailableToEntity>
    {

        #region Properties

        /// <summary>
        /// CustomerId property
        /// </summary>
        public Guid CustomerId
        {
            // Neither fetch path reads this value, so an entry loaded from a reader keeps
            // Guid.Empty here. Only Child_Create(CriteriaGetResource) loads it.
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// EngagementId property
        /// </summary>
        public Guid EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        /// <summary>
        /// Resource property
        /// </summary>
        public IdentityField<Guid> Resource
        {
            // Holds the resource's id and name; its DBValue is what the insert and the delete send
            // as @ResourceId.
            get { return GetProperty(ResourceProperty); }
            set { SetProperty(ResourceProperty, value); }
        }

        /// <summary>
        /// BEdit property (edit access instead of view access)
        /// </summary>
        public bool BEdit
        {
            // Picks the table for both insert and delete, so changing it after the row is stored
            // makes a later delete target the other table.
            get { return GetProperty(BEditProperty); }
            set { SetProperty(BEditProperty, value); }
        }
        

        #endregion

        #region Factory Methods

        /// <summary>
        /// Default constructor.
        /// </summary>
        public EngagementAvailableToEntity()
        { 
            // Turns off CSLA's IEditableObject handling, so BeginEdit and EndEdit calls from
            // data-binding controls do not open or close undo levels on this entry.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// A new entry of the engagement's list, keyed by the engagement only.
        /// </summary>
        internal static EngagementAvailableToEntity NewChild(Guid engagementId)
        {
            // Example: NewChild(E) builds criteria (Guid.Empty, E, false), and Child_Create then
            // loads CustomerId = Guid.Empty, EngagementId = E and BEdit = false, which gives a
            // view-access entry. The resource is left for the caller to set.
            return DataPortal.CreateChild<EngagementAvailableToEntity>(new CriteriaGetResource(Guid.Empty, engagementId, false));
        }

        internal static EngagementAvailableToEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<EngagementAvailableToEntity>(reader);
        }
        /// <summary>
        /// The engagement id and edit flag are not read from the row. The caller passes them, and
        /// only the resource comes from the reader.
        /// </summary>
        internal static EngagementAvailableToEntity GetItem(CPSafeDataReader reader, Guid engagementId, bool bEdit)
        {
            return DataPortal.FetchChild<EngagementAvailableToEntity>(reader, engagementId, bEdit);
        }

        protected void InitializeLists()
        {
            
        }

        /// <summary>
        /// Factory method. Creates a new <see cref="EngagementAvailableToEntity"/> object.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<EngagementAvailableToEntity, EngagementEntity> criteria)
        {

            // Only identity fields are set up. CustomerId, EngagementId and BEdit keep their
            // defaults (Guid.Empty, Guid.Empty, false), so this entry targets the view-access
            // table.
            InitializeIdentityFields();
            InitializeLists();


            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Factory method. Creates a new <see cref="EngagementAvailableToEntity"/> object.
        /// </summary>
        [RunLocal]
        protected void Child_Create(CriteriaGetResource criteria)
        {

            InitializeIdentityFields();
            InitializeLists();

            // Keys are loaded directly from the criteria without triggering rules; the rules run
            // once afterwards.
            LoadProperty(CustomerIdProperty, criteria.CustomerId);
            LoadProperty(EngagementIdProperty, criteria.EngagementId);
            LoadProperty(BEditProperty, criteria.BEdit);
            
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Factory method. Loads a <see cref="EngagementAvailableToEntity"/> object from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {

            InitializeIdentityFields();
            InitializeLists();

            Fetch(reader);

            BusinessRules.CheckRules();
        }
        /// <summary>
        /// Loads the entry from the current reader row without advancing the reader.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader, Guid engagementId, bool bEdit)
        {

            InitializeIdentityFields();
            InitializeLists();



            LoadProperty(EngagementIdProperty, engagementId);
            // The ResourceId and Name columns both feed the identity field. CustomerId is not read
            // and stays Guid.Empty.
            LoadProperty(ResourceProperty, reader.GetIdentityField("ResourceId", "Name"));
            LoadProperty(BEditProperty, bEdit);
            BusinessRules.CheckRules();
        }

        private void Fetch(CPSafeDataReader reader)
        {
        }

        /// <summary>
        /// Inserts a new <see cref="EngagementAvailableToEntity"/> object in the database.
        /// </summary>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {

            var db = CPUtilities.CreateDatabase();

            var sbInsert = new System.Text.StringBuilder();

            // Example for view access, with engagement E, customer C, resource R, and two
            // engagements S1 and S2 whose MainEngagementId is E. The batch inserts (C, E, R), then
            // one row for S1 and one for S2, each with resource R: three rows in all.
            if (!BEdit)
            {
                sbInsert.Append("INSERT INTO EngagementAvailableTo ");
                sbInsert.Append("           (CustomerId, EngagementId,  ResourceId) ");
                sbInsert.Append("VALUES     (@CustomerId,@EngagementId,@ResourceId); ");
                sbInsert.Append("INSERT INTO EngagementAvailableTo ");
                sbInsert.Append("           (CustomerId, EngagementId,  ResourceId) ");
                // The rows for sub-engagements take CustomerId from each Engagement row, not from
                // this entity. NOLOCK reads without taking shared locks, so uncommitted engagement
                // rows can be picked up.
                sbInsert.Append("SELECT CustomerId, EngagementId, @ResourceId FROM Engagement  WITH (NOLOCK) WHERE MainEngagementId = @EngagementId ");
            }
            else
            {
                sbInsert.Append("INSERT INTO EngagementAllowEditTo ");
                sbInsert.Append("           (CustomerId, EngagementId,  ResourceId) ");
                sbInsert.Append("VALUES     (@CustomerId,@EngagementId,@ResourceId); ");
                sbInsert.Append("INSERT INTO EngagementAllowEditTo ");
                sbInsert.Append("           (CustomerId, EngagementId,  ResourceId) ");
                // In the edit branch, the second statement names its parameters @ResourceId1 and
                // @EngagementId1; they carry the same values as @ResourceId and @EngagementId.
                sbInsert.Append("SELECT CustomerId, EngagementId, @ResourceId1 FROM Engagement  WITH (NOLOCK) WHERE MainEngagementId = @EngagementId1 ");

            }
            using (var dbCommand = CPUtilities.GetSqlStringCommand(db, sbInsert.ToString()))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                // All five parameters are added in both branches, but the view-access batch refers
                // to only three of them.
                db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty(ResourceProperty).DBValue);
                // Same resource value as @ResourceId, under the name the edit-access batch uses.
                db.AddInParameter(dbCommand, "@ResourceId1", DbType.Guid, ReadProperty(ResourceProperty).DBValue);
                db.AddInParameter(dbCommand, "@EngagementId1", DbType.Guid, ReadProperty(EngagementIdProperty));

                dbCommand.ExecuteNonQuery();
            }

            // Hands the same transaction to any child objects held by the field manager.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Updates the children of the <see cref="EngagementAvailableToEntity"/> object.
        /// </summary>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {

            // No SQL runs for this entry itself, so an edited entry keeps the stored row as it was
            // inserted.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Self deletes the <see cref="EngagementAvailableToEntity"/> object from database.
        /// </summary>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
            // The delete runs on the save's connection and transaction, so it commits or rolls
            // back with the engagement save.
            var db = CPUtilities.CreateDatabase();
            var sbDelete = new System.Text.StringBuilder();
            // The same BEdit flag as in the insert picks the table. The WHERE clause matches only
            // this engagement's row, so rows copied to sub-engagements are not removed.
            if (!BEdit)
            {
                sbDelete.Append("DELETE EngagementAvailableTo WHERE EngagementId=@EngagementId and ResourceId = @ResourceId ");
            }
            else
            {
                sbDelete.Append("DELETE EngagementAllowEditTo WHERE EngagementId=@EngagementId and ResourceId = @ResourceId ");
            }

            using (var dbCommand = CPUtilities.GetSqlStringCommand(db, sbDelete.ToString()))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                // Only the engagement and resource are matched; CustomerId plays no part in the
                // delete.
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty(ResourceProperty).DBValue);

                dbCommand.ExecuteNonQuery();
            }
        }

        #endregion

        #region PropertyInfos

        /// <summary>
        /// CustomerId property
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

        /// <summary>
        /// EngagementId property
        /// </summary>
        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

        /// <summary>
        /// ResourceId property
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceProperty = RegisterProperty<IdentityField<Guid>>(c => c.Resource);

        /// <summary>
        /// BEdit property
        /// </summary>
        public static readonly PropertyInfo<bool> BEditProperty = RegisterProperty<bool>(c => c.BEdit);
        #endregion

        /// <summary>
        /// Carries customer, engagement and edit flag into Child_Create; it is serializable so the
        /// data portal can pass it.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetResource : CPCriteriaBase<CriteriaGetResource>
        {



            internal CriteriaGetResource()
            { }

            /// <summary>
            /// The parameter names equal the property names, so the this. prefix is what reaches
            /// the properties.
            /// </summary>
            internal CriteriaGetResource(Guid CustomerId, Guid EngagementId, bool BEdit)
            {
                this.CustomerId = CustomerId;
                this.EngagementId = EngagementId;
                this.BEdit = BEdit;

            }

            #region Properties

            internal Guid CustomerId
            {
                // Backed by the criteria class's own registered properties, read and written
                // without rule or authorization checks.
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            internal bool BEdit
            {
                get { return ReadProperty(BEditProperty); }
                set { LoadProperty(BEditProperty, value); }
            }
            #endregion

            #region Property Info

            /// <summary>
            /// These PropertyInfo fields belong to the criteria class and are separate from the
            /// entity's fields with the same names.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            public static readonly PropertyInfo<bool> BEditProperty = RegisterProperty<bool>(c => c.BEdit);
            #endregion
        }

    }
}
