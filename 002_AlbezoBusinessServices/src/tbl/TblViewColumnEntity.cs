/*
 * Represents one row of dbo.TblViewColumn, identified by the pair ViewId and ColumnKeyId, as a
 * CSLA editable object. The static factories send that pair through DataPortal inside
 * NewViewColumnCriteria to DataPortal_Create, DataPortal_Fetch or DataPortal_Delete. GetItem
 * instead loads the object as a child from a reader that a list has already positioned on a row.
 * Both fetch paths share Fetch, which also loads display-only fields that no save ever writes
 * back. Insert, update and delete each open their own connection and transaction, stamp the
 * logged-in user read from ApplicationContext.GlobalContext, and run their SQL before updating
 * children in the same transaction. On any exception they roll back and rethrow.
 */
using System;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using System.Data;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using System.Data.Common;
using Albezo.CommonServices.Security;

namespace Albezo.BusinessServices.tbl
{
    #region TblViewColumnEntity

    /// <summary>
    /// Represents a column in a View
    /// </summary>
    [Serializable()]
    public class TblViewColumnEntity : CPBusinessBase<TblViewColumnEntity>
    {
        #region PropertyInfo objects

        #region ViewId

        /// <summary>
        /// First half of the composite key; update and delete use its current value in their WHERE
        /// clause.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> ViewIdProperty = RegisterProperty<System.Guid>(p => p.ViewId);
        #endregion

        #region ColumnKeyId

        /// <summary>
        /// Second half of the composite key, paired with ViewId; TblViewColumnEntityList.FindItem
        /// also searches by this value.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> ColumnKeyIdProperty = RegisterProperty<System.Guid>(p => p.ColumnKeyId);
        #endregion

        #region ColumnOrder

        /// <summary>
        /// The order in which the column will display
        /// </summary>
        public static readonly PropertyInfo<System.Int16> ColumnOrderProperty = RegisterProperty<System.Int16>(c => c.ColumnOrder);
        #endregion

        #region Frozen

        /// <summary>
        /// Determines if the column is frozen within a window
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> FrozenProperty = RegisterProperty<System.Boolean>(c => c.Frozen);
        #endregion

        #region AliasName

        /// <summary>
        /// Give a name in addition to the ColumnName
        /// </summary>
        public static readonly PropertyInfo<System.String> AliasNameProperty = RegisterProperty<System.String>(c => c.AliasName);
        #endregion

        #region CreatedOn

        /// <summary>
        /// Filled only by Fetch; the insert writes the server's GetDate() instead of this value, so
        /// a new object's value never reaches the table.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        #endregion

        #region CreatedBy

        /// <summary>
        /// Fetch builds this from three columns (id, name, alternate name); DataPortal_Insert
        /// replaces it with an id-only IdentityField for the logged-in user.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);
        #endregion

        #region UpdatedOn

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        #endregion

        #region UpdatedBy

        /// <summary>
        /// Nullable form of the identity, read through GetNullableIdentityField; insert, update and
        /// delete all overwrite it in memory with the logged-in user before running SQL.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.UpdatedBy);
        #endregion

        #region ColumnType

        /// <summary>
        /// This and the display fields below (ColumnName, GroupId, GroupName, ControlType) are read
        /// from the fetch result only; neither INSERT nor UPDATE includes them.
        /// </summary>
        public static readonly PropertyInfo<System.String> ColumnTypeProperty = RegisterProperty<System.String>(c => c.ColumnType);
        #endregion

        #region ColumnName

        public static readonly PropertyInfo<System.String> ColumnNameProperty = RegisterProperty<System.String>(c => c.ColumnName);
        #endregion

        #region GroupId

        public static readonly PropertyInfo<System.String> GroupIdProperty = RegisterProperty<System.String>(c => c.GroupId);
        #endregion

        #region GroupName

        public static readonly PropertyInfo<System.String> GroupNameProperty = RegisterProperty<System.String>(c => c.GroupName);
        #endregion

        #region ControlType

        public static readonly PropertyInfo<System.Int16> ControlTypeProperty = RegisterProperty<System.Int16>(c => c.ControlType);
        #endregion

        #region SortColumnOrder

        /// <summary>
        /// Saved by both insert and update, alongside ColumnOrder.
        /// </summary>
        public static readonly PropertyInfo<System.Int16> SortColumnOrderProperty = RegisterProperty<System.Int16>(c => c.SortColumnOrder);
        #endregion

