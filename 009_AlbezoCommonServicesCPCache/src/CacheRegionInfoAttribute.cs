using System;

namespace Albezo.CommonServices.CPCache
{
    /// <summary>
    /// Defines metadata for cache regions
    /// </summary>
    public class CacheRegionInfoAttribute : Attribute
    {
        /// <summary>
        /// The parameter is optional and defaults to true, so a bare [CacheRegionInfo] marks a
        /// region as in-process.
        /// </summary>
        public CacheRegionInfoAttribute(bool inProcess = true)
        {
            this.InProcess = inProcess;
        }

        /// <summary>
        /// The private setter means the value is fixed once the attribute is built.
        /// </summary>
        public bool InProcess { get; private set; }
    }
}
