/*
 * Maps integer keys to committed effort amounts.
 */
using System.Collections.Generic;
namespace Albezo.WebApi.Models.Task
{
    public class ResourceAvalabilityModel : BaseModel
    {
        public ResourceAvalabilityModel()
        {
        }

        /// <summary>
        /// A public field rather than a property; it starts as an empty dictionary.
        /// </summary>
        public IDictionary<int, decimal> CommittedEffort = new Dictionary<int, decimal>();
    }
}
