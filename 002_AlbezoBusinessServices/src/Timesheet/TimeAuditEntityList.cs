using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.ComponentModel.DataAnnotations;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// Entity List
    /// </summary>
    [Serializable()]
    public class TimeAuditEntityList : CPBusinessListBase<TimeAuditEntityList, TimeAuditEntity>
    {
         /// <summary>
         /// Public constructor
         /// </summary>
         public TimeAuditEntityList()
         {

         }

        /// <summary>
        /// Create new child entity in list
        /// </summary>
        public TimeAuditEntity NewItem()
        {
            // The parent must implement ITime; its ParentId becomes the new record's TimeId, and a
            // null or other parent throws on the cast.
            TimeAuditEntity newTimeAuditEntity = Csla.DataPortal.CreateChild<TimeAuditEntity>(new Csla.SingleCriteria<TimeAuditEntity, ITime>((ITime)this.Parent));
            // Only records added to the list are inserted when the parent saves.
            this.Add(newTimeAuditEntity);
            return newTimeAuditEntity;
        }

        /// <summary>
        /// Create New List
        /// </summary>
        internal static TimeAuditEntityList NewList()
        {
            return new TimeAuditEntityList();

        }

        /// <summary>
        /// Fill TimeAuditEntityList Collection
        /// </summary>
        internal static TimeAuditEntityList GetList(CPSafeDataReader reader)
        {
            // Goes through the data portal so loaded items are marked as existing and are not
            // inserted again on save.
            return Csla.DataPortal.FetchChild<TimeAuditEntityList>(reader);
        }


        /// <summary>
        ///implementation of fetch operation 
        ///creates new entity Collection
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Suppresses change notifications during bulk load; an empty reader yields an empty
            // list.
            RaiseListChangedEvents = false;
            while (reader.Read())
                Add(TimeAuditEntity.GetItem(reader));
            // Notifications resume without a reset event, so bound views must re-read the list
            // after a fetch.
            RaiseListChangedEvents = true;
        }
    }
}
