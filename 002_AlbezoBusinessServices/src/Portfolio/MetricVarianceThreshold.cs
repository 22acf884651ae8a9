/*
 * Holds the two string codes, OVER and UNDER, used for metric variance thresholds.
 */
namespace Albezo.BusinessServices.Portfolio
{
    using System;

    [Serializable]
    public static class MetricVarianceThreshold
    {
        public const string OVER = "OVER";
        public const string UNDER = "UNDER";
    }
}
