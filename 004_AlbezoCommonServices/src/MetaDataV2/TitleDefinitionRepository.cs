/*
 * Loads title definition rows for an entity, language and ITD flag, and caches each result list in
 * MemCache under a key built from those three values. On a miss it opens a connection, runs one
 * query over the entity's Code and Text definition types, and caches the list it gets.
 */
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Framework;
using Dapper;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.CommonServices.MetaDataV2
{
    public class TitleDefinitionRepository : ITitleDefinitionRepository
    {
        private const string RetrievalQuery =
        @"   
        SELECT TD.Item 'Field', T.UnUsed, T.Mandatory, dbo.F_GetCaption(@Language,TD.TitleDefinitionType,TD.Item,@ITD) AS Caption, CASE WHEN T.Calculation > 0 THEN CAST(1 as bit) ELSE CAST(0 as bit) END as IsCalculated
        FROM TitleDefinitionDescription TD WITH (NOLOCK)
            INNER JOIN TitleDefinition T WITH (NOLOCK) ON TD.Item = T.Item AND TD.TitleDefinitionType = T.TitleDefinitionType
        WHERE (TD.TitleDefinitionType = @CodeString OR TD.TitleDefinitionType = @TextString)
        ORDER BY TD.Item";

        public IEnumerable<TitleDefinitionEntityDTO> Get(string entity, string language, string itdFlag)
        {
            // The parts are joined with no separator: language E, flag 1 and entity Job give
            // "E1Job".
            var key = $"{language}{itdFlag}{entity}";

            var result = MemCache<List<TitleDefinitionEntityDTO>>.CacheGet(key);
            // Only null counts as a miss, so a cached empty list is returned without a query.
            if (result != null)
            {
                return result;
            }

            using (var connection = ConnectionFactory.GetConnection())
            {
                // For entity Job this matches the definition types JobCode and JobText.
                var query = new { Language = language, ITD = itdFlag, CodeString = $"{entity}Code", TextString = $"{entity}Text" };

                result = connection.Query<TitleDefinitionEntityDTO>(RetrievalQuery, query).ToList();

                result.CachePut(key);
            }
            return result;
        }
    }
}
