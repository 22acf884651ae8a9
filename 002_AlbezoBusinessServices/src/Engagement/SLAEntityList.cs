/*
 * Holds the editable SLA children of an engagement. NewItem creates a child from the parent
 * engagement and appends it, and GetList loads rows through the child data portal into
 * Child_Fetch. FindItem and RemoveItems match children by their EngagementSLA value.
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
    #region SLA Business List

    /// <summary>
    /// SLA collection.
    /// </summary>
    [Serializable]
	public class SLAEntityList : CPBusinessListBase<SLAEntityList, SLAEntity>
    {
        #region Factory Methods

        public SLAEntity NewItem()
        {
            SLAEntity item = SLAEntity.NewSLAEntity((EngagementEntity)this.Parent);
            this.Add(item);
            return item;
        }

        internal static SLAEntityList NewList()
        {
            return new SLAEntityList();
        }

        internal static SLAEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<SLAEntityList>(reader);
        }

        public SLAEntity FindItem(Guid EngagementSLAID)
        {
            foreach (SLAEntity item in this)
            {
                // Compares the EngagementSLA property with the given id and returns the first
                // match in list order, or null if none matches.
                if (item.EngagementSLA.Equals(EngagementSLAID))
                    return item;
            }

            return null;
        }

		public void RemoveItems(MobileList<Guid> lstEntityIds)
		{
			// Goes from the last index down to 0 so removals don't skip items. Items whose
			// EngagementSLA is not in lstEntityIds are removed, and an empty lstEntityIds empties
			// the list.
			for (var i = base.Items.Count; i > 0; i--)
			{
				if (lstEntityIds.Count > 0)
				{
					if (!lstEntityIds.Contains(base.Items[i - 1].EngagementSLA))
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
                this.Add(SLAEntity.GetItem(reader));
            }

            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
    #endregion // SLA Business List
}
