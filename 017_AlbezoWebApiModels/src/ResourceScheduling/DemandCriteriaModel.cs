/*
 * Stores a saved demand search made of audit fields, a date window, availability limits and one
 * criteria object per filter dimension. Each criteria property starts as an empty instance, so a
 * new model can be read or filled without null checks. Both date properties drop any time of day
 * when set.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;
    using BusinessServices.ResourceScheduling;

    public class DemandCriteriaModel : BaseModel
    {
        /// <summary>
        /// Backing fields let the FinishDate and StartDate setters strip the time part before
        /// storing.
        /// </summary>
        private DateTime? _finishDate;

        private DateTime? _startDate;

        /// <summary>
        /// Name of the validator rule set run after the criteria executes (the entity passes it
        /// by nameof).
        /// </summary>
        public const string ExceedsDemandItemsLimit = nameof(ExceedsDemandItemsLimit);

        public decimal? AvailabilityLowerLimit { get; set; }

        public string AvailabilityType { get; set; }

        public decimal? AvailabilityUpperLimit { get; set; }

        public IdentityModel<Guid> CreatedBy { get; set; }

        public DateTime CreatedOn { get; set; }

        public int DaysToDisplay { get; set; }

        /// <summary>
        /// Stores only the date part: a value at 17:45 is kept as midnight of the same day, and
        /// null stays null.
        /// </summary>
        public DateTime? FinishDate { get => this._finishDate; set => this._finishDate = value?.Date; }

        public Guid Id { get; set; }

        public string Name { get; set; }

        public bool Shared { get; set; }

        public DateTime? StartDate { get => this._startDate; set => this._startDate = value?.Date; }

        public int TotalDemandItems { get; set; }

        public IdentityModel<Guid> UpdatedBy { get; set; }

        public DateTime UpdatedOn { get; set; }

        /// <summary>
        /// Every criteria property from here down starts with an empty instance, but the setters
        /// still accept null.
        /// </summary>
        public ItemCriteriaModel CostCenterCriteria { get; set; } = new ItemCriteriaModel();

        public ItemCriteriaModel CustomerCriteria { get; set; } = new ItemCriteriaModel();

        /// <summary>
        /// This is a plain list, so two entries with the same DemandType are both kept even though
        /// DemandTypeCriteriaModel treats them as equal.
        /// </summary>
        public ICollection<DemandTypeCriteriaModel> DemandTypeCriteria { get; set; } = new List<DemandTypeCriteriaModel>();

        public FunctionCriteriaModel FunctionCriteria { get; set; } = new FunctionCriteriaModel();

        public ItemCriteriaModel ProjectCriteria { get; set; } = new ItemCriteriaModel();

        public ResourceLocationCriteriaModel ResourceLocationCriteria { get;	set;	} =
            new ResourceLocationCriteriaModel();

        public ResourceCriteriaModel ResourceCriteria { get; set; } = new ResourceCriteriaModel();

        public ResourceRequestStatusCriteriaModel ResourceRequestStatusCriteria { get; set; } =
            new ResourceRequestStatusCriteriaModel();

        public WorkgroupCriteriaModel WorkgroupCriteria { get; set; } = new WorkgroupCriteriaModel();
    }
}
