/*
 * Represents one row of the BudgetAvailableTo table: whether one resource may edit and/or view one
 * budget, tagged with the budget's customer and engagement. It is a CSLA child object, either
 * created from its parent BudgetEntity or loaded from a data reader that the owning list advances
 * row by row. Its insert, update and delete run as SQL commands joined to the transaction the
 * parent save passes in, so they commit or roll back together with the rest of the graph. Rows are
 * matched on BudgetId plus ResourceId for update and delete.
 */
using System;
using System.Linq;
using System.Data;
using System.Data.Common;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// BudgetAccessEntity business object.
    /// </summary>
    [Serializable]
    public class BudgetAccessEntity : CPBusinessBase<BudgetAccessEntity>
    {
        #region Business Properties and Methods

        #region Properties

        /// <summary>
        /// Maintains the metadata about <see cref="CustomerId"/> property.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(p => p.CustomerId);
        /// <summary>
        /// Accesses or assigns to the property.
        /// </summary>
        /// <value>a Guid object</value>
        public System.Guid CustomerId
        {
            // The public setters go through SetProperty, which lets CSLA run rules and track
            // changes, while the data-access methods below use LoadProperty so that loading from
            // the database or parent does not count as a user edit.
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// Maintains the metadata about <see cref="EngagementId"/> property.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(p => p.EngagementId);
        /// <summary>
        /// Accesses or assigns to the property.
        /// </summary>
        /// <value>a Guid object</value>
        public System.Guid EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }
        /// <summary>
        /// Maintains the metadata about <see cref="BudgetId"/> property.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(p => p.BudgetId);
        /// <summary>
        /// Accesses or assigns to the property.
        /// </summary>
        /// <value>a Guid object</value>
        public System.Guid BudgetId
        {
            get { return GetProperty(BudgetIdProperty); }
            set { SetProperty(BudgetIdProperty, value); }
        }

        /// <summary>
        /// Maintains the metadata about <see cref="ResourceId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
        /// <summary>
        /// Accesses or assigns to the property.
        /// </summary>
        /// <value>an identity field holding a Guid</value>
        public IdentityField<Guid> ResourceId
        {
            // ResourceId is an identity field rather than a bare Guid, so it carries the
            // resource's Id along with its name columns; SQL parameters take the Id from it.
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Maintains the metadata about <see cref="AllowEditTo"/> property.
        /// </summary>
        public static readonly PropertyInfo<Boolean> AllowEditToProperty = RegisterProperty<Boolean>(p => p.AllowEditTo);
        /// <summary>
        /// Accesses or assigns to the property.
        /// </summary>
        /// <value>a Boolean value</value>
        public Boolean AllowEditTo
        {
            get { return GetProperty(AllowEditToProperty); }
            set { SetProperty(AllowEditToProperty, value); }
        }

        /// <summary>
        /// Maintains the metadata about <see cref="AllowViewTo"/> property.
        /// </summary>
        public static readonly PropertyInfo<Boolean> AllowViewToProperty = RegisterProperty<Boolean>(p => p.AllowViewTo);
        /// <summary>
        /// Accesses or assigns to the property.
        /// </summary>
        /// <value>a Boolean value</value>
        public Boolean AllowViewTo
        {
            get { return GetProperty(AllowViewToProperty); }
            set { SetProperty(AllowViewToProperty, value); }
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Internal global access method.
        /// </summary>
        /// <param name="reader">Reader positioned on a budget access row from the database.</param>
        internal static BudgetAccessEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild hands the reader to Child_Fetch; the reader must already be positioned on
            // a row, because nothing in this path calls Read.
            return DataPortal.FetchChild<BudgetAccessEntity>(reader);
        }

        #endregion

        #region " Methods "

        /// <summary>
        /// RunLocal keeps creation on the calling side, with no trip through the data portal
        /// server.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<BudgetAccessEntity, BudgetEntity> criteria)
        {
            this.InitializeIdentityFields();
            // criteria.Value is the parent BudgetEntity; its CustomerId and EngagementId are
            // identity fields, so their Id is copied, while BudgetId is copied directly.
            // ResourceId is not set here and must be assigned before the row is inserted.
            LoadProperty(BudgetAccessEntity.CustomerIdProperty, criteria.Value.CustomerId.Id);
            LoadProperty(BudgetAccessEntity.EngagementIdProperty, criteria.Value.EngagementId.Id);
            LoadProperty(BudgetAccessEntity.BudgetIdProperty, criteria.Value.BudgetId);
            // Running the rules now makes IsValid reflect the freshly loaded keys before any user
            // edit.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Empty hook, called during fetch before the row's values are loaded.
        /// </summary>
        protected void InitializeLists()
        {
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.InitializeIdentityFields();
            this.InitializeLists();
            // Values are loaded before the rules run, so the rules see the row's real data rather
            // than defaults.
            this.Fetch(reader);
            this.BusinessRules.CheckRules();
        }

        private void Fetch(CPSafeDataReader reader)
        {
            // Column names must match those returned by the query that feeds the reader.
            LoadProperty(BudgetAccessEntity.CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(BudgetAccessEntity.EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty(BudgetAccessEntity.BudgetIdProperty, reader.GetGuid("BudgetId"));
            // The identity field is built from three columns: the resource Id plus its Name and
            // AlternateName.
            LoadProperty(BudgetAccessEntity.ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName"));
            LoadProperty(BudgetAccessEntity.AllowEditToProperty, reader.GetBoolean("AllowEditTo"));
            LoadProperty(BudgetAccessEntity.AllowViewToProperty, reader.GetBoolean("AllowViewTo"));
        }

        protected void Child_Insert(DbTransaction tx)
        {
            // The command is attached to the transaction's own connection, so the insert joins the
            // parent's save and is undone if any later step in that transaction fails.
            var db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sSql;
            sSql = new System.Text.StringBuilder();

            // All six values are sent as parameters; the text only names the columns and
            // placeholders.
            sSql.Append("INSERT INTO  [BudgetAvailableTo] (");
            sSql.Append("             CustomerId ");
            sSql.Append("            ,EngagementId ");
            sSql.Append("            ,BudgetId ");
            sSql.Append("            ,ResourceId ");
            sSql.Append("            ,AllowEditTo ");
            sSql.Append("            ,AllowViewTo ");
            sSql.Append(") VALUES (");
            sSql.Append("             @CustomerId ");
            sSql.Append("            ,@EngagementId ");
            sSql.Append("            ,@BudgetId ");
            sSql.Append("            ,@ResourceId ");
            sSql.Append("            ,@AllowEditTo ");
            sSql.Append("            ,@AllowViewTo ");
            sSql.Append(")");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sSql.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                // Only the Guid Id of the identity field is stored; the name parts are not written
                // to this table.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).Id);
                db.AddInParameter(cmd, "@AllowEditTo", DbType.Boolean, ReadProperty(AllowEditToProperty));
                db.AddInParameter(cmd, "@AllowViewTo", DbType.Boolean, ReadProperty(AllowViewToProperty));
                cmd.ExecuteNonQuery();
            }
            // Gives any child objects held in the field manager their turn to save in the same
            // transaction, after this row exists.
            FieldManager.UpdateChildren(tx);
        }

        protected void Child_Update(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sSql;
            sSql = new System.Text.StringBuilder();
            // Only the two permission flags change. BudgetId and ResourceId serve as the key in
            // the WHERE clause, so changing either after insert would make the update match a
            // different row or none, and the affected-row count is not checked.
            sSql.Append("UPDATE  [BudgetAvailableTo] ");
            sSql.Append("SET     AllowEditTo =@AllowEditTo, AllowViewTo =@AllowViewTo ");
            sSql.Append("WHERE   BudgetId = @BudgetId AND ResourceId = @ResourceId ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sSql.ToString()))
            {
                // Same transaction binding as the insert, so the update commits or rolls back with
                // the parent save.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).Id);
                db.AddInParameter(cmd, "@AllowEditTo", DbType.Boolean, ReadProperty(AllowEditToProperty));
                db.AddInParameter(cmd, "@AllowViewTo", DbType.Boolean, ReadProperty(AllowViewToProperty));
                cmd.ExecuteNonQuery();
            }

            // Children are saved after this row's own update, in the same transaction.
            FieldManager.UpdateChildren(tx);
        }

        protected void Child_DeleteSelf(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sSql;
            sSql = new System.Text.StringBuilder();
            // The row is found by the same BudgetId and ResourceId pair that the update uses.
            sSql.Append("DELETE FROM BudgetAvailableTo ");
            sSql.Append("WHERE  BudgetId = @BudgetId ");
            sSql.Append("       AND ResourceId = @ResourceId ");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sSql.ToString()))
            {
                // Same transaction binding as the insert and update, so the delete rolls back
                // together with the parent save if a later step fails.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                cmd.ExecuteNonQuery();
            }
        }

        #endregion

        #endregion
    }
}
