/*
 * Asynchronously yields ResourceSuggestionDTO items for a filter model; the filter comes first and
 * the execution context second, the reverse of most contracts here.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceSuggestion;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.ResourceSuggestion
{
    public interface IResourceSuggestionRepository
    {
        Task<IEnumerable<ResourceSuggestionDTO>> GetResourceSuggestionAsync(ResourceSuggestionFiterModel resourceSuggestion, IExecutionContext executionContext);
    }
}
