namespace Albezo.CommonServices.Notifications
{
    #region Using Directives

    using System;
    using System.Collections.Generic;

    using Albezo.CommonServices.BO.DataTypes;

    #endregion

    /// <summary>Represents the properties defined for a given push notification and its contents. This is a DTO.</summary>
    public class PushNotificationConfiguration
    {
        #region Constructors and Destructors

        /// <summary>Initializes a new instance of the <see cref="PushNotificationConfiguration" /> class.</summary>
        public PushNotificationConfiguration()
        {
            // RequiredFeatures starts as an empty list, so callers can enumerate it without a null
            // check when no features were set.
            RequiredFeatures = new List<string>();
        }

        #endregion

        #region Public Properties

        /// <summary>Gets or sets the created by.</summary>
        public CPIdentityField<Guid> CreatedBy { get; set; }

        /// <summary>Gets or sets the created on.</summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>Gets or sets the description.</summary>
        public string Description { get; set; }

        /// <summary>Gets or sets the identifier.</summary>
        public Guid Id { get; set; }

        /// <summary>Gets or sets a value indicating whether is enabled.</summary>
        public bool IsEnabled { get; set; }

        /// <summary>Gets or sets a value indicating whether is event based.</summary>
        public bool IsEventBased { get; set; }

        /// <summary>Gets or sets the required features.</summary>
        public IEnumerable<string> RequiredFeatures { get; set; }

        /// <summary>Gets or sets the schedule.</summary>
        public PushNotificationSchedule Schedule { get; set; }

        /// <summary>Gets or sets the updated by.</summary>
        public CPIdentityField<Guid?> UpdatedBy { get; set; }

        /// <summary>Gets or sets the updated on.</summary>
        public DateTime? UpdatedOn { get; set; }

        #endregion
    }
}
