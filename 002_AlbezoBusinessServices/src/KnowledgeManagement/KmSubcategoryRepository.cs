/*
 * Reads knowledge-management subcategories visible to one resource through Dapper queries against
 * SQL Server. Each subcategory is either outside every live role-linked queue or granted through
 * one of the resource's roles. Get limits the result to one parent category, and GetAll spans
 * every category. Both methods follow the same order: check the context, suppress any ambient
 * transaction, open a connection, then run a query keyed by the context's ResourceId.
 */
using System;
using System.Collections.Generic;
using System.Transactions;
using Dapper;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// A class to retreive knowledge management subcategories
    /// </summary>
    public class KmSubcategoryRepository : IKmSubcategoryRepository
    {
        /// <summary>
        /// Supplies both the transaction scope and the connection for each query. It is set once in
        /// the constructor.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Class Constructor
        /// </summary>
        /// <param name="connectionProvider"></param>
        public KmSubcategoryRepository(IConnectionProvider connectionProvider)
        {
            // A null provider fails here at construction rather than on the first query.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException("connectionProvider");
        }

        /// <summary>
        /// Subcategories of one category: those in no live role-linked queue, plus those a live queue
        /// entry grants through one of this resource's roles. A subcategory in both halves is
        /// returned once because UNION removes duplicates.
        /// </summary>
        private const string FetchSql = @"
-- The SubCategories not in any subscription
SELECT ks.code,
       ks.description,
       ks.KMCategoryCode
FROM kmsubcategory ks WITH (nolock)
WHERE ks.deleted = 0
      AND ks.kmcategorycode = @CategoryId
      AND ks.code NOT IN
(
    SELECT kme.subcategoryid
    FROM kmqueue kmq WITH (nolock)
         INNER JOIN kmqueuerole kmr WITH (nolock) ON kmr.QueueId = kmq.QueueId
         INNER JOIN kmqueueentry kme WITH (nolock) ON kme.queueid = kmq.queueid
    WHERE kmq.deleted = 0
)
UNION 
-- The SubCategories in resource's subscription
SELECT ks.code,
       ks.description,
       ks.KMCategoryCode
FROM kmsubcategory ks WITH (nolock)
WHERE ks.deleted = 0
      AND ks.kmcategorycode = @CategoryId
      AND ks.code IN
(
    SELECT kme.subcategoryid
    FROM kmqueue kmq WITH (nolock)
         INNER JOIN kmqueuerole kmr WITH (nolock) ON kmr.QueueId = kmq.QueueId
         INNER JOIN Resourcerole r WITH (nolock) ON kmr.roleid = r.roleid
         INNER JOIN kmqueueentry kme WITH (nolock) ON kme.queueid = kmq.queueid
    WHERE kmq.deleted = 0
          AND r.ResourceId = @ResourceId
)
ORDER BY ks.description;
";

        /// <summary>
        /// Same two UNIONed halves as FetchSql but without the category filter, so subcategories of
        /// every category come back. Sorting by KMCategoryCode first keeps each category's
        /// subcategories together, ordered by description within it.
        /// </summary>
        private const string FetchAllSql = @"
-- The SubCategories not in any subscription
SELECT ks.code,
       ks.description,
       ks.KMCategoryCode
FROM kmsubcategory ks WITH (nolock)
WHERE ks.deleted = 0
      AND ks.code NOT IN
(
    SELECT kme.subcategoryid
    FROM kmqueue kmq WITH (nolock)
         INNER JOIN kmqueuerole kmr WITH (nolock) ON kmr.QueueId = kmq.QueueId
         INNER JOIN kmqueueentry kme WITH (nolock) ON kme.queueid = kmq.queueid
    WHERE kmq.deleted = 0
)
UNION 
-- The SubCategories in resource's subscription
SELECT ks.code,
       ks.description,
       ks.KMCategoryCode
FROM kmsubcategory ks WITH (nolock)
WHERE ks.deleted = 0
      AND ks.code IN
(
    SELECT kme.subcategoryid
    FROM kmqueue kmq WITH (nolock)
         INNER JOIN kmqueuerole kmr WITH (nolock) ON kmr.QueueId = kmq.QueueId
         INNER JOIN Resourcerole r WITH (nolock) ON kmr.roleid = r.roleid
         INNER JOIN kmqueueentry kme WITH (nolock) ON kme.queueid = kmq.queueid
    WHERE kmq.deleted = 0
          AND r.ResourceId = @ResourceId
)
ORDER BY ks.KMCategoryCode,
         ks.description;
";

        /// <summary>
        /// Retrieve all Subcategories
        /// </summary>
        public IEnumerable<KmSubcategory> Get(IExecutionContext executionContext, Guid categoryId)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));

			// Suppress runs the read outside any transaction the caller holds, so the query never
			// enlists in or blocks on it.
			using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
			{
				using (var connection = _connectionProvider.GetConnection())
				{
					// The anonymous object binds @ResourceId and @CategoryId by name. Dapper's
					// Query buffers by default, so every row is read before the using blocks
					// dispose the connection and the returned sequence stays usable.
					return connection.Query<KmSubcategory>(FetchSql, new { executionContext.ResourceId, CategoryId = categoryId });
				}
			}
		}

        /// <summary>
        /// Returns the subcategories the resource may see across all categories, using the same
        /// scope-and-connection pattern as Get.
        /// </summary>
        public IEnumerable<KmSubcategory> GetAll(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // Only @ResourceId is bound because FetchAllSql has no category parameter.
                    return connection.Query<KmSubcategory>(FetchAllSql, new { executionContext.ResourceId });
                }
            }
        }
    }
}
