using StackExchange.Redis;
using System.Collections.Generic;

namespace Albezo.CommonServices.CPCache
{
    /// <summary>
    /// This class is used to transport cache configuration.
    /// </summary>
    public class CacheConfiguration
    {
        /// <summary>
        /// Starts with empty Redis options and an empty disabled-region list, so readers need no
        /// null check until a caller assigns null to either property.
        /// </summary>
        public CacheConfiguration()
        {
            this.RedisConfigurationOptions = new ConfigurationOptions();
            this.DisabledRegions = new List<string>();
        }

        /// <summary>
        /// Gets or sets the CacheIndex
        /// </summary>
        public int CacheIndex { get; set; }

        /// <summary>
        /// Gets or sets the DisabledRegions
        /// </summary>
        public IEnumerable<string> DisabledRegions { get; set; }

        /// <summary>
        /// Gets or sets the LogCacheMisses
        /// </summary>
        public bool LogCacheMisses { get; set; }

        /// <summary>
        /// Gets or sets the RedisConfigurationOptions
        /// </summary>
        public ConfigurationOptions RedisConfigurationOptions { get; set; }
    }
}
