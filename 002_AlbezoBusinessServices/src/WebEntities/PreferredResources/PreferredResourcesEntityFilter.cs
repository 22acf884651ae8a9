namespace Albezo.BusinessServices.WebEntities.PreferredResources
{
    using System.Collections;

    /// <summary>
    /// Preferred Resources entity filter for web api.
    /// </summary>
    public class PreferredResourcesEntityFilter : WebEntityFilterBase
    {
        /// <summary>
        /// Untyped IEnumerable, so items are not type-checked at compile time.
        /// </summary>
        public IEnumerable Features { get; set; }
    }
}
