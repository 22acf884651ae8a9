namespace Albezo.BusinessServices.ResourceScheduling
{
    /// <summary>
    /// Describes how the demand validation should handle the different demand types.
    /// </summary>
    public class DemandValidationSettings
    {
        /// <summary>
        /// Determines whether demand in any form should be validated.
        /// </summary>
        public bool ValidateDemand
        {
            get
            {
                // True when at least one switch is set, so callers can skip validation altogether
                // when every switch is false.
                return this.ValidateCalendars
                       || this.ValidateOpportunityServices
                       || this.ValidateRequestDemands
                       || this.ValidateProjectTeams
                       || this.ValidateProjectedResources
                       || this.ValidateTaskAssignments;
            }
        }

        /// <summary>
        /// Set to <c>true</c> to validate calendars in the request.
        /// </summary>
        public bool ValidateCalendars { get; set; }

        /// <summary>
        /// Set to <c>true</c> to validate opportunity services in the request.
        /// </summary>
        public bool ValidateOpportunityServices { get; set; }

        /// <summary>
        /// Set to <c>true</c> to validate request demands in the request.
        /// </summary>
        public bool ValidateRequestDemands { get; set; }

        /// <summary>
        /// Set to <c>true</c> to validate project teams in the request.
        /// </summary>
        public bool ValidateProjectTeams { get; set; }

        /// <summary>
        /// Set to <c>true</c> to validate projected resources in the request.
        /// </summary>
        public bool ValidateProjectedResources { get; set; }

        /// <summary>
        /// Set to <c>true</c> to validate task assignments in the request.
        /// </summary>
        public bool ValidateTaskAssignments { get; set; }
    }
}
