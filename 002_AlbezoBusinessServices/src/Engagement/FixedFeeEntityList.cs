using System;
using System.Linq;
using System.Threading.Tasks;
using Csla;
using Csla.Core;
using System.Data.Common;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.DbCache;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;


namespace Albezo.BusinessServices.Engagement
{
	/// <summary>
	/// BO class for the FixedFee entity to be used by the FixedFeeList and FixedFeeEntity classes.
	/// </summary>

	[Serializable]
	public class FixedFeeEntityList : CPBusinessListBase<FixedFeeEntityList, FixedFeeEntity>
	{
		#region Constructor

		/// <summary>
		/// Public Constructor.
		/// </summary>
		public FixedFeeEntityList()
		{
		}
		#endregion // Constructor

		#region Factory Methods

		#region Static Methods

		/// <summary>
		/// Returns a read/write FixedFeeEntityList object,
		/// </summary>
		/// <returns>FixedFeeEntityList.</returns>
		public static FixedFeeEntityList GetFixedFees(Guid engagementId)
		{
			// Fetches through the CSLA data portal, which runs DataPortal_Fetch with the
			// engagement id as its criteria and returns a new list.
			return DataPortal.Fetch<FixedFeeEntityList>(new SingleCriteria<FixedFeeEntityList, Guid>(engagementId));
		}


		/// <summary>
		/// Returns result from Database Cache based upon UserId and EngagementId Fixed Fee entities
		/// </summary>
		/// <param name="UserId">User Identity</param>
		/// <param name="EngagementId">EngagementId</param>
		/// <returns>Fixed Fee Entity ILIst</returns>
		public static FixedFeeEntityList GetListFromCache(Guid UserId, Guid EngagementId)
		{
			// The cache key joins user and engagement, so each user holds a separate copy of the
			// list for the same engagement.
			FixedFeeEntityList FixedFeeEntityList = DbCache<FixedFeeEntityList>.CacheGet(UserId, EngagementId, CacheKeys.FixedFeeEntityList);
			if (FixedFeeEntityList == null)
			{
				// On a cache miss an empty list is created and cached, not one loaded from the
				// database, so later calls get that empty list until something fills it.
				FixedFeeEntityList = new FixedFeeEntityList();
				FixedFeeEntityList.CachePut(UserId, EngagementId, CacheKeys.FixedFeeEntityList);
			}
			return FixedFeeEntityList;
		}


		/// <summary>
		/// Returns result from Database Cache based upon UserId and EngagementId Fixed Fee entity.
		/// </summary>
		/// <param name="UserId">UserId Identity</param>
		/// <param name="EngagementId">EngagementId</param>
		/// <param name="fixedFeeId">fixedFeeId</param>
		/// <param name="AddMissingItemToList">True will add missing Fixed Fee into the FixedFeeEntityList, false will not.</param>
		/// <returns></returns>
		public FixedFeeEntity GetFixedFeeFromListOrCache(Guid UserId, Guid EngagementId, Guid fixedFeeId, bool AddMissingItemToList = false)
		{
			FixedFeeEntity FixedFeeEntity = this.FindFixedFeeItem(fixedFeeId);

			if (FixedFeeEntity == null)
			{
				// Single entities are cached under the entity key with the fixed fee id appended,
				// the same key the loop below writes.
				FixedFeeEntity = DbCache<FixedFeeEntity>.CacheGet(UserId, EngagementId, string.Format("{0}{1}", CacheKeys.FixedFeeEntity, fixedFeeId));

				if (FixedFeeEntity == null)
				{
					// try to get it from db
					FixedFeeEntityList dbList = GetFixedFees(EngagementId);
					// GetFixedFees returns a new list, and this search runs over that list.
					FixedFeeEntity = dbList.FindFixedFeeItem(fixedFeeId);
					// using library to implement the multi thread to keep the form process quickly
					ParallelOptions oOptions = new ParallelOptions();
					oOptions.MaxDegreeOfParallelism = 2;
					// Caches every item of this list under its own key, at most two at a time, so
					// later lookups can find them in the cache.
					System.Threading.Tasks.Parallel.ForEach(this, oOptions, delegate (FixedFeeEntity oFixedFee)
					{
						oFixedFee.CachePut(UserId, EngagementId, string.Format("{0}{1}", CacheKeys.FixedFeeEntity, oFixedFee.FixedFeeID));
					});
				}
				else
				{
					// An entity found only in the cache is added to this list only when asked for,
					// else it is returned without joining the list.
					if (AddMissingItemToList)
					{
						this.Add(FixedFeeEntity);
					}
				}
			}
			return FixedFeeEntity;
		}


		#endregion // Static Methods

		#endregion // Factory Methods

		#region Criteria

		#endregion // Criteria

		#region Methods

		#region Business Methods

		/// <summary>
		/// Find FixedFee item in the list
		/// </summary>
		/// <param name="id">FixedFee Entity Id</param>
		/// <returns>FixedFeeEntity or null</returns>
		public FixedFeeEntity FindFixedFeeItem(Guid id)
		{
			foreach (FixedFeeEntity item in this)
			{
				// Returns the first match, so with duplicate ids the later items are never found.
				if (item.FixedFeeID.Equals(id)) return item;
			}

			return null;
		}

