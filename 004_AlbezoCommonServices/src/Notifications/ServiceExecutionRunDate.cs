namespace Albezo.CommonServices.Notifications
{
    #region Using Directives

    using System;

    #endregion

    /// <summary>Provies information necessary to discover and queue notifications based on supplied data.</summary>
    public class ServiceExecutionRunDate
    {
        #region Public Properties

        /// <summary>Gets or sets the current run date. This is used as the true check date.</summary>
        public DateTime CurrentRunDateUTC { get; set; }

        /// <summary>Gets or sets the last date the caller ran this services.</summary>
        public DateTime LastRunDateUTC { get; set; }

        #endregion
    }
}
