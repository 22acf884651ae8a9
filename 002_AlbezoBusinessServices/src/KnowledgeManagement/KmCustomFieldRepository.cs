/*
 * Reads knowledge-management custom fields from the database with Dapper. GetMetadata lists the
 * fields of the two KM title definition types, each with a caption in the caller's language and a
 * disabled flag. GetOptions finds the caller's current workgroup and asks a stored procedure for
 * the choices of one field in that workgroup. Both methods open their own connection inside a
 * scope that suppresses any ambient transaction, so their reads are not enlisted in a caller's
 * transaction.
 */
using System.Collections.Generic;
using System.Linq;
using System.Transactions;
using Dapper;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    public class KmCustomFieldRepository : IKmCustomFieldRepository
    {
        private const string FetchMetadataSql =
@"
SELECT TD.Item AS Id,
       T.UnUsed AS [Disabled],
       dbo.F_GetCaption(@Language, TD.TitleDefinitionType, TD.Item, @ITD) AS Caption
FROM TitleDefinitionDescription TD WITH (NOLOCK)
     INNER JOIN TitleDefinition T WITH (NOLOCK) ON TD.Item = T.Item AND TD.TitleDefinitionType = T.TitleDefinitionType
WHERE TD.TitleDefinitionType IN ('KMCode', 'KMText');
";
        /// <summary>
        /// Lists the resource's workgroup memberships whose Historical flag is zero, each with both
        /// its local and global workgroup id.
        /// </summary>
        private const string FetchWgSql =
@"
SELECT wm.WorkgroupId, wm.GlobalWorkgroupId 
FROM WorkgroupMember wm WITH (NOLOCK) 
WHERE wm.ResourceId=@ResourceId AND wm.Historical = 0x0;
";
        private readonly IConnectionProvider _connectionProvider;

        public KmCustomFieldRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new System.ArgumentNullException(nameof(connectionProvider));
        }

        public IEnumerable<KmCustomFieldMetadata> GetMetadata(IExecutionContext context)
        {
            context.ArgumentIsNotNull(nameof(context));

            // The scope has Suppress for both options, so the query runs outside any transaction
            // the caller has open, including across async flow.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var connection = _connectionProvider.GetConnection())
                {
                    // Dapper's Query buffers rows by default, so the list is complete before the
                    // connection is disposed on return.
                    return connection.Query<KmCustomFieldMetadata>(FetchMetadataSql, new { Language = context.Language, ITD = context.IsItd });
                }
            }
        }

        public IEnumerable<KmCustomFieldOption> GetOptions(IExecutionContext context, string id)
        {
            context.ArgumentIsNotNull(nameof(context));
            context.ArgumentIsNotNull(nameof(id));

            // Same suppression as GetMetadata; the using declaration keeps the connection open for
            // both queries below.
            using (var ts = _connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using var connection = _connectionProvider.GetConnection();

                // Only the first current workgroup of the resource is used. A resource with none
                // gets no options.
                var workgroups = connection.Query(FetchWgSql, new { context.ResourceId }).Select(
                            x => new
                            {
                                GlobalWorkgroupId = (System.Guid)x.GlobalWorkgroupId,
                                WorkgroupId = (System.Guid)x.WorkgroupId
                            }).FirstOrDefault();

                // No current membership means no workgroup to pass to the procedure, so an empty
                // sequence is returned without a second query.
                if (workgroups == null)
                {
                    return Enumerable.Empty<KmCustomFieldOption>();
                }

                // FindCodeDetail receives both workgroup ids and the field id as TitleDefValue;
                // its columns map to Description and Code by name.
                return connection.Query<KmCustomFieldOption>(
                            sql: "FindCodeDetail",
                            param: new
                            {
                                workgroups.GlobalWorkgroupId,
                                workgroups.WorkgroupId,
                                TitleDefValue = id
                            },
                            commandType: System.Data.CommandType.StoredProcedure);
            }
        }
    }
}