        #region SortOrder

        /// <summary>
        /// Stored as given; no rule in this class restricts its values.
        /// </summary>
        public static readonly PropertyInfo<System.String> SortOrderProperty = RegisterProperty<System.String>(c => c.SortOrder);
        #endregion

        #endregion

        #region Properties

        /// <summary>
        /// Changing ViewId or ColumnKeyId on a fetched object changes which row DataPortal_Update
        /// and DataPortal_DeleteSelf target, because both build their WHERE clause from the current
        /// values.
        /// </summary>
        public Guid ViewId
        {
            get { return GetProperty<Guid>(ViewIdProperty); }
            set { SetProperty<Guid>(ViewIdProperty, value); }
        }

        public Guid ColumnKeyId
        {
            get { return GetProperty<Guid>(ColumnKeyIdProperty); }
            set { SetProperty<Guid>(ColumnKeyIdProperty, value); }
        }

        public System.Int16 ColumnOrder
        {
            get { return GetProperty<System.Int16>(ColumnOrderProperty); }
            set { SetProperty<System.Int16>(ColumnOrderProperty, value); }
        }

        public System.Boolean Frozen
        {
            get { return GetProperty<System.Boolean>(FrozenProperty); }
            set { SetProperty<System.Boolean>(FrozenProperty, value); }
        }

        public System.String AliasName
        {
            get { return GetProperty<System.String>(AliasNameProperty); }
            set { SetProperty<System.String>(AliasNameProperty, value); }
        }


        /// <summary>
        /// Getter only; the value comes solely from LoadProperty in Fetch, so a newly created
        /// object keeps the default SmartDate.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty<SmartDate>(CreatedOnProperty); }
        }

        public IdentityField<System.Guid> CreatedBy
        {
            get { return GetProperty<IdentityField<System.Guid>>(CreatedByProperty); }
        }

        public SmartDate UpdatedOn
        {
            get { return GetProperty<SmartDate>(UpdatedOnProperty); }
        }

        public IdentityField<System.Guid?> UpdatedBy
        {
            get { return GetProperty<IdentityField<System.Guid?>>(UpdatedByProperty); }
        }

        /// <summary>
        /// Getter only and populated only by Fetch, so a newly created item has null here until it
        /// is fetched again.
        /// </summary>
        public System.String ColumnType
        {
            get { return GetProperty<System.String>(ColumnTypeProperty); }
        }

        public System.String ColumnName
        {
            get { return GetProperty<System.String>(ColumnNameProperty); }
        }

        public System.String GroupId
        {
            get { return GetProperty<System.String>(GroupIdProperty); }
        }

        public System.String GroupName
        {
            get { return GetProperty<System.String>(GroupNameProperty); }
        }

        /// <summary>
        /// Populated only by Fetch; a new item holds 0.
        /// </summary>
        public System.Int16 ControlType
        {
            get { return GetProperty<System.Int16>(ControlTypeProperty); }
        }

        /// <summary>
        /// One of the editable fields; a change here is written by DataPortal_Update.
        /// </summary>
        public System.Int16 SortColumnOrder
        {
            get { return GetProperty<System.Int16>(SortColumnOrderProperty); }
            set { SetProperty<System.Int16>(SortColumnOrderProperty, value); }
        }

