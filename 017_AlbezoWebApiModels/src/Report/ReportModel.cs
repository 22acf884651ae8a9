namespace Albezo.WebApi.Models.Report
{
    #region Namespace(s) Referenced
    using System;
    #endregion Namespace(s) Referenced

    /// <summary>
    /// Report Definition.
    /// </summary>
    public class ReportModel : IEquatable<ReportModel>
    {
        /// <summary>
        /// Gets/Sets CognosReport.
        /// </summary>
        public bool CognosReport { get; set; }

        /// <summary>
        /// Gets/Sets EntityType.
        /// </summary>
        public string EntityType { get; set; }

        /// <summary>
        /// Gets/Sets Report.
        /// </summary>
        public IdentityModel<Guid> Report { get; set; }

        /// <summary>
        /// Gets/Sets RuntimeFilterId.
        /// </summary>
        public Guid RuntimeFilterId { get; set; }

        /// <summary>
        /// Equals.
        /// </summary>
        /// <param name="other">An object to compare with this object.</param>
        /// <returns>True if the current object is equal to the other parameter.</returns>
        public bool Equals(ReportModel other)
        {
            // This goes through the overloaded ==, which hands off to object.Equals. That returns
            // before calling back into this method, so it does not recurse.
            if (other == null)
            {
                return false;
            }

            // Only Report decides equality. CognosReport, EntityType and RuntimeFilterId are
            // ignored, which keeps this in step with GetHashCode.
            return ReferenceEquals(this, other) || Report.Equals(other.Report);
        }

        /// <summary>
        /// Equals.
        /// </summary>
        /// <param name="obj">The Object to compare to the current one.</param>
        /// <returns>True if they are the same.</returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            // The same instance is equal without any type check.
            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // The exact type test means a subclass instance never equals a ReportModel, so Equals
            // gives the same answer whichever side is called.
            return obj.GetType() == typeof(ReportModel) && Equals((ReportModel)obj);
        }

        /// <summary>
        /// Get HashCode.
        /// </summary>
        /// <returns>A Hash code.</returns>
        public override int GetHashCode() => Report.GetHashCode();

        /// <summary>
        /// Operator ==.
        /// </summary>
        /// <param name="left">Left side object.</param>
        /// <param name="right">Right side object.</param>
        /// <returns>If they are equal.</returns>
        public static bool operator ==(ReportModel left, ReportModel right) => Equals(left, right);

        /// <summary>
        /// Operator !=.
        /// </summary>
        /// <param name="left">Left side object.</param>
        /// <param name="right">Right side object.</param>
        /// <returns>If they are not equal.</returns>
        public static bool operator !=(ReportModel left, ReportModel right) => !Equals(left, right);
    }
}
