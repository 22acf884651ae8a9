/*
 * Holds the editable projected-resource children of an engagement. NewItem creates a child tied to
 * the parent engagement and adds it, and GetList fills the list through the child data portal into
 * Child_Fetch. FindItem and RemoveItems look up or prune children by ProjectedResourceID.
 */
using System;
using System.Collections.Generic;
using Csla;
using Csla.Core;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Engagement
{
    #region ProjectedResource Business List

    /// <summary>
    /// ProjectedResource collection.
    /// </summary>
    [Serializable]
	public class ProjectedResourceEntityList : CPBusinessListBase<ProjectedResourceEntityList, ProjectedResourceEntity>
    {
        #region Factory Methods

		public ProjectedResourceEntity NewItem()
        {
			// The list's Parent must be an EngagementEntity; any other parent type makes this cast
			// throw.
			ProjectedResourceEntity item = ProjectedResourceEntity.NewProjectedResourceEntity((EngagementEntity)this.Parent);
            this.Add(item);
            return item;
        }

        internal static ProjectedResourceEntityList NewList()
        {
            return new ProjectedResourceEntityList();
        }

        internal static ProjectedResourceEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectedResourceEntityList>(reader);
        }

        public ProjectedResourceEntity FindItem(Guid ProjectedResourceID)
        {
			foreach (ProjectedResourceEntity item in this)
            {
				if (item.ProjectedResourceID.Equals(ProjectedResourceID))
                    return item;
            }

            return null;
        }

		public void RemoveItems(MobileList<Guid> lstEntityIds)
		{
			// Walks from the end so that RemoveAt never shifts items not yet checked. Only ids in
			// lstEntityIds are kept. For example, with items A, B, C and the list {B}, C is
			// removed, B is kept and A is removed. An empty lstEntityIds removes every item.
			for (var i = base.Items.Count; i > 0; i--)
			{
				if (lstEntityIds.Count > 0)
				{
					if (!lstEntityIds.Contains(base.Items[i - 1].ProjectedResourceID))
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

        #endregion

        #region Child Data Access

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.RaiseListChangedEvents = false;

            while (reader.Read())
            {
				this.Add(ProjectedResourceEntity.GetItem(reader));
            }

            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
    #endregion // ProjectedResource Business List
}
