/*
 * Represents one pairing of a customer with a resource, stored as a row of the CustomerAvailableTo
 * table and held as a CSLA child object inside CustomerAvailableToEntityList. The list creates new
 * items through Child_Create, which copies the parent customer's id. It loads existing items row
 * by row through GetCustomerAvailableToEntity and Child_Fetch. Saving has two paths: Child_Insert
 * writes the (CustomerId, ResourceId) pair and Child_DeleteSelf removes rows matching that pair.
 * Both run their command on the connection and transaction passed in by the caller and never
 * commit, so the parent's save controls whether the change is kept.
 */
using System;
using System.Security;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.Common;
using Csla.Serialization;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO.Rules;
using System.Text;
using Albezo.CommonServices.Shared;
using Csla.Core;

namespace Albezo.BusinessServices.Customer
{

    #region " Code to Complete "

    #region " Code required due to requirements"

    #region " Code attribuated to issues"
    #endregion " Code attribuated to issues "

    #endregion " Code required due to requirements"

    #endregion " Code to Complete "

    /// <summary>
    /// Business entity for CustomerAvailableTo.
    /// </summary>
    [Serializable]
    public class CustomerAvailableToEntity : CPBusinessBase<CustomerAvailableToEntity>
    {
        #region " Properties "

        /// <summary>
        /// Used to maintain and create the Customer unique identifier property.
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);

        /// <summary>
        /// Filled with LoadProperty during create and fetch, so loading neither marks the object
        /// dirty nor runs rules; the public setter goes through SetProperty, which does both.
        /// </summary>
        public Guid CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// Used to maintain and create the Resource property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceProperty = RegisterProperty<IdentityField<Guid>>(p => p.Resource);

        /// <summary>
        /// Resource.Id is what the list's FindItemByResourceId compares, while Resource.DBValue is
        /// what both SQL commands write or match in the ResourceId column.
        /// </summary>
        public IdentityField<Guid> Resource
        {
            get { return GetProperty(ResourceProperty); }
            set { SetProperty(ResourceProperty, value); }
        }


        #endregion " Properties "


        #region  " Client-Side Code "

        #region " Code not to Change "

        /// <summary>
        /// Constructor, marks the entity as a child.
        /// </summary>
        public CustomerAvailableToEntity()
        {
            // As a child, the object is saved through its parent list rather than by calling Save
            // on it directly.
            MarkAsChild();
            // Turns off the BeginEdit/CancelEdit/EndEdit behaviour that data binding would
            // otherwise trigger through IEditableObject.
            DisableIEditableObject = true;
        }

        #endregion " Code not to Change "

        #endregion  " Client-Side Code "

        #region  " Server-Side Code "

        #region " Code not to Change "

        #region General

        /// <summary>
        /// Places all Properties in an initialized state so no null reference issues.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();
        }

        #endregion General

        #region Data Access

        /// <summary>
        /// Child_Create Override
        /// </summary>
        /// <param name="criteria"></param>
        protected void Child_Create(SingleCriteria<CustomerAvailableToEntity, CustomerEntity> criteria)
        {
            // criteria.Value is the parent CustomerEntity that the list's
            // NewCustomerAvailableToItem casts from Parent, so a new item always starts with its
            // parent customer's id; Resource is not set here.
            LoadProperty(CustomerIdProperty, criteria.Value.CustomerId);
            // Rules are checked after loading so the broken-rule state matches the starting values
            // before anyone edits the item.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Used when the Custoemr Available To is part of a list
        /// </summary>
        /// <param name="reader"></param>
        internal static CustomerAvailableToEntity GetCustomerAvailableToEntity(    CPSafeDataReader reader, Guid customerId)
        {
            // The data portal routes these same two arguments to Child_Fetch; the reader must
            // already sit on a row, because neither method calls Read.
            return DataPortal.FetchChild<CustomerAvailableToEntity>(reader, customerId);
        }

        /// <summary>
        /// Load CustomerAvailableTo from given SafeDataReader
        /// </summary>
        /// <param name="reader"></param>
        protected void Child_Fetch(CPSafeDataReader reader, Guid customerId)
        {
            // The customer id comes from the caller, not the reader, so the result set only needs
            // the ResourceId and Name columns.
            LoadProperty(CustomerIdProperty, customerId);
            // Builds the resource identity field from the ResourceId and Name columns of the
            // current row.
            LoadProperty(ResourceProperty, reader.GetIdentityField("ResourceId", "Name"));
            BusinessRules.CheckRules();
        }

        /// <summary>
        ///Used to support transactional acid testing to insert this child object.
        /// </summary>
        /// <param name="tx">Transaction of the parent.</param>
        protected void Child_Insert(DbTransaction tx)
        {
            // The database object is used only to build the command and its parameters; the
            // connection itself comes from the transaction.
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlOperation = new StringBuilder();
            sqlOperation.Append("INSERT INTO CustomerAvailableTo ");
            sqlOperation.Append("           (CustomerId, ");
            sqlOperation.Append("            ResourceId) ");
            sqlOperation.Append("VALUES     (@CustomerId,@ResourceId)");

            using (var cm = CPUtilities.GetSqlStringCommand(database, sqlOperation.ToString()))
            {
                // Both the connection and the transaction are taken from tx; ADO.NET rejects a
                // command that runs on a connection with a pending local transaction unless its
                // Transaction is set to match.
                cm.Connection = tx.Connection;
                cm.Transaction = tx;
                database.AddInParameter(cm, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                // Writes the pair that Child_DeleteSelf later uses to find this row.
                database.AddInParameter(cm, "@ResourceId", DbType.Guid, ReadProperty(ResourceProperty).DBValue);

                // Exceptions are not caught here, so a failed insert propagates to the caller that
                // owns the transaction.
                cm.ExecuteNonQuery();
            }
        }


        #endregion  Data Access

        #region Data Access - Deletion

        /// <summary>
        /// Self deletion for this instance
        /// </summary>
        /// <param name="tx">Transaction of the parent.</param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sqlOperation = new StringBuilder();
            sqlOperation.Append("DELETE FROM CustomerAvailableTo ");
            // Both columns are matched because the pair, not a separate key, identifies the row;
            // every row with the same pair is removed.
            sqlOperation.Append("WHERE       CustomerId = @CustomerId ");
            sqlOperation.Append("AND         ResourceId = @ResourceId");

            using (var cm = CPUtilities.GetSqlStringCommand(database, sqlOperation.ToString()))
            {
                cm.Connection = tx.Connection;
                cm.Transaction = tx;
                database.AddInParameter(cm, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                database.AddInParameter(cm, "@ResourceId", DbType.Guid, ReadProperty(ResourceProperty).DBValue);
                // The affected row count is not checked, so deleting a pair that is already gone
                // passes silently.
                cm.ExecuteNonQuery();
            }
        }





        #endregion Data Access - Deletion

        #endregion " Code not to Change "

        #endregion  " Server-Side Code "
    }
}
