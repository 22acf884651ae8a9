/*
 * Holds the sales team members of one opportunity as a CSLA list of SalesTeamEntity items. Items
 * arrive in one of two ways: from a reader handed down by a parent fetch (GetList into
 * Child_Fetch), or from a root fetch that runs a stored procedure for an opportunity and type
 * (GetSalesTeamEntityList into DataPortal_Fetch). Both NewItem overloads create a child, add it to
 * the list and return it. Saving the list as a root opens one transaction and passes it down to
 * the items through Child_Update.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Opportunity
{
    #region Business Object

    [Serializable]
    public class SalesTeamEntityList : CPBusinessListBase<SalesTeamEntityList, SalesTeamEntity>
    {

        #region Factory Methods
        /// <summary>
        /// Create a blank sales list.
        /// </summary>
        internal static SalesTeamEntityList NewList()
        {
            return new SalesTeamEntityList();
        }
        /// <summary>
        /// Get a list of SalesTeamEntityList 
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        internal static SalesTeamEntityList GetList(CPSafeDataReader reader)
        {
            // FetchChild creates the list and runs Child_Fetch with this reader, which consumes
            // every remaining row.
            return DataPortal.FetchChild<SalesTeamEntityList>(reader);
        }

        public static SalesTeamEntityList GetSalesTeamEntityList(Guid oppId, string type)
        {
            // The data portal matches the criteria type to DataPortal_Fetch(CriteriaGetSalesTeam),
            // so the result is a root list that can be saved on its own.
            return DataPortal.Fetch<SalesTeamEntityList>(new CriteriaGetSalesTeam(oppId, type));
        }

        #endregion

        public SalesTeamEntity NewItem()
        {

            // The parent is cast to OpportunityEntity so the child can take values from its owning
            // opportunity; under any other parent type the cast throws InvalidCastException.
            SalesTeamEntity entity = Csla.DataPortal.CreateChild<SalesTeamEntity>(new SingleCriteria<SalesTeamEntity, OpportunityEntity>((OpportunityEntity)this.Parent));
            this.Add(entity);
            return entity;
        }

        /// <summary>
        /// Find a sales team entity by opportunity and resource.
        /// </summary>
        public SalesTeamEntity FindSalesTeamEntity(Guid id, Guid resourceId)
        {
            // Both the opportunity id and the resource id must match. Returns null when nothing
            // matches and the first item in list order when several do.
            return this.Where(s => s.OpportunityId == id && s.ResourceId.Id == resourceId).FirstOrDefault();
        }

        public SalesTeamEntity NewItem(Guid opportunityId,Guid customerId, Guid resourceId, string name)
        {
            SalesTeamEntity entity = Csla.DataPortal.CreateChild<SalesTeamEntity>(new SalesTeamEntity.CriteriaCreateSalesTeamEntity(opportunityId, customerId, new IdentityField<Guid>(resourceId, name)));
            this.Add(entity);
            return entity;
        }

        #region Data Access (Child)

        /// <summary>
        /// Retrieve a list of available resources.
        /// </summary>
        /// <param name="criteria">Criteria.</param>
        protected void DataPortal_Fetch(CriteriaGetSalesTeam criteria)
        {
            var db = CPUtilities.CreateDatabase();
            // The opportunity id goes in as @DataId and the type string as @Type; each returned
            // row becomes one item.
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "MTS_GetAvailableToResources"))
            {
                db.AddInParameter(command, "@DataId", DbType.Guid, criteria.OpportunityId);
                db.AddInParameter(command, "@Type", DbType.String, criteria.Type);
                using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // List-changed events are off during the load so listeners get no notification
                    // per row; they are turned back on after the last row.
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        SalesTeamEntity arrItem = SalesTeamEntity.GetItem(reader);
                        // The criteria's opportunity id is written onto every fetched item, which
                        // lets FindSalesTeamEntity match these items by opportunity.
                        arrItem.OpportunityId = criteria.OpportunityId;
                        
                        Add(arrItem);
                    }
                    RaiseListChangedEvents = true;
                }
            }

        }

        /// <summary>
        /// Load with existing data (child portion)
        /// </summary>
        /// <param name="reader">Data reader.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Same event suppression as the root fetch. Unlike that fetch, no opportunity id is
            // stamped here, so items keep whatever SalesTeamEntity.GetItem read from the row.
            RaiseListChangedEvents = false;

            while (reader.Read())
            {
                SalesTeamEntity arrItem = SalesTeamEntity.GetItem(reader);
                
                Add(arrItem);
            }

            RaiseListChangedEvents = true;
        }

        protected override void DataPortal_Update()
        {
            // Here we start a connection and begin a transaction so that everything updates together. If the main record fails, the 
            // commit is not performed.
            var db = CPUtilities.CreateDatabase();
            using (var conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();

                try
                {
                    // call child object update method with specified parms
                    Child_Update(tx);
                    // In CSLA's list update, Child_Update passes tx to each item's child data
                    // methods, including items removed and held for deletion.
                    tx.Commit();
                }
                catch (Exception)
                {
                    // Undoes every statement run so far under tx, then rethrows the original
                    // exception; the using block still disposes the connection.
                    tx.Rollback();
                    throw;
                }
                conn.Close();
            }
        }
        #endregion

        #region Criteria

        /// <summary>
        /// Criteria.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetSalesTeam : Albezo.CommonServices.BO.CPCriteriaBase<CriteriaGetSalesTeam>
        {

            /// <summary>
            /// Criteria.
            /// </summary>
            internal CriteriaGetSalesTeam() { }

            /// <summary>
            /// Criteria to get the sales team by opportunity and type.
            /// </summary>
            /// <param name="oppId">Guid Opportunity Id.</param>
            /// <param name="type">string Type.</param>
            internal CriteriaGetSalesTeam(Guid oppId, string type)
            {
                this.OpportunityId = oppId;
                this.Type = type;
            }

			#region Properties
			/// <summary>
			/// OpportunityId.
			/// </summary>
            internal Guid OpportunityId
            {
                get
                {
                    return ReadProperty(OpportunityIdProperty);
                }
                set
                {
                    LoadProperty(OpportunityIdProperty, value);
                }
            }


            /// <summary>
            /// Type.
            /// </summary>
            internal string Type
            {
                get
                {
                    return ReadProperty(TypeProperty);
                }
                set
                {
                    LoadProperty(TypeProperty, value);
                }
            }
			#endregion

			#region Factory Methods

			/// <summary>
			/// Factory Method
			/// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);

            /// <summary>
			/// Factory Method
			/// </summary>
            public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);

            #endregion


        }
        #endregion
        #endregion

    }
}
