#region Albezo 

using System.Collections.Generic;
using System;
using Albezo.CommonServices.BO.DataTypes;

#endregion

namespace Albezo.BusinessServices.WebEntities.TimesheetTasks
{
    /// <summary>
    /// Stores the available Time Codes for resource's timesheet. Each resource has a certain amount of each time code type available.
    /// </summary>
    public class TimeCodesEntity
    {
        /// <summary>
        /// All three lists start empty so callers can add to them without null checks.
        /// </summary>
        public TimeCodesEntity()
        {
            TimeCode1 = new List<IdentityField<Guid>>();
            TimeCode2 = new List<IdentityField<Guid>>();
            TimeCode3 = new List<IdentityField<Guid>>();
        }

        /// <summary>
        /// Each list holds id and name pairs for one time code type; the setters are private, so
        /// the lists themselves cannot be replaced.
        /// </summary>
        public IList<IdentityField<Guid>> TimeCode1 { get; private set; }

        public IList<IdentityField<Guid>> TimeCode2 { get; private set; }

        public IList<IdentityField<Guid>> TimeCode3 { get; private set; }
    }
}
