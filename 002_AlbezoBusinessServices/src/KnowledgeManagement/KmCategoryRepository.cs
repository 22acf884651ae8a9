using System;
using System.Collections.Generic;
using System.Transactions;
using Dapper;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// A class to retreive knowledge management categories
    /// </summary>
    public class KmCategoryRepository : IKmCategoryRepository
    {
        private readonly IConnectionProvider _connectionProvider;

        /// <summary>
        /// Class Constructor
        /// </summary>
        /// <param name="connectionProvider"></param>
        public KmCategoryRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException("connectionProvider");
        }

        /// <summary>
        /// A category is listed if it has a live subcategory that sits in no live role-linked queue, or
        /// if a live queue entry names it through one of this resource's roles. UNION also removes
        /// the duplicate rows the join to kmsubcategory produces, so each category appears once.
        /// </summary>
        private const string FetchSql = @"
SELECT k.code,
       k.description
FROM kmcategory k WITH (nolock)
     INNER JOIN kmsubcategory ks WITH (nolock) ON k.code = ks.kmcategorycode
WHERE k.deleted = 0x0
      AND ks.deleted = 0x0
      AND ks.code NOT IN
(
    SELECT kme.subcategoryid
    FROM kmqueue kmq WITH (nolock)
         INNER JOIN kmqueuerole kmr WITH (nolock) ON kmr.QueueId = kmq.QueueId
         INNER JOIN kmqueueentry kme WITH (nolock) ON kme.queueid = kmq.queueid
    WHERE kmq.deleted = 0x0
)
UNION 
-- The Categories in resource's subscription
SELECT k.code,
       k.description
FROM kmcategory k WITH (nolock)
WHERE k.deleted = 0x0
      AND k.code IN
(
    SELECT kme.categoryid
    FROM kmqueue kmq WITH (nolock)
         INNER JOIN kmqueuerole kmr WITH (nolock) ON kmr.QueueId = kmq.QueueId
         INNER JOIN Resourcerole r WITH (nolock) ON kmr.roleid = r.roleid
         INNER JOIN kmqueueentry kme WITH (nolock) ON kme.queueid = kmq.queueid
    WHERE kmq.deleted = 0x0
          AND r.ResourceId = @ResourceId
)
ORDER BY k.description;
";

        /// <summary>
        /// Retrieve all Category
        /// </summary>
        public IEnumerable<KmCategory> Get(IExecutionContext context)
        {
            context.ArgumentIsNotNull(nameof(context));

            // Transactions are suppressed so these NOLOCK reads never enlist in a caller's ambient
            // transaction.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // Only ResourceId is bound; the SQL needs no other parameter. Dapper buffers
                    // results by default, so the list is complete before the connection is
                    // disposed.
                    return connection.Query<KmCategory>(FetchSql, new { context.ResourceId });
                }
            }
        }
    }
}