		/// <summary>
		/// Find FixedFee Milestone List base on FixedFee ID
		/// </summary>
		/// <param name="fixedFeeId">FixedFee ID</param>
		/// <returns>FixedFeeMilestone lIst</returns>
		public FixedFeeMilestoneEntityList FindFixedFeeMilestoneList(Guid fixedFeeId)
		{
			foreach (FixedFeeEntity item in this)
			{
				if (item.FixedFeeID.Equals(fixedFeeId))
				{
					return item.Milestones;
				}
			}

			return null;
		}

		/// <summary>
		/// Find FixedFee Schedule List
		/// </summary>
		/// <param name="fixedFeeId">FixedFee Id</param>
		/// <returns>FixedFeeScheduleEntitList</returns>
		public FixedFeeScheduleEntityList FindFixedFeeScheduleList(Guid fixedFeeId)
		{
			foreach (FixedFeeEntity item in this)
			{
				if (item.FixedFeeID.Equals(fixedFeeId))
				{
					return item.FixedFeeScheldules;
				}
			}

			return null;
		}

		/// <summary>
		/// Find FixedFeeSplitBillOverrideList based on the EngagementFixedFee Id
		/// </summary>
		/// <param name="engagementFixedFeeId">EngagementFixedFee Id</param>
		/// <returns>FixedFeeSplitBillOverrideEntityList</returns>
		public FixedFeeSplitBillOverrideEntityList FindFixedFeeSplitBillOverrideList(Guid engagementFixedFeeId)
		{
			foreach (FixedFeeEntity item in this)
			{
				if (item.FixedFeeID.Equals(engagementFixedFeeId))
				{
					return item.SplitBillOverrides;
				}
			}

			return null;
		}

		/// <summary>
		/// Functionality to add a new item based on the values from the criteria.
		/// </summary>
		/// <param name="customerId">Customer Id.</param>
		/// <param name="engagementId">Engagement Id.</param>
		/// <param name="newEngagementFixedFeeId">New EngagementFixedFee Id.</param>
		/// <returns>FixedFeeEntity</returns>
		public FixedFeeEntity NewItem(Guid customerId, Guid engagementId, Guid newEngagementFixedFeeId)
		{
			// List change events are held off while the child is created and added, so bound views
			// see no change until the item is in place.
			this.RaiseListChangedEvents = false;
			FixedFeeEntity newItem = DataPortal.CreateChild<FixedFeeEntity>(new FixedFeeEntity.CriteriaNewFixedFee(customerId, engagementId, newEngagementFixedFeeId));
			this.Add(newItem);
			this.RaiseListChangedEvents = true;
			return newItem;
		}


		/// <summary>
		/// Removes items from the list based on the list of Guids passed.
		/// </summary>
		/// <param name="lstEntityIds">List of Guids.</param>
		public void RemoveItems(MobileList<Guid> lstEntityIds)
		{
			int count = this.Items.Count;
			// Walks backwards so that RemoveAt does not shift the indexes still to be visited.
			for (int i = count; i > 0; i--)
			{
				// An empty id list removes every item; otherwise only items whose ids are in the
				// list are kept.
				if (lstEntityIds.Count > 0)
				{
					if (!lstEntityIds.Contains(this.Items[i - 1].FixedFeeID))
					{
						this.RemoveAt(i - 1);
					}
				}
				else
				{
					this.RemoveAt(i - 1);
				}
			}
		}


		#endregion // Business Methods

		#region Data Access