        public System.String SortOrder
        {
            get { return GetProperty<System.String>(SortOrderProperty); }
            set { SetProperty<System.String>(SortOrderProperty, value); }
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Turns off CSLA's IEditableObject handling, so data binding does not begin, cancel or
        /// apply edits on this object.
        /// </summary>
        public TblViewColumnEntity()
        {
            DisableIEditableObject = true;
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Runs DataPortal_Create, which loads the key and Frozen = false without touching the
        /// database.
        /// </summary>
        public static TblViewColumnEntity NewTblViewColumn(Guid ViewId, Guid ColumnKeyId)
        {
            return DataPortal.Create<TblViewColumnEntity>(new NewViewColumnCriteria(ViewId, ColumnKeyId));
        }

        /// <summary>
        /// Runs DataPortal_Fetch; when no row matches the key it throws RecordNotFoundException
        /// instead of returning null.
        /// </summary>
        public static TblViewColumnEntity GetTblViewColumn(Guid ViewId, Guid ColumnKeyId)
        {
            return DataPortal.Fetch<TblViewColumnEntity>(new NewViewColumnCriteria(ViewId, ColumnKeyId));
        }

        /// <summary>
        /// Deletes directly by key through DataPortal_Delete, without loading the object first.
        /// </summary>
        public static void DeleteTblViewColumn(Guid ViewId, Guid ColumnKeyId)
        {
            DataPortal.Delete<TblViewColumnEntity>(new NewViewColumnCriteria(ViewId, ColumnKeyId));
        }

        /// <summary>
        /// The reader must already be on a row; TblViewColumnEntityList.Child_Fetch advances it and
        /// calls this once per row.
        /// </summary>
        internal static TblViewColumnEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<TblViewColumnEntity>(reader);
        }

        #endregion

        #region Constructors

        #endregion

        #region Data Access

        /// <summary>
        /// Called first on the create and fetch paths; its body is empty.
        /// </summary>
        protected void InitializeLists()
        {
        }

        #region NewViewColumnCriteria

        /// <summary>
        /// Carries the composite key for create, fetch and delete, so all three data portal paths
        /// receive the same pair.
        /// </summary>
        [Serializable()]
        protected internal class NewViewColumnCriteria : CPCriteriaBase<NewViewColumnCriteria>
        {
            internal static PropertyInfo<Guid> ViewIdProperty = RegisterProperty<Guid>(c => c.ViewId);
            internal Guid ViewId
            {
                get { return ReadProperty(ViewIdProperty); }
                set { LoadProperty(ViewIdProperty, value); }
            }

            internal static PropertyInfo<Guid> ColumnKeyIdProperty = RegisterProperty<Guid>(c => c.ColumnKeyId);
            internal Guid ColumnKeyId
            {
                get { return ReadProperty(ColumnKeyIdProperty); }
                set { LoadProperty(ColumnKeyIdProperty, value); }
            }

            /// <summary>
            /// Leaves both keys at Guid.Empty until they are set.
            /// </summary>
            internal NewViewColumnCriteria()
            {
            }

            internal NewViewColumnCriteria(Guid viewId, Guid columnKeyId)
            {
                ViewId = viewId;
                ColumnKeyId = columnKeyId;
            }
        }

        /// <summary>
        /// Identity fields are initialised before the key is loaded; Frozen is set to false
        /// explicitly, and CheckRules runs last so the broken-rules state matches the new values.
        /// </summary>
        protected void DataPortal_Create(NewViewColumnCriteria criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty<Guid>(ViewIdProperty, criteria.ViewId);
            LoadProperty<Guid>(ColumnKeyIdProperty, criteria.ColumnKeyId);
            LoadProperty<System.Boolean>(FrozenProperty, false);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Calls stored procedure daTblViewColumnEdit_GetPK with the key plus the user and language
        /// from GlobalContext. Both context entries must be present, or ToString on a null entry
        /// throws. LoggedInUser must parse as a Guid, or FormatException is thrown before the query
        /// runs.
        /// </summary>
        protected void DataPortal_Fetch(NewViewColumnCriteria criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daTblViewColumnEdit_GetPK"))
            {
                db.AddInParameter(cmd, "@ViewId", DbType.Guid, criteria.ViewId);
                db.AddInParameter(cmd, "@ColumnKeyId", DbType.Guid, criteria.ColumnKeyId);
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first returned row is used; an empty result is turned into
                    // RecordNotFoundException rather than an object with default values.
                    if (reader.Read())
                        Fetch(reader);
                    else
                        throw new CommonServices.BO.RecordNotFoundException();
                }
            }
            // Rules are checked after loading, so validation reflects the stored data.
            BusinessRules.CheckRules();
        }

        // For use as a child object
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Unlike DataPortal_Fetch, this path never calls reader.Read; the owning list moves
            // the reader, so each call consumes exactly the current row.
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);

