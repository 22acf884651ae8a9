/*
 * Names the entity and provider that feed a view column, together with a column schema string.
 * Equality, hashing and both operators use only Entity and Provider.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using CommonServices;
    using BusinessServices.ResourceScheduling;

    public class DemandViewColumnProviderModel : BaseModel, IEquatable<DemandViewColumnProviderModel>
    {
        public AlbezoEntity Entity { get; set; }

        public DemandProvider Provider { get; set; }

        public string ColumnSchema { get; set; }

        public bool Equals(DemandViewColumnProviderModel providerModel)
        {
            if (providerModel is null) return false;
            if (ReferenceEquals(this, providerModel)) return true;

            // ColumnSchema is not compared, so two models with the same entity and provider but
            // different schemas are equal.
            return this.Entity == providerModel.Entity && this.Provider == providerModel.Provider;
        }

        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;
            // The exact type check means a derived instance never equals a base one.
            if (obj.GetType() != this.GetType()) return false;

            return Equals((DemandViewColumnProviderModel) obj);
        }

        /// <summary>
        /// Combines both hashes with XOR; objects that are equal share Entity and Provider, so they
        /// always get the same code.
        /// </summary>
        public override int GetHashCode() => this.Entity.GetHashCode() ^ this.Provider.GetHashCode();

        /// <summary>
        /// object.Equals deals with null on either side before the override runs.
        /// </summary>
        public static bool operator ==(DemandViewColumnProviderModel left, DemandViewColumnProviderModel right) =>
            Equals(left, right);

        public static bool operator !=(DemandViewColumnProviderModel left, DemandViewColumnProviderModel right) =>
            !Equals(left, right);
    }
}
