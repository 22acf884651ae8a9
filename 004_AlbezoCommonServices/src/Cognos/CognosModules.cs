namespace Albezo.CommonServices.Cognos
{

    using System.Collections.Generic;

    /// <summary>
    /// A collection of module definitions.
    /// </summary>
    public class CognosModules
    {
        /// <summary>
        /// Gets or sets a list of modules that are associated with a module group.
        /// </summary>
        public List<CognosModule> Modules { get; set; }
    }
}