		/// <summary>
		/// Function to get FixedFee List.
		/// </summary>
		/// <param name="criteria">The engagement id of the Fixed Fee list</param>
		protected void DataPortal_Fetch(SingleCriteria<FixedFeeEntityList, System.Guid> criteria)
		{
			SqlDatabase oDB = CPUtilities.CreateDatabase();
			using (DbCommand command = CPUtilities.GetStoredProcCommand(oDB, "dbo.daFixedFeeEdit_GetPK"))
			{ 
				oDB.AddInParameter(command, "@EngagementID", DbType.Guid, criteria.Value);
				using (CPSafeDataReader dr = new CPSafeDataReader(oDB.ExecuteReader(command)))
				{
					// Events stay off during the load and are turned back on after the child
					// result sets.
					RaiseListChangedEvents = false;
					// Load the Fixed Fee Entity
					while (dr.Read())
					{
						Add(FixedFeeEntity.GetItem(dr));
                    }

					// Load the FixedFeeSchedule Entities
					dr.NextResult();
					FixedFeeEntity fixedFee = null;
					Guid parentFixedFeeId = Guid.Empty;
					while (dr.Read())
					{
						// Rows are expected to be grouped by parent, so the parent is looked up
						// only when the id changes; a parent id that is not in the list leaves
						// fixedFee null.
						if (!parentFixedFeeId.Equals(dr.GetGuid("ParentFixedFeeID")))
						{
							parentFixedFeeId = dr.GetGuid("ParentFixedFeeID");
							fixedFee = this.FindFixedFeeItem(parentFixedFeeId);
							if (fixedFee.FixedFeeScheldules == null)
							{
								fixedFee.FixedFeeScheldules = FixedFeeScheduleEntityList.NewList();
							}
						}
						fixedFee.FixedFeeScheldules.RaiseListChangedEvents = false;
						fixedFee.FixedFeeScheldules.Add(FixedFeeScheduleEntity.GetItem(dr));
						fixedFee.FixedFeeScheldules.RaiseListChangedEvents = true;
                    }

					// Load the FixedFeeMilestone Entities
					dr.NextResult();
					while (dr.Read())
					{
						// parentFixedFeeId carries over from the schedule rows, so a milestone
						// group whose parent matches the last schedule parent reuses that fixedFee
						// without a new lookup.
						if (!parentFixedFeeId.Equals(dr.GetGuid("FixedFeeID")))
						{
							parentFixedFeeId = dr.GetGuid("FixedFeeID");
							fixedFee = this.FindFixedFeeItem(parentFixedFeeId);
							if (fixedFee.Milestones == null)
							{
								fixedFee.Milestones = FixedFeeMilestoneEntityList.NewList();
							}
						}
						fixedFee.Milestones.RaiseListChangedEvents = false;
						fixedFee.Milestones.Add(MilestoneEntity.GetItem(dr));
						fixedFee.Milestones.RaiseListChangedEvents = true;
						RaiseListChangedEvents = true;
					}

					// Load the FixedFeeScheduleMilestone Entities
					dr.NextResult();
					FixedFeeScheduleEntity schedule = null;
					while (dr.Read())
					{
						// Searches the schedules of every fixed fee for the one whose id matches
						// the row's FixedFeeID column; schedule is not reset between rows.
						foreach (FixedFeeEntity item in this)
						{
							schedule = item.FixedFeeScheldules.FindFixedFeeScheduleItem(dr.GetGuid("FixedFeeID"));
							if (schedule != null) { break; }
						}

						if (schedule.ScheduleMilestones == null)
						{
							schedule.ScheduleMilestones = FixedFeeMilestoneEntityList.NewList();
						}
						schedule.ScheduleMilestones.RaiseListChangedEvents = false;
						schedule.ScheduleMilestones.Add(MilestoneEntity.GetItem(dr));
						schedule.ScheduleMilestones.RaiseListChangedEvents = true;
					}
					RaiseListChangedEvents = true;

                    // Load the SplitBillOverride Entities
                    dr.NextResult();
                    while (dr.Read())
                    {
                        // Split-bill override rows are grouped by the EngagementFixedFeeId column,
                        // which holds the parent fixed fee id here.
                        if (!parentFixedFeeId.Equals(dr.GetGuid("EngagementFixedFeeId")))
                        {
                            parentFixedFeeId = dr.GetGuid("EngagementFixedFeeId");
                            fixedFee = this.FindFixedFeeItem(parentFixedFeeId);
                            if (fixedFee.SplitBillOverrides == null)
                            {
                               fixedFee.SplitBillOverrides = FixedFeeSplitBillOverrideEntityList.NewList();
                            }
                        }
                        fixedFee.SplitBillOverrides.RaiseListChangedEvents = false;
                        fixedFee.SplitBillOverrides.Add(FixedFeeSplitBillOverrideEntity.GetItem(dr));
                        fixedFee.SplitBillOverrides.RaiseListChangedEvents = true;
					RaiseListChangedEvents = true;
                    }

					// Load the SplitBillOverride Entities for FixedFeeScheduleMilestone
					dr.NextResult();
					schedule = null;
					while (dr.Read())
					{
						foreach (FixedFeeEntity item in this)
						{
							// In this result set EngagementFixedFeeId holds a schedule id, not a
							// fixed fee id.
							schedule = item.FixedFeeScheldules.FindFixedFeeScheduleItem(dr.GetGuid("EngagementFixedFeeId"));
							if (schedule != null) { break; }
						}

						if (schedule.ScheduleSplitBillOverrides == null)
						{
							schedule.ScheduleSplitBillOverrides = FixedFeeSplitBillOverrideEntityList.NewList();
						}
						schedule.ScheduleSplitBillOverrides.RaiseListChangedEvents = false;
						schedule.ScheduleSplitBillOverrides.Add(FixedFeeSplitBillOverrideEntity.GetItem(dr));
						schedule.ScheduleSplitBillOverrides.RaiseListChangedEvents = true;
					}

                    RaiseListChangedEvents = true;
                }
			}        
		}


		/// <summary>
		/// Updates the child items.
		/// </summary>
		protected override void DataPortal_Update()
		{
			// Saving the list only saves its children; CSLA's Child_Update is expected to insert,
			// update or delete each child by its state.
			this.Child_Update();
		}

		#endregion // Data Access

		#endregion // Methods
	}
}
