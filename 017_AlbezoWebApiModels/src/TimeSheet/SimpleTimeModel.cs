#region

using System;
using System.Runtime.Serialization;
using Albezo.WebApi.Attributes;

#endregion

namespace Albezo.WebApi.Models.TimeSheet
{
    /// <summary>
    /// Compact request time entry. The ids marked RequiredGuid(false) are checked by that
    /// attribute, while the time codes are optional nullable ids.
    /// </summary>
    [DataContract]
    public class SimpleRequestTimeModel : SimpleTimeBaseModel
    {
        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> Request { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid?> TimeCode1 { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid?> TimeCode2 { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid?> TimeCode3 { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<string> TimeZone { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> WorkCode { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> WorkCodeCategory { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> WorkLocation { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> WorkLocationGroup { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public string Comments { get; set; }

        /// <summary>
        /// StartTime is declared again here with RequiredDate(false). It hides the base StartTime,
        /// which has no such check.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        [RequiredDate(false)]
        public DateTime StartTime { get; set; }
    }

    /// <summary>
    /// Compact standard task time entry. It carries only the task and the booking date on top of
    /// the base.
    /// </summary>
    [DataContract]
    public class SimpleStandardTimeModel : SimpleTimeBaseModel
    {
        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> Task { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredDate(false)]
        public DateTime DateBooked { get; set; }
    }

    /// <summary>
    /// Compact task time entry, with the same code and location fields as the request version but
    /// keyed by task.
    /// </summary>
    [DataContract]
    public class SimpleTaskTimeModel : SimpleTimeBaseModel
    {
        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> Task { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid?> TimeCode1 { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid?> TimeCode2 { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public IdentityModel<Guid?> TimeCode3 { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredDate(false)]
        public DateTime DateBooked { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> WorkCode { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> WorkCodeCategory { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> WorkLocation { get; set; }

        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid(false)]
        public IdentityModel<Guid> WorkLocationGroup { get; set; }

        [DataMember(EmitDefaultValue = false)]
        public string Comments { get; set; }
    }

    /// <summary>
    /// Shared fields for the compact time entry models. BookedBy and Resource carry RequiredGuid
    /// with no argument, unlike the RequiredGuid(false) used in the subclasses.
    /// </summary>
    [DataContract]
    public class SimpleTimeBaseModel : BaseModel
    {
        [DataMember(EmitDefaultValue = false)]
        public Guid TimeId { get; set; }

        /// <summary>
        ///     Gets the booked by.
        /// </summary>
        /// <value>The booked by.</value>
        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid]
        public IdentityModel<Guid> BookedBy { get; set; }

        /// <summary>
        ///     Gets the description.
        /// </summary>
        /// <value>The description.</value>
        [DataMember(EmitDefaultValue = false)]
        public string Description { get; set; }

        /// <summary>
        ///     Gets the overtime hours scheduled.
        /// </summary>
        /// <value>The overtime hours scheduled.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal OvertimeHours { get; set; }

        /// <summary>
        ///     Gets the regular hours scheduled.
        /// </summary>
        /// <value>The regular hours scheduled.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal RegularHours { get; set; }

        /// <summary>
        ///     Gets the overtime days scheduled.
        /// </summary>
        /// <value>The overtime days scheduled.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal OvertimeDays { get; set; }

        /// <summary>
        ///     Gets the regular days scheduled.
        /// </summary>
        /// <value>The regular days scheduled.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal RegularDays { get; set; }

        /// <summary>
        ///     Gets the regular hours adjusted.
        /// </summary>
        /// <value>The regular hours adjusted.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal AdjustedRegularHours { get; set; }

        /// <summary>
        ///     Gets the overtime hours adjusted.
        /// </summary>
        /// <value>The overtime hours adjusted.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal AdjustedOvertimeHours { get; set; }

        /// <summary>
        ///     Gets the regular days adjusted.
        /// </summary>
        /// <value>The regular days adjusted.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal AdjustedRegularDays { get; set; }

        /// <summary>
        ///     Gets the overtime days adjusted.
        /// </summary>
        /// <value>The overtime days adjusted.</value>
        [DataMember(EmitDefaultValue = false)]
        public decimal AdjustedOvertimeDays { get; set; }

        /// <summary>
        ///     Gets the resource.
        /// </summary>
        /// <value>The resource.</value>
        [DataMember(EmitDefaultValue = false)]
        [RequiredGuid]
        public IdentityModel<Guid> Resource { get; set; }

        /// <summary>
        /// Has no date check. SimpleRequestTimeModel hides it with a checked version.
        /// </summary>
        [DataMember(EmitDefaultValue = false)]
        public DateTime StartTime { get; set; }

        /// <summary>
        ///     Gets the time client.
        /// </summary>
        /// <value>The time client.</value>
        [DataMember(EmitDefaultValue = false)]
        public int? ClientId { get; set; }

        /// <summary>
        ///     Initializes a new instance of the <see cref="SimpleTimeBaseModel" /> class.
        /// </summary>
        public SimpleTimeBaseModel()
        {
            // Both references start as empty identity objects rather than null, so the
            // RequiredGuid checks see an instance, not null.
            BookedBy = new IdentityModel<Guid>();
            Resource = new IdentityModel<Guid>();
        }

        /// <summary>
        ///     Determines whether [has zero adjustment] [the specified planning in days].
        /// </summary>
        /// <param name="planningInDays">"D" when planning is in days; otherwise planning is in hours.</param>
        /// <returns><c>true</c> if [has zero adjustment] [the specified planning in days]; otherwise, <c>false</c>.</returns>
        public bool HasZeroAdjustment(string planningInDays)
        {
            // The match is case-insensitive, so "d" also selects days. Null or any other value
            // selects hours. With "D", 0 regular days and 0 overtime days give true, even if hours
            // are non-zero.
            if (string.Compare(planningInDays, "D", true) == 0)
            {
                return AdjustedRegularDays == decimal.Zero && AdjustedOvertimeDays == decimal.Zero;
            }

            return AdjustedRegularHours == decimal.Zero && AdjustedOvertimeHours == decimal.Zero;
        }
    }
}
