/*
 * Lists resources, each with the first day of a week and a Readonly flag, inside an entity whose
 * list is created in a constructor and never replaced.
 */
#region Albezo 

using System;
using System.Collections.Generic;

#endregion

namespace Albezo.BusinessServices.WebEntities.TimeApproval
{
    public class TimeApprovalResourceWeekDTO
    {
        public Guid ResourceId { get; set; }

        public string ResourceName { get; set; }

        public DateTime TimeFirstDayOfWeek { get; set; }

        public bool Readonly { get; set; }
    }

    public class TimeApprovalResourceWeekEntity
    {
        public TimeApprovalResourceWeekEntity()
        {
            TimeApprovalResourceWeek = new List<TimeApprovalResourceWeekDTO>();
        }

        /// <summary>
        /// Copies items into its own list; a null items throws ArgumentNullException.
        /// </summary>
        public TimeApprovalResourceWeekEntity(IEnumerable<TimeApprovalResourceWeekDTO> items)
        {
            TimeApprovalResourceWeek = new List<TimeApprovalResourceWeekDTO>(items);
        }

        public IList<TimeApprovalResourceWeekDTO> TimeApprovalResourceWeek { get; private set; }
    }
}
