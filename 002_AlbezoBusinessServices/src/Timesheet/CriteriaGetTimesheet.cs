/*
 * Carries the inputs for fetching a timesheet: a resource, a start and end date, a time id, and a
 * flag that the loaded lists use to skip rule checks. TimesheetEntity.GetTimesheet builds one with
 * the five-argument constructor, and DataPortal.Fetch hands it to DataPortal_Fetch, which sends
 * the first four values to the stored procedure as parameters.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;

namespace Albezo.BusinessServices.Timesheet
{
    public partial class TimesheetEntity : CPBusinessBase<TimesheetEntity>, IMetadata
    {
        /// <summary>
        /// Serializable so the data portal can carry the criteria between client and server.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetTimesheet : CPCriteriaBase<CriteriaGetTimesheet>
        {

            /// <summary>
            /// Each setter below uses LoadProperty, so assigning a value does not run rules or mark
            /// the criteria as changed.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<DateTime> startDateProperty = RegisterProperty<DateTime>(c => c.StartDate);

            internal DateTime StartDate
            {
                get { return ReadProperty(startDateProperty); }
                set { LoadProperty(startDateProperty, value); }
            }

            public static readonly PropertyInfo<DateTime> endDateProperty = RegisterProperty<DateTime>(c => c.EndDate);

            internal DateTime EndDate
            {
                get { return ReadProperty(endDateProperty); }
                set { LoadProperty(endDateProperty, value); }
            }

            public static readonly PropertyInfo<Guid> TimeIDProperty = RegisterProperty<Guid>(c => c.TimeID);

            internal Guid TimeID
            {
                get { return ReadProperty(TimeIDProperty); }
                set { LoadProperty(TimeIDProperty, value); }
            }

            public static readonly PropertyInfo<bool> SuppressRuleCheckProperty = RegisterProperty<bool>(c => c.SuppressRuleCheck);

            internal bool SuppressRuleCheck
            {
                get { return ReadProperty(SuppressRuleCheckProperty); }
                set { LoadProperty(SuppressRuleCheckProperty, value); }
            }


            internal CriteriaGetTimesheet() { }
            /// <summary>
            /// suppressRuleCheck defaults to false. All values are stored unchanged, and nothing
            /// checks that EndDate falls after StartDate.
            /// </summary>
            internal CriteriaGetTimesheet(Guid resourceid, DateTime startdate, DateTime enddate, Guid timeid, bool suppressRuleCheck = false)
            {
                ResourceId = resourceid;
                StartDate = startdate;
                EndDate = enddate;
                TimeID = timeid;
                SuppressRuleCheck = suppressRuleCheck;
            }
        }

    }

}
