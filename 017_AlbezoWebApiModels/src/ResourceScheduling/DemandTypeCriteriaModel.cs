/*
 * Marks which commitment states to include for one demand type. Equality, hashing and the
 * operators all rest on DemandType alone.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using BusinessServices.ResourceScheduling;

    public class DemandTypeCriteriaModel : BaseModel, IEquatable<DemandTypeCriteriaModel>
    {
        public bool Committed { get; set; }

        public DemandType DemandType { get; set; }

        public bool NonCommitted { get; set; }

        public bool Equals(DemandTypeCriteriaModel other)
        {
            if (other is null) return false;
            if (ReferenceEquals(this, other)) return true;

            // Committed and NonCommitted are not compared, so two models with the same DemandType
            // but different flags are equal.
            return this.DemandType == other.DemandType;
        }

        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;
            // The exact type check means a derived instance never equals a base one.
            if (obj.GetType() != this.GetType()) return false;

            return Equals((DemandTypeCriteriaModel) obj);
        }

        /// <summary>
        /// Uses the enum's underlying value, which matches Equals comparing only DemandType.
        /// </summary>
        public override int GetHashCode() => (int) this.DemandType;

        /// <summary>
        /// The static object.Equals treats two nulls as equal and one null as unequal, and
        /// otherwise runs the override.
        /// </summary>
        public static bool operator ==(DemandTypeCriteriaModel left, DemandTypeCriteriaModel right) => Equals(left, right);

        public static bool operator !=(DemandTypeCriteriaModel left, DemandTypeCriteriaModel right) => !Equals(left, right);
    }
}
