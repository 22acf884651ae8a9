using Albezo.BusinessServices.Repositories.Functions;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.Functions;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.Functions
{
    /// <summary>
    /// A lookup table for Function.
    /// Functions are connected to featured areas to control what a user can do.
    /// Example: Product Category is used to create a search link for delete or new Product.
    /// </summary>
    public class FunctionsRepository : IFunctionsRepository
    {
        #region Constants

        /// <summary>
        /// Rows flagged Deleted are excluded. The inner join on CreatedBy also drops any function
        /// whose creator has no Resources row, while UpdatedBy is optional through the left join.
        /// </summary>
        private const string GetFunctionsQuery = @"
SELECT fd.FunctionId,
       fd.Name,
       fd.Description,
       fd.CreatedOn,
	  fd.CreatedBy CreatedById,
	  c.FullName CreatedByName, 
       fd.UpdatedOn,
	  fd.UpdatedBy UpdatedById,
	  u.FullName UpdatedByName
FROM FunctionDescription fd WITH (NOLOCK)
     INNER JOIN Resources c WITH (NOLOCK) ON fd.CreatedBy = c.ResourceId
     LEFT OUTER JOIN Resources u WITH (NOLOCK) ON fd.UpdatedBy = u.ResourceId
WHERE fd.Deleted = 0x00;";

        #endregion Constants

        #region Methods

        /// <summary>
        /// Get a cached list of Functions from the database.
        /// These are system controlled rights and do not change.
        /// There is not a Web API Endpoint to collect this information.
        /// </summary>
        /// <returns>List of Functions for Permission Controls.</returns>
        public IEnumerable<FunctionModel> Get()
        {
            // Once a list is cached, every caller gets that same instance. Anything that mutates
            // the returned list changes what later callers see.
            var cachedFunctions = MemCache<List<FunctionModel>>.CacheGet(CacheKeys.ResourceFunction, Albezo.CommonServices.CPCache.CacheRegion.Functions);

            // Nothing here locks around the load, so concurrent first calls may each query the
            // database and each overwrite the cache entry.
            if (cachedFunctions != null)
            {
                return cachedFunctions;
            }
            else
            {
                // else hits database and get data
                using (ConnectionFactory.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
                using (var connection = ConnectionFactory.GetConnection())
                {
                    // Query without a type gives dynamic rows, so a rename or missing column
                    // only shows up when this line runs.
                    cachedFunctions = connection.Query(GetFunctionsQuery)
                                .Select(x => new FunctionModel()
                                {
                                    Id = x.FunctionId,
                                    Name = x.Name,
                                    Description = x.Description,
                                    CreatedOn = x.CreatedOn,
                                    CreatedBy = new IdentityModel<Guid>() { Id = x.CreatedById, Name = x.CreatedByName },
                                    UpdatedOn = x.UpdatedOn,
                                    UpdatedBy = new IdentityModel<Guid?>() { Id = x.UpdatedById, Name = x.UpdatedByName },
                                }).ToList();
                }
                // save data to cache
                cachedFunctions.CachePut(CacheKeys.ResourceFunction, Albezo.CommonServices.CPCache.CacheRegion.Functions);
                // The freshly built list is returned directly; it is the same instance that was
                // just cached.
                return cachedFunctions;
            }
        }

        #endregion Methods
    }
}
