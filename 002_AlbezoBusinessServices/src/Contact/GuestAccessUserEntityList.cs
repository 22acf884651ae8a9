/*
 * Holds a contact's guest-access users as a child list of GuestAccessUserEntity items. Items are
 * added in two ways. NewGuestAccessUserItem creates an item from the parent contact, and
 * Child_Fetch adds one item for each remaining reader row.
 */
using System;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

using Csla;
using Csla.Core;

namespace Albezo.BusinessServices.Contact {
    [Serializable()]
    public class GuestAccessUserEntityList : CPBusinessListBase<GuestAccessUserEntityList, GuestAccessUserEntity> {

        #region Business Methods

        public GuestAccessUserEntityList() {
            MarkAsChild();
        }

        public GuestAccessUserEntity NewGuestAccessUserItem() {
            // The parent is cast to ContactEntity, and the item's Child_Create copies CustomerId
            // and ContactId from it. The list therefore needs a ContactEntity parent.
            GuestAccessUserEntity newItem = DataPortal.CreateChild<GuestAccessUserEntity>(new SingleCriteria<GuestAccessUserEntity, ContactEntity>(Parent as ContactEntity));
            Add(newItem);
            return newItem;
        }

        #endregion Business Methods

        #region Factory Methods

        internal static GuestAccessUserEntityList NewList() {
            return new GuestAccessUserEntityList();
        }

        /// <summary>
        /// A linear scan that returns the first item whose ResourceId.Id matches, or null when none
        /// does.
        /// </summary>
        public GuestAccessUserEntity FindItemByResourceId(System.Guid id) {
            foreach (var item in this) {
                if (item.ResourceId.Id.Equals(id)) {
                    return item;
                }
            }
            return null;
        }

        internal static GuestAccessUserEntityList GetGuestAccessUserEntityList(CPSafeDataReader reader) {
            return DataPortal.FetchChild<GuestAccessUserEntityList>(reader);
        }

        #endregion Factory Methods

        /// <summary>
        /// Creates a new BO from the database.
        /// </summary>    
        protected void Child_Fetch(CPSafeDataReader reader) {
            // List-changed events are turned off during the bulk load, so listeners see no event
            // for each added item.
            RaiseListChangedEvents = false;
            while (reader.Read()) {
                Add(GuestAccessUserEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }
    }
}
