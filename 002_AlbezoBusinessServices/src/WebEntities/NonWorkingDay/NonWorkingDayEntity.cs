/*
 * Collects per-resource calendar data for non-working-day queries. NonWorkingDayId bundles the
 * query inputs that serve as the entity's key. The entity fills a map from resource id to
 * ResourceInfo through two methods. AddResource sets the mask, start and end day, capacity and
 * restricted flag, and AddNonWorkingDate files text descriptions under an integer day. They may
 * run in either order because each creates the resource entry when it is missing.
 * ResourceNonWorkingDay and ResourceNonWorkingDayMask are flat records whose fields match what the
 * two methods take.
 */
#region Imports

using Albezo.WebApi.Models.ResourceScheduling;

using System;
using System.Collections.Generic;


#endregion

namespace Albezo.BusinessServices.WebEntities.NonWorkingDay
{
    public class NonWorkingDayEntityFilter : WebEntityFilterBase
    {
        #region Public Properties
        public System.Collections.IEnumerable Features { get; set; }

        #endregion Public Properties
    }
    public class ResourceFeature
    {
        #region Public Properties

        public string Feature { get; set; }

        public Guid ResourceId { get; set; }

        #endregion Public Properties
    }

    public class NonWorkingDayEntity : WebEntityBase<NonWorkingDayId>
    {
        /// <summary>
        /// Initialized so a new entity starts with a key object, though the setter can still
        /// replace it.
        /// </summary>
        public override NonWorkingDayId Id { get; set; } = new NonWorkingDayId();
        public DateTime DateOffset { get; set; }

        /// <summary>
        /// Read only: the entity carries no rules of its own.
        /// </summary>
        protected override FluentValidation.Results.ValidationResult ValidateEntity(CommonServices.Framework.EnumValidationRuleSets ruleSet)
        {
            // An empty result holds no errors, so validation passes under every rule set.
            return new FluentValidation.Results.ValidationResult();
        }
        public Dictionary<Guid, ResourceInfo> ResourceInfo { get; set; } = new Dictionary<Guid, ResourceInfo>();

        /// <summary>
        /// Files a description under day nwd for resource id. Missing parts are created first: a
        /// resource entry with default mask, days and capacity, then an empty set for that day.
        /// Because the set drops duplicates, adding "Holiday" twice for day 5 leaves one entry.
        /// </summary>
        public void AddNonWorkingDate(Guid id, int nwd, string description)
        {
            if (!ResourceInfo.ContainsKey(id))
            {
                ResourceInfo.Add(id, new ResourceInfo());
            }
            if (!ResourceInfo[id].Nwds.ContainsKey(nwd))
            {
                ResourceInfo[id].Nwds.Add(nwd, new HashSet<string>());
            }
            ResourceInfo[id].Nwds[nwd].Add(description);
        }

        /// <summary>
        /// An existing entry is updated field by field rather than replaced, so descriptions
        /// already added by AddNonWorkingDate stay in its Nwds.
        /// </summary>
        public void AddResource(Guid id, byte nonWorkingDayMask, int startDate, int endDate, decimal capacity, bool restrictedResource)
        {
            if (ResourceInfo.ContainsKey(id))
            {
                ResourceInfo[id].Mask = nonWorkingDayMask;
                ResourceInfo[id].SDay = startDate;
                ResourceInfo[id].EDay = endDate;
                ResourceInfo[id].Capacity = capacity;
                ResourceInfo[id].RestrictedResource = restrictedResource;
            }
            else
            {
                ResourceInfo.Add(id, new ResourceInfo { Mask = nonWorkingDayMask, SDay = startDate, EDay = endDate, Capacity = capacity, RestrictedResource = restrictedResource });
            }
        }
    }
    public class NonWorkingDayId
    {
        public Guid ProjectId { get; set; }
        public Guid ResourceId { get; set; }
        public NonWorkingDayAssociation NonWorkingDayAssociation { get; set; }
        public DemandCriteriaModel DemandCriteria { get; set; }
        public IEnumerable<Guid> AdditionalResourceIds { get; set; }
        public string Language { get; set; }
        public bool ITD { get; set; }
    }

    public class ResourceInfo
    {
        public decimal Capacity { get; set; }
        public int EDay { get; set; }
        public byte Mask { get; set; }
        public bool RestrictedResource { get; set; }
        public int SDay { get; set; }
        /// <summary>
        /// Keyed by integer day, each holding the distinct descriptions added for that day.
        /// </summary>
        public Dictionary<int, HashSet<string>> Nwds { get; set; } = new Dictionary<int, HashSet<string>>();
    }
    public class ResourceNonWorkingDay
    {
        public bool CalendarNonWorkingDay { get; set; }
        public int NonWorkingDay { get; set; }
        public Guid ResourceId { get; set; }
        public string Description { get; set; }
    }

    public class ResourceNonWorkingDayMask
    {
        public decimal Capacity { get; set; }
        public int EndDate { get; set; }
        public byte NonWorkingDayMask { get; set; }
        public Guid ResourceId { get; set; }
        public bool RestrictedResource { get; set; }
        public int StartDate { get; set; }
    }
}
