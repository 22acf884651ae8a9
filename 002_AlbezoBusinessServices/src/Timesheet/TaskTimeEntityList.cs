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
    public class TaskTimeEntityList : CPBusinessListBase<TaskTimeEntityList, TaskTimeEntity>
    {
         /// <summary>
         /// Public constructor
         /// </summary>
         public TaskTimeEntityList()
         {

         }

        /// <summary>
        /// Create new child entity in list
        /// </summary>
        public TaskTimeEntity NewItem()
        {
            // The parent must be a TimesheetEntity; the cast throws if the list has no parent or a
            // different one, so only call this once the list is attached.
            TaskTimeEntity newTaskTimeEntity = Csla.DataPortal.CreateChild<TaskTimeEntity>(new Csla.SingleCriteria<TaskTimeEntity, TimesheetEntity>((TimesheetEntity)this.Parent));
            // Adding to the list is what makes the new child part of the parent's save; a child
            // created but not added is never inserted.
            this.Add(newTaskTimeEntity);
            return newTaskTimeEntity;
        }

        /// <summary>
        /// Create New List
        /// </summary>
        internal static TaskTimeEntityList NewList()
        {
            return new TaskTimeEntityList();

        }

        /// <summary>
        /// Fill TaskTimeEntityList Collection
        /// </summary>
        internal static TaskTimeEntityList GetList(CPSafeDataReader reader)
        {
            // Runs Child_Fetch through the data portal so the list and each item are marked as
            // existing children, not new ones.
            return Csla.DataPortal.FetchChild<TaskTimeEntityList>(reader);
        }


        /// <summary>
        ///implementation of fetch operation 
        ///creates new entity Collection
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Events are suppressed while rows load so bound views do not refresh per row; an
            // empty reader leaves an empty list.
            RaiseListChangedEvents = false;
            while (reader.Read())
                Add(TaskTimeEntity.GetItem(reader));
            // Re-enabling here without a reset leaves listeners to re-read the list themselves
            // after a fetch.
            RaiseListChangedEvents = true;
        }
    }
}
