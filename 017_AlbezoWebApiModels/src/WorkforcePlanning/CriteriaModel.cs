#region

using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

#endregion

namespace Albezo.WebApi.Models.WorkforcePlanning
{
    /// <summary>
    ///     Class CriteriaModel.
    /// </summary>
    [DataContract]
    public class CriteriaModel : BaseModel
    {
        /// <summary>
        ///     Gets or sets the resource manager identifier.
        /// </summary>
        /// <value>The resource manager identifier.</value>
        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid> ResourceManager { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether this <see cref="CriteriaModel" /> is active.
        /// </summary>
        /// <value><c>true</c> if active; otherwise, <c>false</c>.</value>
        [DataMember(EmitDefaultValue = false)]
        public bool Active { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether [include systemic non working days].
        /// </summary>
        /// <value><c>true</c> if [include systemic non working days]; otherwise, <c>false</c>.</value>
        [DataMember(EmitDefaultValue = false)]
        public bool IncludeSysNonWorkingDays { get; set; }

        /// <summary>
        ///     Gets or sets the days from today.
        /// </summary>
        /// <value>The days from today.</value>
        [DataMember(EmitDefaultValue = false)]
        public int DaysFromToday { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether [commit demand calendar].
        /// </summary>
        /// <value><c>true</c> if [commit demand calendar]; otherwise, <c>false</c>.</value>
        [DataMember(EmitDefaultValue = false)]
        public bool CommitDemandCalendar { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether [commit demand assigned tasks].
        /// </summary>
        /// <value><c>true</c> if [commit demand assigned tasks]; otherwise, <c>false</c>.</value>
        [DataMember(EmitDefaultValue = false)]
        public bool CommitDemandTaskAssignment { get; set; }

        /// <summary>
        ///     Gets or sets the overbooked threshold.
        /// </summary>
        /// <value>The overbooked threshold.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal OverbookedThreshold { get; set; }

        /// <summary>
        ///     Gets or sets the created by.
        /// </summary>
        /// <value>The created by.</value>
        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid> CreatedBy { get; set; }

        /// <summary>
        ///     Gets or sets the created on.
        /// </summary>
        /// <value>The created on.</value>
        [DataMember(EmitDefaultValue = false)]
        public DateTime CreatedOn { get; set; }

        /// <summary>
        ///     Gets or sets who updated the criteria.
        /// </summary>
        /// <value>The updated by.</value>
        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid?> UpdatedBy { get; set; }

        /// <summary>
        ///     Gets or sets when the criteria was updated.
        /// </summary>
        /// <value>The updated on.</value>
        [DataMember(EmitDefaultValue = false)]
        public DateTime? UpdatedOn { get; set; }

        /// <summary>
        ///     Gets or sets the Priority Replacement.
        /// </summary>
        /// <value>The Priority Replacement.</value>
        [DataMember(EmitDefaultValue = false)]
        public IList<PriorityReplacementModel> PriorityReplacements { get; set; }

        /// <summary>
        ///     Gets or sets the resource criteria.
        /// </summary>
        /// <value>The resource criteria.</value>
        [DataMember(EmitDefaultValue = false)]
        public ResourceCriteriaModel ResourceCriteria { get; set; } = new ResourceCriteriaModel();

        /// <summary>
        ///     Gets or sets the workgroup criteria.
        /// </summary>
        /// <value>The workgroup criteria.</value>
        [DataMember(EmitDefaultValue = false)]
        public WorkgroupCriteriaModel WorkgroupCriteria { get; set; } = new WorkgroupCriteriaModel();
    }

    /// <summary>
    ///     Priority Replacement model.
    /// </summary>
    [DataContract]
    public class PriorityReplacementModel
    {
        /// <summary>
        ///     Gets or sets the priority replacement.
        /// </summary>
        /// <value>The priority replacement.</value>
        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<string> PriorityReplacement { get; set; }

        /// <summary>
        ///     Gets or sets the Priority Order.
        /// </summary>
        /// <value>Priority Order.</value>
        [DataMember(EmitDefaultValue = false)]
        public int PriorityOrder { get; set; }
    }

    /// <summary>
    ///     Class ResourceCriteriaModel.
    /// </summary>
    [DataContract]
    public class ResourceCriteriaModel
    {
        /// <summary>
        ///     Initializes a new instance of the <see cref="ResourceCriteriaModel" /> class.
        /// </summary>
        public ResourceCriteriaModel(IEnumerable<IdentityModel<Guid>> items)
        {
            Criterias = new List<IdentityModel<Guid>>(items);
        }

        /// <summary>
        ///     Initializes a new instance of the <see cref="ResourceCriteriaModel" /> class.
        /// </summary>
        public ResourceCriteriaModel()
        {
            Criterias = new List<IdentityModel<Guid>>();
        }

        /// <summary>
        ///     Gets the resource criteria.
        /// </summary>
        /// <value>The resource criteria.</value>
        [DataMember(EmitDefaultValue = false)]
        public ICollection<IdentityModel<Guid>> Criterias { get; }
    }

    /// <summary>
    /// One day's utilization for a resource, outside the CriteriaModel flow.
    /// </summary>
    [DataContract]
    public class UtilizationExceptionModel
    {
        /// <summary>
        ///     Gets or sets the date.
        /// </summary>
        /// <value>The date.</value>
        [DataMember(EmitDefaultValue = false)]
        public DateTime Date { get; set; }

        /// <summary>
        ///     Gets or sets the resource.
        /// </summary>
        /// <value>The resource.</value>
        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid> Resource { get; set; }

        /// <summary>
        ///     Gets or sets the resource manager identifier.
        /// </summary>
        /// <value>The resource manager identifier.</value>
        [DataMember(EmitDefaultValue = false)]
        public Guid ResourceManagerId { get; set; }

        /// <summary>
        ///     Gets or sets the utilization.
        /// </summary>
        /// <value>The utilization.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal Utilization { get; set; }
    }

    /// <summary>
    /// Members have no EmitDefaultValue, so default values are always written.
    /// </summary>
    [DataContract]
    public class UtilizationExceptionResourceModel : BaseModel
    {
        [DataMember]
        public CommonServices.Priority Priority { get; set; }

        [DataMember]
        public IEnumerable<IdentityModel<Guid>> Resources { get; set; }
    }

    /// <summary>
    ///     Class WorkgroupCriteriaModel.
    /// </summary>
    [DataContract]
    public class WorkgroupCriteriaModel
    {
        /// <summary>
        ///     Initializes a new instance of the <see cref="WorkgroupCriteriaModel" /> class.
        /// </summary>
        public WorkgroupCriteriaModel(IEnumerable<IdentityModel<Guid>> items)
        {
            Criterias = new List<IdentityModel<Guid>>(items);
        }

        /// <summary>
        ///     Initializes a new instance of the <see cref="WorkgroupCriteriaModel" /> class.
        /// </summary>
        public WorkgroupCriteriaModel()
        {
            Criterias = new List<IdentityModel<Guid>>();
        }

        /// <summary>
        ///     Gets the workgroup criteria.
        /// </summary>
        /// <value>The workgroup criteria.</value>
        [DataMember(EmitDefaultValue = false)]
        public ICollection<IdentityModel<Guid>> Criterias { get; }

        /// <summary>
        ///     Gets or sets a value indicating whether [include descendant workgroups].
        /// </summary>
        /// <value><c>true</c> if [include descendant workgroups]; otherwise, <c>false</c>.</value>
        [DataMember(EmitDefaultValue = false)]
        public bool IncludeDescendantWorkgroups { get; set; }
    }
}
