using System;
using Csla;
using Albezo.CommonServices.BO;

using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Xml.Serialization;


namespace Albezo.BusinessServices.Contact
{
    /// <summary>
    /// This is the contact's availability list. It is a child of ContactEntity and is saved by the
    /// parent's update, which calls each item's Insert, Update or DeleteSelf.
    /// </summary>
    [Serializable]
        public class ContactAvailableToEntityList : CPBusinessListBase<ContactAvailableToEntityList, ContactAvailableToEntity>
        {
           #region "Construction"
            
            /// <summary>
            /// Standard constructor
            /// </summary>
            public ContactAvailableToEntityList()
            {
                                /*
                    Called when a new collection is wanted, and added to the list
                */
                MarkAsChild();
                
            }
            
            /// <summary>
            /// Adds a new item to the collection
            /// </summary>
            /// <returns></returns>
            public ContactAvailableToEntity NewContactAvailableToItem()
            {
                // Parent is cast to ContactEntity. The list must already be attached to a contact,
                // or this throws before an item is created.
                ContactAvailableToEntity newItem = DataPortal.CreateChild<ContactAvailableToEntity>(new SingleCriteria<ContactAvailableToEntity, ContactEntity>((ContactEntity)Parent)); 
                // Adding through Add runs the list's insert logic, so the item is in the list as new
                // and is inserted on the next save.
                Add(newItem);
                
                return newItem;
            }
            
            
            /// <summary>
            /// Initializes a new instance of this object.
            /// </summary>
            internal static ContactAvailableToEntityList NewList()
            {
                /*
                    Makes it possible to call the default constructor(need it for the fetch)
                */

                return new ContactAvailableToEntityList();
            }
            #endregion


            /// <summary>
            /// This is a linear scan that returns the first match. Duplicates beyond the first are
            /// not returned, and it returns null when there is no match.
            /// </summary>
            public ContactAvailableToEntity FindItemByResourceId(Guid id)
            {
                foreach (ContactAvailableToEntity item in this)
                {
                    // The comparison is on the Guid inside the identity field, not on the field
                    // object.
                    if (item.ResourceId.Id.Equals(id))
                        return item;
                }
                return null;
            }
            
            #region "Factory Methods"

            /// <summary>
            /// The caller owns the reader and its lifetime. Rows are consumed from its current
            /// position to the end.
            /// </summary>
            internal static ContactAvailableToEntityList GetContactAvailableToEntityList(CPSafeDataReader reader, Guid customerId, Guid contactId)
            {
                return DataPortal.FetchChild<ContactAvailableToEntityList>(new object[] {reader, customerId, contactId});
                
            }

            #endregion
            #region "Data Access Methods (internal)"
    
            /// <summary>
            /// populates collection based on SQL query
            /// </summary>
            /// <param name="reader">Data reader</param>
            protected void Child_Fetch(CPSafeDataReader reader, Guid customerId, Guid contactId)
            {

                /*
                   Prepare for population from database
                 */
                base.RaiseListChangedEvents = false;


                // An empty result gives an empty list, not null.
                while (reader.Read())
                {
                    Add(ContactAvailableToEntity.GetItem(reader, customerId, contactId));
                }

                // This is not in a finally block, so an exception while reading leaves change
                // events switched off.
                base.RaiseListChangedEvents = true;
            }
    
            #endregion
        }
}
