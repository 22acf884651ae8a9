/*
 * Holds the split-bill overrides of one project as a CSLA child list. The list starts empty
 * through NewList or is loaded from a reader through GetList, whose Child_Fetch reads every row.
 * NewItem adds an override using ids taken from the parent ProjectEntity. FindItem looks up an
 * item by split engagement, and RemoveItems trims the list to a given set of split engagements.
 */
using System;
using System.Linq;
using Microsoft.Practices.EnterpriseLibrary.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Represents a collection of ProjectSplitBillOverrideEntity business objects.
    /// Based on table pcProjectSplitBillOverrides.
    /// </summary>
    [Serializable()]
    public class ProjectSplitBillOverrideEntityList : CPBusinessListBase<ProjectSplitBillOverrideEntityList, ProjectSplitBillOverrideEntity>
    {
        #region Create/Retrieve
        public ProjectSplitBillOverrideEntity NewItem(Guid splitEngagementId)
        {
            // The parent must be a ProjectEntity: any other parent type throws
            // InvalidCastException, and a list with no parent throws NullReferenceException here.
            Guid projectId = ((ProjectEntity)this.Parent).ProjectId;
            Guid mainEngagementId = ((ProjectEntity)this.Parent).EngagementId.Id;
            // CreateChild runs the entity's Child_Create with these ids, so the new item has
            // already had its rules checked when it is added.
            var item = DataPortal.CreateChild<ProjectSplitBillOverrideEntity>(new ProjectSplitBillOverrideEntity.NewSplitBillProject(projectId, mainEngagementId, splitEngagementId));
            Add(item);
            return item;
        }

        internal static ProjectSplitBillOverrideEntityList NewList()
        {
            return new ProjectSplitBillOverrideEntityList();
        }
        internal static ProjectSplitBillOverrideEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectSplitBillOverrideEntityList>(reader);
        }

        #endregion

        #region IHasGetItem Members
        public ProjectSplitBillOverrideEntity FindItem(Guid SplitEngagementId)
        {
            // A linear scan that returns the first match, so when split engagement ids are
            // duplicated the later items are never found; null means no match.
            foreach (ProjectSplitBillOverrideEntity item in this)
            {
                if (item.SplitEngagementId.Equals(SplitEngagementId))
                {
                    return item;
                }
            }

            return null;
        }
        #endregion

        #region Remove

        /// <summary>
        /// Remove the items that is not in the list
        /// </summary>
        /// <param name="lstEntityIds"></param>
        public void RemoveItems(Csla.Core.MobileList<Guid> lstEntityIds)
        {
            // remove in reverse so we don't mess up the numbering after each change
            for (int i = this.Items.Count; i > 0; i--)
            {
                // An empty id list removes every item; otherwise only items whose split engagement
                // is absent from the list are removed. Example: items for engagements A, B and C
                // with the list {B} removes C, then A, leaving B.
                if (lstEntityIds.Count > 0)
                {
                    if (!lstEntityIds.Contains(this.Items[i - 1].SplitEngagementId))
                        this.RemoveAt(i - 1);
                }
                else
                    this.RemoveAt(i - 1);
            }
        }

        #endregion

        #region Optimized Child Operations
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // ListChanged notifications are paused so bound controls are not refreshed once per
            // row, and they are turned back on after the last row.
            this.RaiseListChangedEvents = false;
            // load all child items
            while (reader.Read())
                this.Add(ProjectSplitBillOverrideEntity.GetItem(reader));
            this.RaiseListChangedEvents = true;


        }
        #endregion
    }
}
