/*
 * Keeps the milestone children of a fixed-fee parent as a CSLA child list. New milestones are
 * created through the data portal and tied to the parent's FixedFeeID, saved ones are loaded row
 * by row from a data reader, and single milestones can be looked up by ID.
 */
using System;
using Albezo.CommonServices.BO.Data;
using Csla;

namespace Albezo.BusinessServices.Engagement
{
    [Serializable()]
    public class FixedFeeMilestoneEntityList : Albezo.CommonServices.BO.CPBusinessListBase<FixedFeeMilestoneEntityList, MilestoneEntity>
    {
        public MilestoneEntity NewItem()
        {
            // The parent is matched by simple type name, and any other parent is cast to
            // FixedFeeScheduleEntity, so an unrelated parent type makes this cast throw.
            Guid fixedFeeID = this.Parent.GetType().Name == "FixedFeeEntity"
                ? ((FixedFeeEntity)this.Parent).FixedFeeID
                : ((FixedFeeScheduleEntity)this.Parent).FixedFeeID;
            var criteria = new MilestoneEntity.CriteriaCreateByXML("FixedFeeSchedule", fixedFeeID);
            var milestoneEntity = DataPortal.CreateChild<MilestoneEntity>(criteria);
            Add(milestoneEntity);
            return milestoneEntity;
        }

        internal static FixedFeeMilestoneEntityList NewList()
        {
            return new FixedFeeMilestoneEntityList();
        }

        internal static FixedFeeMilestoneEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FixedFeeMilestoneEntityList>(reader);
        }

        public MilestoneEntity FindMilestone(Guid id)
        {
            foreach (var milestoneEntity in this)
            {
                // This is a linear scan that returns the first match, or null if no milestone has
                // the ID.
                if (milestoneEntity.MilestoneID.Equals(id))
                {
                    return milestoneEntity;
                }
            }
            return null;
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Change events stay off while rows are added, so bound consumers aren't notified once
            // per row.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(MilestoneEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }
    }
}
