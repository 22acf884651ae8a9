namespace Albezo.CommonServices.Notifications
{
    #region Using Directives

    using System;
    using System.Data;
    using System.Linq;

    using Albezo.CommonServices.Framework;

    using Dapper;

    #endregion

    /// <summary>Collect (fetch) or aggregate (update) data required to run enqueue events for push notification finder service.</summary>
    public class ServiceExecutionRepository : IServiceExecutionRepository
    {
        #region Constants and Fields

        /// <summary>
        /// The current time comes from the database clock, so run windows do not depend on the
        /// calling server's clock.
        /// </summary>
        private const string LastRunDateQuery = "SELECT GetUTCDate() CurrentRunDateUTC, LastRunUTC LastRunDateUTC FROM PushNotificationSetting WITH (NOLOCK)";

        private const string UpdateLastRunDateQuery = "UPDATE PushNotificationSetting SET LastRunUTC=@LastRunDate";

        #endregion

        #region Public Methods and Operators

        /// <summary>Gets the dates required to process enqueue events.</summary>
        /// <returns>The this from the current time (dates) required for enqueue service module.</returns>
        public ServiceExecutionRunDate Get()
        {
            using (IDbConnection db = ConnectionFactory.GetConnection())
            {
                // Single requires exactly one settings row; zero or several rows throw.
                ServiceExecutionRunDate result = db.Query<ServiceExecutionRunDate>(LastRunDateQuery).Single();
                // Dapper returns unspecified-kind dates; they are marked UTC so later comparisons
                // and serialization treat them as UTC.
                result.CurrentRunDateUTC = DateTime.SpecifyKind(result.CurrentRunDateUTC, DateTimeKind.Utc);
                result.LastRunDateUTC = DateTime.SpecifyKind(result.LastRunDateUTC, DateTimeKind.Utc);
                return result;
            }
        }

        /// <summary>Saves an update to enqueue (date last ran) service module.</summary>
        /// <param name="lastRunDate">The last run date to update.</param>
        public void Update(DateTime lastRunDate)
        {
            using (IDbConnection db = ConnectionFactory.GetConnection())
            {
                // The update has no WHERE clause and sets every settings row, consistent with the
                // single-row rule in Get.
                db.Execute(UpdateLastRunDateQuery, new { LastRunDate = lastRunDate });
            }
        }

        #endregion
    }
}
