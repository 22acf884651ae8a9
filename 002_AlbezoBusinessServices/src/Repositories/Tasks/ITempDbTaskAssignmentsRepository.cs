/*
 * Edits task assignments held in TempDb for one resource working on one project; every member
 * takes that resource and project id pair. Besides insert, update, delete and read, it calculates
 * and copies effort distributions, replaces planned with actual values and validates deletions.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

using Albezo.WebApi.Models.Task;

namespace Albezo.BusinessServices.Repositories.Tasks
{
    public interface ITempDbTaskAssignmentsRepository
    {
        void CalculateEffortDistributions(Guid resourceId, Guid projectId, IEnumerable<Guid> taskAssignmentIds);

        void CopyEffortDistributions(Guid resourceId, Guid projectId, IEnumerable<TaskAssignmentModel> taskAssignments);

        /// <summary>
        /// Returns nothing; itd, language and the planned-actual model are the inputs besides the
        /// resource and project ids.
        /// </summary>
        void ReplacePlannedWithActuals(Guid resourceId, Guid projectId, bool itd, string language, PlannedActualModel plannedActualModel);

        IEnumerable<TaskAssignmentModel> GetTaskAssignments(Guid resourceId, Guid projectId, PlannedActualModel plannedActualModel);

        void Delete(Guid resourceId, Guid projectId, IEnumerable<Guid> taskAssignmentIds);

        /// <summary>
        /// Each entry maps a Guid to an XElement.
        /// </summary>
        Dictionary<Guid, XElement> GetConfigurableFieldsDelta(Guid resourceId, Guid projectId);

        void Insert(Guid resourceId, Guid projectId, IEnumerable<TaskAssignmentModel> taskAssignments);

        void Update(Guid resourceId, Guid projectId, IEnumerable<TaskAssignmentModel> taskAssignments);

        /// <summary>
        /// Reports the validation outcome as a bool and takes no assignment ids.
        /// </summary>
        bool ValidateDeletedAssignments(Guid resourceId, Guid projectId);
    }
}
