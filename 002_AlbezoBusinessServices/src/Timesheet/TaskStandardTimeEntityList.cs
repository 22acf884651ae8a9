/*
 * Keeps the task standard-time records of a timesheet as a CSLA child list: GetList has the data
 * portal run Child_Fetch, which adds one TaskStandardTimeEntity per remaining reader row, and
 * NewItem appends a new item created with the parent timesheet as criteria.
 */
using System;
using System.Security.Permissions;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla.Data;
using Albezo.CommonServices.Logging;


namespace Albezo.BusinessServices.Timesheet
{
    [Serializable()]
    public class TaskStandardTimeEntityList : CPBusinessListBase<TaskStandardTimeEntityList, TaskStandardTimeEntity>
    {
        #region Factory Methods
        public TaskStandardTimeEntity NewItem()
        {
            // A parent that is not a TimesheetEntity makes this cast throw.
            var item = DataPortal.CreateChild<TaskStandardTimeEntity>(new SingleCriteria<TaskStandardTimeEntity, TimesheetEntity>((TimesheetEntity)Parent));

            Add(item);

            return item;
        }

        internal static TaskStandardTimeEntityList NewList()
        {
            return new TaskStandardTimeEntityList();
        }

        internal static TaskStandardTimeEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<TaskStandardTimeEntityList>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // ListChanged events are off during the load and restored once Read returns false.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(TaskStandardTimeEntity.GetItem(reader));
            }

            RaiseListChangedEvents = true;
        }
        #endregion // Factory Methods    
    }
}
