#region

using System.Collections.Generic;
using System.Runtime.Serialization;

#endregion

namespace Albezo.WebApi.Models.WorkEntity
{
    /// <summary>
    ///     Work Entities.
    /// </summary>
    [DataContract]
    public class WorkEntitiesModel : BaseModel
    {
        /// <summary>
        /// All three lists start empty, so consumers never meet null here. An empty list is still
        /// written, since only null is omitted.
        /// </summary>
        public WorkEntitiesModel()
        {
            EngagementWorkEntities = new List<EngagementWorkEntityModel>();
            ProjectWorkEntities = new List<ProjectWorkEntityModel>();
            WorkEntities = new List<WorkEntityModel>();
        }

        /// <summary>
        ///     Gets the Engagement Entities.
        /// </summary>
        /// <value>Engagement Entities.</value>
        [DataMember(EmitDefaultValue = false)]
        public IList<EngagementWorkEntityModel> EngagementWorkEntities { get; private set; }

        /// <summary>
        ///     Gets the Project Entities.
        /// </summary>
        /// <value>Project Entities.</value>
        [DataMember(EmitDefaultValue = false)]
        public IList<ProjectWorkEntityModel> ProjectWorkEntities { get; private set; }

        /// <summary>
        ///     Gets the available work entities.
        /// </summary>
        /// <value>The available work entities.</value>
        [DataMember(EmitDefaultValue = false)]
        public IList<WorkEntityModel> WorkEntities { get; private set; }
    }
}
