/*
 * Holds the request-time children of a timesheet and builds them in two ways: NewItem creates a
 * blank child through the data portal, passing the parent as criteria, and appends it; GetList
 * hands a data reader to the data portal, which calls Child_Fetch to turn each remaining row into
 * an item.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Logging;
using Albezo.BusinessServices.Timesheet;

namespace Albezo.BusinessServices.Timesheet
{
    [Serializable()]
    public class RequestTimeEntityList : CPBusinessListBase<RequestTimeEntityList, RequestTimeEntity>
    {
        public RequestTimeEntity NewItem()
        {
            // Parent must be a TimesheetEntity, or the cast throws.
            RequestTimeEntity item = DataPortal.CreateChild<RequestTimeEntity>(new SingleCriteria<RequestTimeEntity, TimesheetEntity>((TimesheetEntity)Parent));
            Add(item);
            return item;
        }

        internal static RequestTimeEntityList NewList()
        {
            return new RequestTimeEntityList();
        }

        internal static RequestTimeEntityList GetList(CPSafeDataReader reader)
        {
            return GetList(reader, false);
        }

        internal static RequestTimeEntityList GetList(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            return DataPortal.FetchChild<RequestTimeEntityList>(reader, suppressRuleCheck);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Passing false means rule checks run on each fetched item.
            Child_Fetch(reader, false);
        }

        protected void Child_Fetch(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            // Change notifications stay off during the bulk load, so listeners get no event per
            // row.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(RequestTimeEntity.GetItem(reader, suppressRuleCheck));
            }
            RaiseListChangedEvents = true;
        }

        public RequestTimeEntityList()
        {
        }
    }
}
