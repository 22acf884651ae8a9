/*
 * Represents one row of the OpportunityMembers table, which links an opportunity, a customer and a
 * resource, as a CSLA child object. An item is created empty, created from a criteria object
 * carrying all three ids, or fetched from a data reader that supplies only the resource id and its
 * name columns. Insert and delete run parameterized SQL text on the connection and transaction
 * passed in by the parent, so the caller owns commit and rollback. Update writes nothing for the
 * row itself and only passes the transaction on to child objects.
 */
using System;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Linq;
using System.Linq.Expressions;
using System.Text;

namespace Albezo.BusinessServices.Opportunity
{
	/// <summary>
	/// Entity for the OpportunityAvailableToEntity resource.
	/// </summary>
    [Serializable]
	public class OpportunityAvailableToEntity : CPBusinessBase<OpportunityAvailableToEntity>
	{

        /// <summary>
        /// Only the criteria-based create loads CustomerId; Fetch leaves it untouched, yet
        /// Child_Insert writes it.
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);
        public Guid CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

		/// <summary>
		/// Fetch does not load OpportunityId either; the list's root fetch assigns it to each item
		/// after loading.
		/// </summary>
		public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(p => p.OpportunityId);
		public Guid OpportunityId
		{
			get { return GetProperty(OpportunityIdProperty); }
			set { SetProperty(OpportunityIdProperty, value); }
		}

        /// <summary>
        /// Pairs a Guid Id with display text; only the Id is written to or matched in
        /// OpportunityMembers.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
        public IdentityField<Guid> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        public OpportunityAvailableToEntity()
        {
            // Turns off CSLA's IEditableObject begin, cancel and end edit handling for instances
            // of this class.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Factory method. Loads a OpportunityAvailableToEntity object from the given CPDataReader.
        /// </summary>
        /// <returns>A OpportunityAvailableToEntity object.</returns>
        internal static OpportunityAvailableToEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild routes to Child_Fetch(reader). The reader must already be on a row,
            // because Fetch reads columns without calling Read.
            return  DataPortal.FetchChild<OpportunityAvailableToEntity>(reader);
        }
        

        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Used by the list's parameterless NewItem. The criteria value is ignored, so the item
        /// starts with none of its three ids loaded.
        /// </summary>
        [RunLocal]
        protected void Child_Create(Csla.SingleCriteria<OpportunityAvailableToEntity, object> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            
            BusinessRules.CheckRules();

        }
	    /// <summary>
	    /// LoadProperty stores each id without running per-property rules. All rules are then
	    /// checked once, after every value is in place.
	    /// </summary>
	    protected void Child_Create(CriteriaCreateAvailableToEntity criteria)
	    {
            InitializeIdentityFields();
            InitializeLists();


            LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
            LoadProperty(CustomerIdProperty, criteria.CustomerId);
            LoadProperty(ResourceIdProperty, criteria.ResourceId);
	        BusinessRules.CheckRules();
	    }


	    /// <summary>
	    /// Initialization runs first and Fetch runs second, so the reader's values are the last
	    /// ones loaded.
	    /// </summary>
	    protected void Child_Fetch(CPSafeDataReader reader)
	    {
            InitializeIdentityFields();
            InitializeLists();

	        Fetch(reader);
	        BusinessRules.CheckRules();
	    }
        
        private void Fetch(CPSafeDataReader reader)
        {
            // The three column names are the resource Guid and its two name columns, combined into
            // one IdentityField; no other column is read.
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName"));
        }

        protected void Child_Insert(DbTransaction tx)
        {
            // Running the command on tx.Connection with tx makes the insert part of the parent's
            // transaction, so a rollback there also undoes this row.
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("INSERT INTO  [OpportunityMembers] (");
            sb.Append("             CustomerId ");
            sb.Append("            ,OpportunityId ");
            sb.Append("            ,ResourceId ");
            sb.Append(") VALUES (");
            sb.Append("             @CustomerId ");
            sb.Append("            ,@OpportunityId ");
            sb.Append("            ,@ResourceId ");
            sb.Append(")");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                db.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(cmd, "@OpportunityId", System.Data.DbType.Guid, ReadProperty(OpportunityIdProperty));
                // Only the Guid part of ResourceId is stored; the name travels with the object but
                // is not written here.
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, ReadProperty(ResourceIdProperty).Id);
                cmd.ExecuteNonQuery();
            }


            // Runs after the row exists and passes the same transaction on to any child objects
            // held by the field manager.
            FieldManager.UpdateChildren(tx);
        }


        protected void Child_Update(DbTransaction tx)
        {
            // A changed item that is not new writes no SQL of its own; property edits are not
            // saved back to OpportunityMembers.
            FieldManager.UpdateChildren(tx);
        }
        
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            // The match uses the opportunity and resource ids but not CustomerId. For example, two
            // rows for one opportunity and one resource with different customers are both removed
            // by one delete.
            Child_Delete(tx, new CriteriaDeleteAvailableTo(ReadProperty(OpportunityIdProperty), ReadProperty(ResourceIdProperty).Id));
        }
        /// <summary>
        /// Can be called with any criteria, not just this item's own ids. It joins the caller's
        /// transaction in the same way as Child_Insert.
        /// </summary>
        protected void Child_Delete(DbTransaction tx, CriteriaDeleteAvailableTo criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("DELETE FROM OpportunityMembers ");
            sb.Append("WHERE  OpportunityId = @OpportunityId ");
            sb.Append("       AND ResourceId = @ResourceId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                db.AddInParameter(cmd, "@OpportunityId", System.Data.DbType.Guid, criteria.OpportunityId);
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, criteria.ResourceId);

                cmd.ExecuteNonQuery();
            }
            
        }

        /// <summary>
        /// Carries the opportunity, customer and resource values into the matching Child_Create
        /// overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateAvailableToEntity : CPCriteriaBase<CriteriaCreateAvailableToEntity>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }


            internal CriteriaCreateAvailableToEntity()
            { }
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }
            public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.ResourceId);
            internal IdentityField<Guid> ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal CriteriaCreateAvailableToEntity(Guid opportunityId, Guid customerId,
                                                     IdentityField<Guid> resourceId)
            {
                OpportunityId = opportunityId;
                CustomerId = customerId;
                ResourceId = resourceId;
            }
        }


        /// <summary>
        /// Holds only the two Guids that Child_Delete matches on. CustomerId is not included.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaDeleteAvailableTo : CPCriteriaBase<CriteriaDeleteAvailableTo>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal CriteriaDeleteAvailableTo()
            { }
            internal CriteriaDeleteAvailableTo(Guid opportunityId, Guid resourceId)
            {
                OpportunityId = opportunityId;
                ResourceId = resourceId;
            }

        }

	}
}
