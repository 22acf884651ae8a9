/*
 * Keeps the list of entities an engagement is available to, as a child list whose items are either
 * made new or loaded from a data reader. Both `NewItem` overloads create a child, add it to this
 * list and return it. The internal factories go through the data portal to the matching
 * `Child_Fetch` overload. `FindItemByResourceId` searches the loaded items.
 */
using System;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;

namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// The list of entities an engagement is available to.
    /// </summary>
    [Serializable()]
    public class EngagementAvailableToEntityList : CPBusinessListBase<EngagementAvailableToEntityList, EngagementAvailableToEntity>
    {
        #region Factory Methods
        /// <summary>
        /// Create a new item in the for the parent.
        /// </summary>
        /// <returns>The new.</returns>
        public EngagementAvailableToEntity NewItem()
        {
            // `Parent` must be an `EngagementEntity`: any other parent type throws
            // InvalidCastException, and a null parent throws NullReferenceException when
            // `EngagementId` is read.
            EngagementAvailableToEntity cdte = EngagementAvailableToEntity.NewChild(((EngagementEntity)Parent).EngagementId);
            Add(cdte);
            return cdte;
        }

        public EngagementAvailableToEntity NewItem(Guid customerId, Guid engagementId, bool bEdit)
        {
            // The criteria object carries customer id, engagement id and the edit flag into child
            // creation on the data portal. The item is added before it is returned, so the caller
            // edits an item that is already in the list.
            EngagementAvailableToEntity cdte = DataPortal.CreateChild<EngagementAvailableToEntity>(new EngagementAvailableToEntity.CriteriaGetResource(customerId, engagementId, bEdit));
            Add(cdte);
            return cdte;
        }


        internal static EngagementAvailableToEntityList NewList()
        {
            return new EngagementAvailableToEntityList();
        }

        internal static EngagementAvailableToEntityList GetList(CPSafeDataReader reader)
        {
            // The data portal picks the `Child_Fetch` overload whose parameters match the
            // arguments passed here.
            return DataPortal.FetchChild<EngagementAvailableToEntityList>(reader);
        }

        internal static EngagementAvailableToEntityList GetEngagementAvailableToEntityList(CPSafeDataReader reader, Guid engagementId, bool bEdit)
        {
            return DataPortal.FetchChild<EngagementAvailableToEntityList>(reader, engagementId, bEdit);
        }

        #endregion

        #region Supporting Methods

        public EngagementAvailableToEntity FindItemByResourceId(Guid id)
        {
            // This is a linear scan where the first match wins, so duplicate resource ids return
            // the earliest item, and no match returns null.
            foreach (EngagementAvailableToEntity item in this)
            {
                if (item.Resource.Id.Equals(id))
                    return item;
            }
            return null;
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Fills the list from the reader.
        /// </summary>
        /// <param name="reader">The reader containing the list data.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed events are switched off during the bulk load so that each added row
            // doesn't raise its own notification. They are switched back on after the reader is
            // exhausted.
            RaiseListChangedEvents = false;
            while (reader.Read())
                Add(EngagementAvailableToEntity.GetItem(reader));
            RaiseListChangedEvents = true;
        }
        protected void Child_Fetch(CPSafeDataReader reader, Guid engagementId, bool bEdit)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
                Add(EngagementAvailableToEntity.GetItem(reader, engagementId, bEdit));
            RaiseListChangedEvents = true;

        }
        #endregion
    }
}
