using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.NonWorkingDay
{
    /// <summary>
    /// Represents NonWorkingDay entity.
    /// </summary>
    public class NonWorkingDayIdModel : BaseModel
    {
        /// <summary>
        /// Project to which this nonworking day is bourned.
        /// </summary>
        public Guid ProjectId { get; set; }
        /// <summary>
        /// Resource to which this nonworking day is bourned.
        /// </summary>
        public Guid ResourceId { get; set; }
    }

    /// <summary>
    /// Represents NonWorkingDay entity.
    /// </summary>
    public class NonWorkingDayModel : BaseModel
    {
        /// <summary>
        /// Default Constructor.
        /// </summary>
        public NonWorkingDayModel()
        {
            // ResourceInfo has a public setter over this field, so it starts as an empty
            // dictionary but a caller can replace it, including with null. Code reading it cannot
            // assume it is non-null after deserialization or assignment. Keys are resource Guids,
            // so each resource has at most one info entry.
            _resourceInfo = new Dictionary<Guid, NonWorkingDayResourceInfoModel>();
        }

        /// <summary>
        /// Getter and setter for Date Offset.
        /// </summary>
        public DateTime DateOffset { get; set; }

        /// <summary>
        /// Getter and setter for Id.
        /// </summary>
        public NonWorkingDayIdModel Id { get; set; }

        /// <summary>
        /// An dictionary which holds all the resource, and their nonworking day related information.
        /// </summary>
        private Dictionary<Guid, NonWorkingDayResourceInfoModel> _resourceInfo;

        /// <summary>
        /// An dictionary which holds all the resource, and their nonworking day related information.
        /// </summary>
        public Dictionary<Guid, NonWorkingDayResourceInfoModel> ResourceInfo
        {
            get => _resourceInfo;
            set => _resourceInfo = value;
        }
    }

    /// <summary>
    /// Represents nonworkingday information for a single resource.
    /// </summary>
    public class NonWorkingDayResourceInfoModel : BaseModel
    {
        /// <summary>
        /// Contructor.
        /// </summary>
        public NonWorkingDayResourceInfoModel()
        {
            // Nwds is also given an empty dictionary by its property initializer, which runs
            // before this constructor, so it is allocated twice; both give an empty map. Its
            // public setter lets callers replace it, so a later null is possible. Each int key
            // maps to a set of strings, so duplicate strings under one key collapse.
            Nwds = new Dictionary<int, HashSet<string>>();
        }

        /// <summary>
        /// Getter and setter for capacity.
        /// </summary>
        public decimal Capacity { get; set; }
        /// <summary>
        /// Getter and setter for EDay.
        /// </summary>
        public int EDay { get; set; }
        /// <summary>
        /// Getter and setter for Mask.
        /// </summary>
        public byte Mask { get; set; }
        /// <summary>
        /// Getter and setter for RestrictedResource.
        /// </summary>
        public bool RestrictedResource { get; set; }
        /// <summary>
        /// Getter and setter for SDay.
        /// </summary>
        public int SDay { get; set; }
        /// <summary>
        /// Getter and setter for Nwds.
        /// </summary>
        public Dictionary<int, HashSet<string>> Nwds { get; set; } = new Dictionary<int, HashSet<string>>();
    }
}
