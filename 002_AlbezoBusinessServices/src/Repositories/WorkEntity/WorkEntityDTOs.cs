/*
 * Holds work location groups and work code categories, each with its child list, plus comparers
 * that treat two groups or categories as equal by id alone. A flat row per child can be collapsed
 * into one parent each by passing a comparer to Distinct, GroupBy or a dictionary, and its
 * children added to that parent's list.
 */
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.WorkEntity
{
    /// <summary>
    /// A work location group with its locations; the rows of the work retrieval carry the
    /// engagement or project they belong to.
    /// </summary>
    public class WorkLocationGroupDTO
    {
        public Guid EngagementId { get; set; }
        public Guid ProjectId { get; set; }
        public Guid WorkLocationGroupId { get; set; }
        public string WorkLocationGroupName { get; set; }
        /// <summary>
        /// Starts as an empty list, so children can be added without a null check unless a caller
        /// sets it to null.
        /// </summary>
        public List<WorkLocationDTO> WorkLocations { get; set; } = new List<WorkLocationDTO>();
    }

    public class WorkLocationDTO
    {
        public Guid EngagementId { get; set; }
        public Guid ProjectId { get; set; }
        public Guid WorkLocationGroupId { get; set; }
        public Guid WorkLocationId { get; set; }
        public string WorkLocationName { get; set; }
    }

    /// <summary>
    /// A work code category with its work codes.
    /// </summary>
    public class WorkCodeCategoryDTO
    {
        public Guid EngagementId { get; set; }
        public Guid ProjectId { get; set; }
        public Guid WorkCodeCategoryId { get; set; }
        public string WorkCodeCategoryName { get; set; }
        public List<WorkCodeDTO> WorkCodes { get; set; } = new List<WorkCodeDTO>();
    }

    public class WorkCodeDTO
    {
        public Guid EngagementId { get; set; }
        public Guid ProjectId { get; set; }
        public Guid WorkCodeCategoryId { get; set; }
        public Guid WorkCodeId { get; set; }
        public string WorkCodeName { get; set; }
    }

    /// <summary>Groups location rows by their group id.</summary>
    public class WorkLocationGroupIdEqualityComparer : IEqualityComparer<WorkLocationGroupDTO>
    {
        public bool Equals(WorkLocationGroupDTO x, WorkLocationGroupDTO y)
        {
            // Two nulls are equal through ReferenceEquals, one null is not; otherwise only the
            // group id counts, so rows with the same group id but different EngagementId or
            // ProjectId are one group.
            return ReferenceEquals(x, y) || (x != null && y != null && x.WorkLocationGroupId == y.WorkLocationGroupId);
        }

        public int GetHashCode(WorkLocationGroupDTO obj)
        {
            // Hashes the same id Equals compares, so equal groups always share a hash; null hashes
            // to 0.
            return obj == null ? 0 : obj.WorkLocationGroupId.GetHashCode();
        }
    }

    /// <summary>Groups work code rows by their category id.</summary>
    public class WorkCodeCategoryIdEqualityComparer : IEqualityComparer<WorkCodeCategoryDTO>
    {
        public bool Equals(WorkCodeCategoryDTO x, WorkCodeCategoryDTO y)
        {
            return ReferenceEquals(x, y) || (x != null && y != null && x.WorkCodeCategoryId == y.WorkCodeCategoryId);
        }

        public int GetHashCode(WorkCodeCategoryDTO obj)
        {
            return obj == null ? 0 : obj.WorkCodeCategoryId.GetHashCode();
        }
    }
}
