/*
 * Holds the resources an opportunity is made available to, as a CSLA list of
 * OpportunityAvailableToEntity items. As a root object it is fetched through the
 * MTS_GetAvailableToResources stored procedure, using an opportunity id and a type string. It is
 * saved by opening its own connection and transaction and passing that transaction to
 * Child_Update, which lets CSLA call each changed or removed item's insert, update or delete
 * method. As a child it is filled from a reader supplied by a parent. The NewItem overloads create
 * and add items without touching the database.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Linq;
using System.Linq.Expressions;


namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// List of OpportunityAvailableToEntity objects
    /// </summary>
    [Serializable]
    public class OpportunityAvailableToEntityList : CPBusinessListBase<OpportunityAvailableToEntityList, OpportunityAvailableToEntity>
    {

        #region New item methods

        public OpportunityAvailableToEntity NewItem()
        {
            // Parent is passed as the criteria value, but the item's Child_Create ignores it, so
            // the added item has no ids until the caller sets them.
            OpportunityAvailableToEntity o = DataPortal.CreateChild<OpportunityAvailableToEntity>(new SingleCriteria<OpportunityAvailableToEntity, object>(this.Parent));
            Add(o);
            return o;
        }
        public OpportunityAvailableToEntity NewItem(Guid opportunityId, Guid customerId, Guid resourceId, string name)
        {
            // The resource Guid and name are wrapped into one IdentityField. Only the Guid reaches
            // the database when the item is inserted.
            OpportunityAvailableToEntity o = DataPortal.CreateChild<OpportunityAvailableToEntity>(new OpportunityAvailableToEntity.CriteriaCreateAvailableToEntity(opportunityId, customerId, new IdentityField<Guid>(resourceId, name)));
            Add(o);
            return o;
        }

        #endregion
        
        #region Factory Methods

        public static OpportunityAvailableToEntityList NewList()
        {
            // Plain construction with no data portal call, so the list starts empty and is not
            // loaded from storage.
            return new OpportunityAvailableToEntityList();
        }

        /// <summary>
        /// Child Factory method. Loads a OpportunityAvailableToEntityList from the give CPDataReader.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <returns>A OpportunityAvailableToEntityList object.</returns>
        internal static OpportunityAvailableToEntityList GetList(CPSafeDataReader reader)
        {
            // The reader must be positioned before its first row; Child_Fetch reads it to the end.
            // Unlike the root fetch, OpportunityId is not assigned to the items here.
            return DataPortal.FetchChild<OpportunityAvailableToEntityList>(reader);
        }

        /// <summary>
        ///  Gets a OpportunityAvailableToEntityList by the id.
        /// </summary>
        /// <returns>the OpportunityAvailableToEntityList.</returns>
        public static OpportunityAvailableToEntityList GetAvailableToEntityList(Guid oppId, string type)
        {
            // Runs DataPortal_Fetch with these values. The type string is passed to the stored
            // procedure unchanged.
            return DataPortal.Fetch<OpportunityAvailableToEntityList>(new CriteriaGetAvailableTo(oppId, type));
        }

        #endregion

        #region Lookup methods


        public OpportunityAvailableToEntity FindAvailableToEntity(Guid id, Guid resourceId)
        {
            // Scans the list in order and returns the first item whose opportunity and resource
            // Guids both match, or null when none does.
            return this.Where(s => s.OpportunityId == id && s.ResourceId.Id == resourceId).FirstOrDefault();
        }

        #endregion
        
        #region Data Access Portal

        /// <summary>
        /// Loads a OpportunityAvailableToEntityList with all child objects.
        /// </summary>
        /// <returns>A OpportunityAvailableToEntityList object.</returns>
        protected void DataPortal_Fetch(CriteriaGetAvailableTo criteria)
        {
            // The command is a stored procedure, not SQL text. Its result rows are read one item
            // per row.
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "MTS_GetAvailableToResources"))
            {
                db.AddInParameter(cmd, "@DataId", System.Data.DbType.Guid, criteria.OpportunityId);
                db.AddInParameter(cmd, "@Type", System.Data.DbType.String, criteria.Type);

                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Change notifications are paused while rows are added, so bound consumers get
                    // one refresh rather than one per item.
                    this.RaiseListChangedEvents = false;
                    while (sdr.Read())
                    {
                        var item = OpportunityAvailableToEntity.GetItem(sdr);
                        // Fetch does not read the opportunity id from the row, so each item takes
                        // it from the criteria.
                        item.OpportunityId = criteria.OpportunityId;
                        this.Add(item);
                    }
                    this.RaiseListChangedEvents = true;
                }
            }

        }

        /// <summary>
        /// Loads the list as a child from a reader owned by the caller, with list change
        /// notifications paused in the same way as the root fetch.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(OpportunityAvailableToEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        protected override void DataPortal_Update()
        {
            // The cast assumes the configured database hands out SqlClient connections.
            using (System.Data.SqlClient.SqlConnection conn = (System.Data.SqlClient.SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();
                try
                {
                    // Every item insert and delete runs inside this one transaction, so either all
                    // changes commit or none do.
                    Child_Update(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    // The rollback undoes any statements already run, and the rethrow passes the
                    // original exception on to the caller.
                    tx.Rollback();
                    throw;
                }
                conn.Close();
            }
        }

        #endregion
        
        #region Constructors

        public OpportunityAvailableToEntityList()
        {
        }

        #endregion



        #region Criteria

        [Serializable()]
        protected internal class CriteriaGetAvailableTo : CPCriteriaBase<CriteriaGetAvailableTo>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
            internal string Type
            {
                get { return ReadProperty(TypeProperty); }
                set { LoadProperty(TypeProperty, value); }
            }

            internal CriteriaGetAvailableTo()
            { }
            internal CriteriaGetAvailableTo(Guid oppId, string type)
            {
                OpportunityId = oppId;
                Type = type;
            }
        }

        #endregion
    }
}
