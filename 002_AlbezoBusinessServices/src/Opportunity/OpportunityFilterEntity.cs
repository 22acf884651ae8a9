/*
 * Represents one saved filter selection for an opportunity and a user resource as a CSLA child
 * object, keyed by the opportunity, resource and filter identifiers. A parent list creates items
 * through Child_Create, or loads them through GetItem and Child_Fetch. The fetch reads only the
 * filter identity and its checked flag from the current reader row, so the opportunity and
 * resource keys must be set afterwards by the caller. On save, Child_Insert adds the key row
 * unless an identical one is already stored, and Child_DeleteSelf removes it. Every SQL command
 * runs on the transaction the parent passes in.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using System.Text;
using System.Data;
using Csla;
using Csla.Core;

namespace Albezo.BusinessServices.Opportunity
{
    [Serializable]
    public class OpportunityFilterEntity : CPBusinessBase<OpportunityFilterEntity>
    {

        /// <summary>
        /// Together with UserResourceId and FilterId.Id, this forms the three-part key that every
        /// SQL statement in this class matches on.
        /// </summary>
        public System.Guid OpportunityId
        {
            get { return GetProperty(OpportunityIdProperty); }
            set { SetProperty(OpportunityIdProperty, value); }
        }

        public System.Guid UserResourceId
        {
            get { return GetProperty(UserResourceIdProperty); }
            set { SetProperty(UserResourceIdProperty, value); }
        }

        /// <summary>
        /// Holds both an identifier and a display text; only the Id part is written to or matched
        /// against the database.
        /// </summary>
        public IdentityField<System.Guid> FilterId
        {
            get { return GetProperty(FilterIdProperty); }
            set { SetProperty(FilterIdProperty, value); }
        }

        /// <summary>
        /// Loaded from the database on fetch but not written by Child_Insert, which stores only the
        /// three key columns.
        /// </summary>
        public bool Checked
        {
            get { return GetProperty(CheckedProperty); }
            set { SetProperty(CheckedProperty, value); }
        }

		/// <summary>
		/// Registered descriptors under which CSLA stores, reads and rule-checks the values behind
		/// the properties above.
		/// </summary>
		public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
		public static readonly PropertyInfo<System.Guid> UserResourceIdProperty = RegisterProperty<System.Guid>(c => c.UserResourceId);
		public static readonly PropertyInfo<IdentityField<System.Guid>> FilterIdProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.FilterId);
		public static readonly PropertyInfo<bool> CheckedProperty = RegisterProperty<bool>(c => c.Checked);

        #region factory methods

        public OpportunityFilterEntity()
        {
            // Turns off CSLA's IEditableObject handling, so data binding's BeginEdit, CancelEdit
            // and EndEdit calls do not change this object's edit levels.
            DisableIEditableObject = true;
        }

        internal static OpportunityFilterEntity GetItem(CPSafeDataReader reader)
        {
            // The data portal builds the object and calls Child_Fetch with the same reader, still
            // positioned on the current row; the reader is not advanced here.
            return DataPortal.FetchChild<OpportunityFilterEntity>(reader);
        }

        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Used by the list's parameterless NewItem; the criteria is not read and no key is loaded,
        /// so OpportunityId and UserResourceId stay at Guid.Empty until set.
        /// </summary>
        protected void Child_Create(SingleCriteria<OpportunityFilterEntity, object> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            BusinessRules.CheckRules();
        }

        protected void Child_Create(CriteriaCreateFilter criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            // LoadProperty stores each value without marking a change or running rules per value;
            // the single CheckRules call afterwards validates them together.
            LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
            // The criteria names this value ResourceId; here it becomes UserResourceId.
            LoadProperty(UserResourceIdProperty, criteria.ResourceId);
            LoadProperty(FilterIdProperty, criteria.FilterId);

            BusinessRules.CheckRules();
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Runs before Fetch, so the values read from the row are the ones left in place.
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        protected void Fetch(CPSafeDataReader reader)
        {
            // Only the filter identity and checked flag come from the row; the list's fetch
            // assigns the opportunity and resource keys after GetItem returns.
            LoadProperty(FilterIdProperty, reader.GetIdentityField("FilterId", "FName"));
            // The column is read as an integer and any non-zero value becomes true, so 0 gives
            // false and 1 or 2 gives true.
            LoadProperty(CheckedProperty, Convert.ToBoolean(reader.GetInt32("Checked")));
        }


        /// <summary>
        /// Returns true when a row with the same opportunity, resource and filter identifiers is
        /// already stored, checked inside the caller's transaction so rows written earlier in the
        /// same save are seen.
        /// </summary>
        private bool FilterExists(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            var cmd = new StringBuilder();
            // NOLOCK reads the table without taking shared locks, so this check does not wait on
            // other transactions' locks.
            cmd.Append("SELECT FilterId FROM OpportunityFilters WITH (NOLOCK) ");
            cmd.Append("WHERE Opportunity = @Opportunity ");
            cmd.Append("    AND UserResourceId = @UserResourceId AND FilterId = @FilterId");

            using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(db, cmd.ToString()))
            {
                // The command must be enlisted in tx because SqlClient rejects a command on a
                // connection that has a pending local transaction unless the command carries that
                // transaction.
                oCommand.Connection = tx.Connection;
                oCommand.Transaction = tx;

                db.AddInParameter(oCommand, "@Opportunity", DbType.Guid, ReadProperty(OpportunityIdProperty));
                db.AddInParameter(oCommand, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                db.AddInParameter(oCommand, "@FilterId", DbType.Guid, ReadProperty(FilterIdProperty).Id);

                using (var reader = new CPSafeDataReader(oCommand.ExecuteReader()))
                {
                    //Check if the filter exists already for this Opportunity/Resource. 
                    //No need to defensively load the other myriad data that's saved in the filter, we're simply confirming the presence of the Filter row. 
                    bool filterExistsForThisOpportunityAndResource = reader.Read();

                    reader.Close();

                    return filterExistsForThisOpportunityAndResource;
                }
            }
        }

        protected void Child_Insert(DbTransaction tx)
        {
            // Skipping the insert when the key row exists keeps repeated saves of the same filter
            // from adding duplicate rows.
            if (!FilterExists(tx))
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                var cmd = new StringBuilder();
                cmd.Append("INSERT INTO  [OpportunityFilters] (");
                cmd.Append("             Opportunity ");
                cmd.Append("            ,UserResourceId ");
                cmd.Append("            ,FilterId ");
                cmd.Append(") VALUES (");
                cmd.Append("             @Opportunity ");
                cmd.Append("            ,@UserResourceId ");
                cmd.Append("            ,@FilterId ");
                cmd.Append(")");

                using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(db, cmd.ToString()))
                {
                    oCommand.Connection = tx.Connection;
                    oCommand.Transaction = tx;

                    db.AddInParameter(oCommand, "@Opportunity", DbType.Guid, ReadProperty(OpportunityIdProperty));
                    db.AddInParameter(oCommand, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                    db.AddInParameter(oCommand, "@FilterId", DbType.Guid, ReadProperty(FilterIdProperty).Id);

                    oCommand.ExecuteNonQuery();
                }
            }
            // Runs whether or not a row was inserted, forwarding the same transaction to any child
            // objects held by the field manager.
            FieldManager.UpdateChildren(tx);
        }

        protected void Child_Update(DbTransaction tx)
        {
            // No SQL is issued here, so property changes on an existing item are not written by
            // this method; only child objects receive the transaction.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Deletes the row matching all three key values on the caller's transaction; if no row
        /// matches, the statement affects nothing and raises no error.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            var cmd = new StringBuilder();
            cmd.Append("DELETE FROM OpportunityFilters ");
            cmd.Append("WHERE Opportunity = @Opportunity ");
            cmd.Append("    AND UserResourceId = @UserResourceId AND FilterId = @FilterId");


            using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(db, cmd.ToString()))
            {
                oCommand.Connection = tx.Connection;
                oCommand.Transaction = tx;

                db.AddInParameter(oCommand, "@Opportunity", DbType.Guid, ReadProperty(OpportunityIdProperty));
                db.AddInParameter(oCommand, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                db.AddInParameter(oCommand, "@FilterId", DbType.Guid, ReadProperty(FilterIdProperty).Id);

                oCommand.ExecuteNonQuery();
            }
        }
        #endregion //factory methods

        #region Criteria

        /// <summary>
        /// Carries the three key values from the list's keyed NewItem overload to the matching
        /// Child_Create.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFilter : CPCriteriaBase<CriteriaCreateFilter>
        {

            internal System.Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }
            public System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            public IdentityField<System.Guid> FilterId
            {
                get { return ReadProperty(FilterIdProperty); }
                set { LoadProperty(FilterIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<IdentityField<System.Guid>> FilterIdProperty = RegisterProperty<IdentityField<System.Guid>>(c => c.FilterId);

            #region factory methods

            internal CriteriaCreateFilter()
            {
                // use factory methods and do not use direct creation
            }

            /// <summary>
            /// Each assignment goes through a setter that uses LoadProperty, storing the value in
            /// the registered field.
            /// </summary>
            internal CriteriaCreateFilter(System.Guid OpportunityId, System.Guid ResourceId, IdentityField<Guid> FilterId)
            {
                this.OpportunityId = OpportunityId;
                this.ResourceId = ResourceId;
                this.FilterId = FilterId;
            }
            #endregion //factory methods

        }

        #endregion
    }
}
