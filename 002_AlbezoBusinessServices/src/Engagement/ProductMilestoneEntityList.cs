/*
 * Holds the milestone children of a ProductEntity as an editable CSLA child list. The list is
 * either created empty or filled from a data reader through the data portal, and supports lookup
 * by milestone id and creation of new items tied to the parent's EngagementProductId.
 */
using System;
using System.Security.Permissions;
using Csla;
using Csla.Data;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Engagement
{
    [Serializable()]
    public class ProductMilestoneEntityList : CPBusinessListBase<ProductMilestoneEntityList, MilestoneEntity>
    {
        #region Business Methods

        public MilestoneEntity NewItem()
        {
            // Parent is cast to ProductEntity, so the list must already belong to a ProductEntity
            // when NewItem is called.
            MilestoneEntity item = MilestoneEntity.NewChild(new MilestoneEntity.CriteriaCreateByXML("ProductEntity", ((ProductEntity)Parent).EngagementProductId));
            this.Add(item);
            return item;
        }

        #endregion

        #region Factory Methods

        internal static ProductMilestoneEntityList NewList()
        {
            return new ProductMilestoneEntityList();
        }

        internal static ProductMilestoneEntityList GetList(CPSafeDataReader reader)
        {
            // FetchChild routes to Child_Fetch with this same reader.
            return DataPortal.FetchChild<ProductMilestoneEntityList>(reader);
        }

        public MilestoneEntity FindMilestone(Guid id)
        {
            // Linear scan that returns the first item with a matching MilestoneID, or null when
            // none matches.
            foreach (var item in this)
                if (item.MilestoneID.Equals(id)) return item;

            return null;
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed events are turned off while rows are added, so bound consumers get no
            // per-item notifications during the load. They are turned back on afterwards.
            this.RaiseListChangedEvents = false;

            while (reader.Read())
                this.Add(MilestoneEntity.GetItem(reader));

            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
}