            BusinessRules.CheckRules();
        }


        /// <summary>
        /// Maps result columns by name onto properties with LoadProperty, which sets them without
        /// marking the object dirty. Every column named here must exist in any reader passed in,
        /// whether it comes from the stored procedure or from a list's query.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty<Guid>(ViewIdProperty, reader.GetGuid("ViewId"));
            LoadProperty<Guid>(ColumnKeyIdProperty, reader.GetGuid("ColumnKeyId"));
            LoadProperty<System.Boolean>(FrozenProperty, reader.GetBoolean("Frozen"));
            LoadProperty<System.String>(AliasNameProperty, reader.GetString("AliasName"));
            LoadProperty<System.Int16>(ColumnOrderProperty, reader.GetInt16("ColumnOrder"));
            LoadProperty<System.Int16>(SortColumnOrderProperty, reader.GetInt16("SortColumnOrder"));
            LoadProperty<System.String>(SortOrderProperty, reader.GetString("SortOrder"));
            LoadProperty<SmartDate>(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // The identity is built from the id column plus two name columns, so a reader lacking
            // the name columns cannot fill CreatedBy.
            LoadProperty<IdentityField<Guid>>(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty<SmartDate>(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty<System.String>(ColumnNameProperty, reader.GetString("ColumnName"));
            LoadProperty<System.String>(ColumnTypeProperty, reader.GetString("ColumnType"));
            LoadProperty<System.String>(GroupIdProperty, reader.GetString("GroupId"));
            LoadProperty<System.String>(GroupNameProperty, reader.GetString("GroupName"));
            LoadProperty<System.Int16>(ControlTypeProperty, reader.GetInt16("ControlType"));
        }

        /// <summary>
        /// CreatedBy and UpdatedBy are both set to the logged-in user before the SQL is built.
        /// CreatedOn is taken from the server's GetDate(), while UpdatedOn is sent as the DBValue
        /// of whatever the property holds, which the create path never sets.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            LoadProperty<IdentityField<Guid>>(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder(512);
            sb.Append("INSERT INTO   dbo.TblViewColumn (");
            sb.Append("            ViewId ");
            sb.Append("            ,ColumnKeyId ");
            sb.Append("            ,ColumnOrder ");
            sb.Append("            ,Frozen ");
            sb.Append("            ,AliasName ");
            sb.Append("            ,SortColumnOrder ");
            sb.Append("            ,SortOrder ");
            sb.Append("            ,CreatedOn ");
            sb.Append("            ,CreatedBy ");
            sb.Append("            ,UpdatedOn ");
            sb.Append("            ,UpdatedBy ");
            sb.Append(") VALUES (");
            sb.Append("            @ViewId ");
            sb.Append("            ,@ColumnKeyId ");
            sb.Append("            ,@ColumnOrder ");
            sb.Append("            ,@Frozen ");
            sb.Append("            ,@AliasName ");
            sb.Append("            ,@SortColumnOrder ");
            sb.Append("            ,@SortOrder ");
            // Server time fills CreatedOn, so the value does not depend on the client clock.
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@CreatedBy ");
            sb.Append("            ,@UpdatedOn ");
            sb.Append("            ,@UpdatedBy ");
            sb.Append(")");
            // The connection is opened here instead of through the database helper, so the command
            // and the child updates share one transaction.
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                SqlTransaction trans = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        // Command and transaction must both be attached by hand; a command created
                        // from the helper is not bound to this connection.
                        cmd.Connection = conn;
                        cmd.Transaction = trans;
                        db.AddInParameter(cmd, "@ViewId", DbType.Guid, ReadProperty(ViewIdProperty));
                        db.AddInParameter(cmd, "@ColumnKeyId", DbType.Guid, ReadProperty(ColumnKeyIdProperty));
                        db.AddInParameter(cmd, "@ColumnOrder", DbType.Int16, ReadProperty<System.Int16>(ColumnOrderProperty));
                        db.AddInParameter(cmd, "@Frozen", DbType.Boolean, ReadProperty<System.Boolean>(FrozenProperty));
                        db.AddInParameter(cmd, "@AliasName", DbType.String, ReadProperty<System.String>(AliasNameProperty));
                        db.AddInParameter(cmd, "@SortColumnOrder", DbType.Int16, ReadProperty<System.Int16>(SortColumnOrderProperty));
                        db.AddInParameter(cmd, "@SortOrder", DbType.String, ReadProperty<System.String>(SortOrderProperty));
                        // DBValue converts the identity to the value the parameter expects; only
                        // the id is stored, not the names.
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty<IdentityField<Guid>>(CreatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@UpdatedOn", DbType.DateTime, ReadProperty<SmartDate>(UpdatedOnProperty).DBValue);
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty<IdentityField<Guid?>>(UpdatedByProperty).DBValue);
                        cmd.ExecuteNonQuery();
                    }
                    // The transaction is passed down so that any child saves commit or roll back
                    // together with this row.
                    FieldManager.UpdateChildren(trans);
                    trans.Commit();
                }
                catch (Exception)
                {
                    // Any failure in the command or in the children undoes the whole transaction,
                    // and the original exception is rethrown to the caller.
                    trans.Rollback();
                    throw;
                }
                // On the rethrow path this is skipped, and the using block disposes the connection
                // instead.
                conn.Close();
            }
        }


        /// <summary>
        /// Writes only the editable columns; the key appears only in the WHERE clause, and
        /// CreatedOn and CreatedBy are left untouched. UpdatedOn comes from the server's GetDate().
        /// The number of affected rows is not checked, so a key matching no row completes without
        /// error.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // The in-memory UpdatedBy is refreshed to the current user before its DBValue becomes
            // the @UpdatedBy parameter.
            LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder(512);
            sb.Append("UPDATE   dbo.TblViewColumn ");
            sb.Append("SET     ColumnOrder = @ColumnOrder ");
            sb.Append("       ,Frozen = @Frozen ");
            sb.Append("       ,AliasName = @AliasName ");
            sb.Append("       ,SortColumnOrder = @SortColumnOrder ");
            sb.Append("       ,SortOrder = @SortOrder ");
            sb.Append("       ,UpdatedOn = GetDate() ");
            sb.Append("       ,UpdatedBy = @UpdatedBy ");
            sb.Append("WHERE   ViewId=@ViewId AND ColumnKeyId=@ColumnKeyId ");

            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                SqlTransaction trans = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = trans;
                        db.AddInParameter(cmd, "@ColumnOrder", DbType.Int16, ReadProperty<System.Int16>(ColumnOrderProperty));
                        db.AddInParameter(cmd, "@Frozen", DbType.Boolean, ReadProperty<System.Boolean>(FrozenProperty));
                        db.AddInParameter(cmd, "@AliasName", DbType.String, ReadProperty<System.String>(AliasNameProperty));
                        db.AddInParameter(cmd, "@SortColumnOrder", DbType.Int16, ReadProperty<System.Int16>(SortColumnOrderProperty));
                        db.AddInParameter(cmd, "@SortOrder", DbType.String, ReadProperty<System.String>(SortOrderProperty));
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty<IdentityField<Guid?>>(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@ViewId", DbType.Guid, ReadProperty(ViewIdProperty));
                        db.AddInParameter(cmd, "@ColumnKeyId", DbType.Guid, ReadProperty(ColumnKeyIdProperty));
                        cmd.ExecuteNonQuery();
                    }
                    // Children are saved inside the same transaction as the row update.
                    FieldManager.UpdateChildren(trans);
                    trans.Commit();
                }
                catch (Exception)
                {
                    trans.Rollback();
                    throw;
                }
                conn.Close();
            }
        }


        /// <summary>
        /// CSLA calls this when an object marked for deletion is saved; it rebuilds the criteria
        /// from the object's current key values and reuses DataPortal_Delete.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            DataPortal_Delete(new NewViewColumnCriteria(ReadProperty(ViewIdProperty), ReadProperty(ColumnKeyIdProperty)));
        }

        /// <summary>
        /// Deletes by the criteria key inside a transaction. The affected-row count is not checked,
        /// so deleting a key that is already gone completes silently.
        /// </summary>
        protected void DataPortal_Delete(NewViewColumnCriteria criteria)
        {
            LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder(512);
            sb.Append("Delete dbo.TblViewColumn ");
            sb.Append("WHERE ViewId=@ViewId AND ColumnKeyId=@ColumnKeyId ");
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                SqlTransaction trans = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = trans;
                        db.AddInParameter(cmd, "@ViewId", DbType.Guid, criteria.ViewId);
                        db.AddInParameter(cmd, "@ColumnKeyId", DbType.Guid, criteria.ColumnKeyId);
                        cmd.ExecuteNonQuery();
                    }
                    // Child updates join the delete's transaction, so a child failure also
                    // restores the deleted row.
                    FieldManager.UpdateChildren(trans);
                    trans.Commit();
                }
                catch (Exception)
                {
                    trans.Rollback();
                    throw;
                }
                conn.Close();
            }
        }

        #endregion

        #endregion
    }

    #endregion
}
