/*
 * Holds the filter selections of one opportunity for one user resource and moves them to and from
 * the database. GetFilterList fetches them as a root object through the Opp_GetFilter stored
 * procedure. It builds each item with the entity's child fetch, then stamps the opportunity and
 * resource keys from the criteria. Saving the list as a root opens a connection and transaction in
 * DataPortal_Update and passes the transaction to the children's save methods. SaveFilters takes a
 * separate route: it sends one filter string to Opp_SaveFilter in its own transaction and does not
 * touch the items.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Data.SqlClient;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data.Common;
using System.Linq;
using Csla;
using Csla.Core;

namespace Albezo.BusinessServices.Opportunity
{
	[Serializable()]
	public class OpportunityFilterEntityList : CPBusinessListBase<OpportunityFilterEntityList, OpportunityFilterEntity>
	{

		/// <summary>
		/// Creates an item with no keys loaded: the criteria wraps the list's Parent, but the
		/// entity's matching Child_Create never reads it, so OpportunityId and UserResourceId start
		/// as Guid.Empty.
		/// </summary>
		public OpportunityFilterEntity NewItem()
		{
			OpportunityFilterEntity item = DataPortal.CreateChild<OpportunityFilterEntity>(new SingleCriteria<OpportunityFilterEntity, object>(Parent));
			Add(item);
			return item;

		}

		/// <summary>
		/// Creates an item that already carries its three key values and adds it to this list, so a
		/// later save inserts it with those keys.
		/// </summary>
		public OpportunityFilterEntity NewItem(System.Guid OpportunityId, System.Guid ResourceId, IdentityField<System.Guid> FilterId)
		{
			OpportunityFilterEntity item = DataPortal.CreateChild<OpportunityFilterEntity>(new OpportunityFilterEntity.CriteriaCreateFilter(OpportunityId, ResourceId, FilterId));
			Add(item);
			return item;
		}

		internal static OpportunityFilterEntityList NewList()
		{
			return new OpportunityFilterEntityList();
		}

		/// <summary>
		/// Loads the list from a reader the caller already has open; Child_Fetch consumes every
		/// remaining row.
		/// </summary>
		internal static OpportunityFilterEntityList GetList(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<OpportunityFilterEntityList>(reader);
		}

		public static OpportunityFilterEntityList GetFilterList(System.Guid opportunityId, System.Guid resourceId)
		{
			return DataPortal.Fetch<OpportunityFilterEntityList>(new CriteriaGetFilters(opportunityId, resourceId));
		}
		
		/// <summary>
		/// Linear search on all three keys; returns null when no item matches, and the first match
		/// when several do.
		/// </summary>
		public OpportunityFilterEntity FindFilter(System.Guid OpportunityId, System.Guid ResourceId, System.Guid FilterId)
		{
			return (this.Where(f => f.FilterId.Id == FilterId && f.OpportunityId == OpportunityId && f.UserResourceId == ResourceId)).FirstOrDefault();
		}

        /// <summary>
        /// The data portal runs DataPortal_Create, which writes sFilters through Opp_SaveFilter;
        /// that method adds no items, so the returned list is empty.
        /// </summary>
        public static OpportunityFilterEntityList SaveFilters(System.Guid OpportunityId, System.Guid ResourceId, string sFilters)
        {
            return DataPortal.Create<OpportunityFilterEntityList>(new CriteriaSaveFilters(OpportunityId, ResourceId, sFilters));
        }

        protected void Child_Fetch(CPSafeDataReader reader)
		{
			// List-changed events are off during the bulk load so listeners are not notified once
			// per row.
			RaiseListChangedEvents = false;
			while (reader.Read())
			{
				// Each row becomes one item via the entity's GetItem, which reads the current row
				// without advancing it.
				this.Add(OpportunityFilterEntity.GetItem(reader));
			}
			RaiseListChangedEvents = true;
		}

		#region Client-side Data Access

		protected void DataPortal_Fetch(CriteriaGetFilters criteria)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand oCmd = CPUtilities.GetStoredProcCommand(db, "Opp_GetFilter"))
            {
			    db.AddInParameter(oCmd, "@Id", DbType.Guid, criteria.OpportunityId);
			    db.AddInParameter(oCmd, "@rId", DbType.Guid, criteria.ResourceId);
                // DBNull.Value here sends a SQL NULL for this parameter.
                db.AddInParameter(oCmd, "@BOId", DbType.Guid, DBNull.Value);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(oCmd)))
			    {
				    RaiseListChangedEvents = false;
				    while (reader.Read())
				    {
					    OpportunityFilterEntity oPPFilter = OpportunityFilterEntity.GetItem(reader);
					    // The entity's fetch does not read these keys from the row, so they are
					    // set from the criteria; the public setters use SetProperty, which in CSLA
					    // marks the item changed when the value differs.
					    oPPFilter.OpportunityId = criteria.OpportunityId;
					    oPPFilter.UserResourceId = criteria.ResourceId;
					    Add(oPPFilter);
				    }
				    RaiseListChangedEvents = true;
			    }
            }
		}

        /// <summary>
        /// Saves the list as a root: all child operations share one transaction, so any failure
        /// rolls back every one of them and rethrows the exception.
        /// </summary>
        protected override void DataPortal_Update()
        {
            using (SqlConnection conn = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                conn.Open();
                DbTransaction tx = conn.BeginTransaction();
                try
                {
                    // CSLA's list update passes tx to each deleted or changed child's
                    // Child_DeleteSelf, Child_Insert or Child_Update.
                    Child_Update(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                conn.Close();
            }
        }

        /// <summary>
        /// Runs when SaveFilters calls DataPortal.Create; instead of creating items, it sends the
        /// filter string to the stored procedure inside a transaction that commits only if the call
        /// succeeds.
        /// </summary>
        protected void DataPortal_Create(CriteriaSaveFilters criteria)
        {			
			SqlDatabase db = CPUtilities.CreateDatabase();
			using (SqlConnection conn = (SqlConnection)db.CreateConnection())
			{
				conn.Open();
				DbTransaction tx = conn.BeginTransaction();
				try
				{
	                using (DbCommand oCmd = CPUtilities.GetStoredProcCommand(db, "Opp_SaveFilter"))
	                {
	                    // Enlisting the command in tx is needed because the connection has an open
	                    // local transaction.
	                    oCmd.Connection = tx.Connection;
	                    oCmd.Transaction = tx;
	                    db.AddInParameter(oCmd, "@Id", DbType.Guid, criteria.OpportunityId);
	                    db.AddInParameter(oCmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
	                    // The filter string reaches the procedure unchanged, as a single string
	                    // parameter.
	                    db.AddInParameter(oCmd, "@Filters", DbType.String, criteria.sFilters);
	                    
	                    oCmd.ExecuteNonQuery();
	                }
					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				conn.Close();
			}
		}

        /// <summary>
        /// Criteria for SaveFilters: the opportunity, the resource and the filter string that
        /// DataPortal_Create passes to Opp_SaveFilter.
        /// </summary>
        [Serializable]
        protected internal class CriteriaSaveFilters : CPCriteriaBase<CriteriaSaveFilters>
        {
            #region Properties
            internal System.Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal string sFilters
            {
                get { return ReadProperty(sFiltersProperty); }
                set { LoadProperty(sFiltersProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> sFiltersProperty = RegisterProperty<string>(c => c.sFilters);
            #endregion

            #region factory methods

            /// <summary>
            /// Only to be used by csla internally.
            /// </summary>
            internal CriteriaSaveFilters()
            {
                // use factory methods and do not use direct creation
            }

            /// <summary>
            /// Creates a criteria for the given fields.
            /// </summary>
			/// <param name="opportunityId">The guid value of the Opportunity.</param>
			/// <param name="resourceId">The guid value of the User Resource.</param>
			/// <param name="sFilters">An XML string of the filter fields to save in OpportunityFilters Element.</param>
			internal CriteriaSaveFilters(System.Guid opportunityId, System.Guid resourceId, string sFilters)
            {
                OpportunityId = opportunityId;
                ResourceId = resourceId;
                this.sFilters = sFilters;
            }
            #endregion //factory methods

        }

		/// <summary>
		/// Criteria for GetFilterList; both values are sent to Opp_GetFilter and copied onto every
		/// fetched item.
		/// </summary>
		[Serializable]
		protected internal class CriteriaGetFilters : CPCriteriaBase<CriteriaGetFilters>
		{
			#region Properties
			internal System.Guid OpportunityId
			{
				get { return ReadProperty(OpportunityIdProperty); }
				set { LoadProperty(OpportunityIdProperty, value); }
			}

			internal System.Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

			public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

			#endregion

			#region factory methods

			/// <summary>
			/// Only to be used by csla internally.
			/// </summary>
			internal CriteriaGetFilters()
			{
				// use factory methods and do not use direct creation
			}

			internal CriteriaGetFilters(System.Guid opportunityId, System.Guid resourceId)
			{
				OpportunityId = opportunityId;
				ResourceId = resourceId;
			}
			#endregion //factory methods

		}

		#endregion
	}
}
