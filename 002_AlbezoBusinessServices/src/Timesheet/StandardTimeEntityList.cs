/*
 * Keeps the standard-time entries of a timesheet as a CSLA child list: GetList has the data portal
 * run Child_Fetch, which turns every remaining reader row into an item, and NewItem appends a new
 * item tied to the parent timesheet.
 */
#region Using
using System;
using System.Data.SqlClient;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Logging;
#endregion // Using

namespace Albezo.BusinessServices.Timesheet
{
    [Serializable()]
    public class StandardTimeEntityList : CPBusinessListBase<StandardTimeEntityList, StandardTimeEntity>
    {
        #region Factory Methods
        public StandardTimeEntity NewItem()
        {
            // Parent is cast to TimesheetEntity and handed to the new item as its create criteria;
            // a parent of any other type makes the cast throw.
            var item = DataPortal.CreateChild<StandardTimeEntity>(new SingleCriteria<StandardTimeEntity, TimesheetEntity>((TimesheetEntity)Parent));

            Add(item);

            return item;
        }

        internal static StandardTimeEntityList NewList()
        {
            return new StandardTimeEntityList();
        }

        internal static StandardTimeEntityList GetList(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            return DataPortal.FetchChild<StandardTimeEntityList>(reader, suppressRuleCheck);
        }

        protected void Child_Fetch(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            // Notifications stay off while rows load so each Add raises no ListChanged event, and
            // are turned back on after the reader is exhausted.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(StandardTimeEntity.GetItem(reader, suppressRuleCheck));
            }

            RaiseListChangedEvents = true;
        }
        #endregion // Factory Methods    
    }
}
