/*
 * Loads field metadata rows (mandatory, hidden, limits, caption and other settings) for
 * business-object properties, caching each result list in memory. Get turns the filter into a
 * cache key and returns the cached list when there is one. On a miss it runs the SQL that
 * BuildQuery assembles, binding the filter's properties as parameters through Dapper, and stores
 * the rows under that key. BuildQuery always appends a WHERE clause to the fixed Query text, so
 * the two only work together.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.CommonServices.MetaDataV2
{
    /// <summary>
    /// The cache key covers every filter value that changes the SQL or its parameters, so
    /// differently filtered results are never shared.
    /// </summary>
    public class MetaDataRepository : IMetaDataRepository
    {
        #region Private Fields

        /// <summary>
        /// Rows come from cpmetadata. mandatory ORs in the titledefinition flag. hidden is forced
        /// to '1' for the six Rest* fields when ServerSettings has time-entry restrictions off;
        /// otherwise it ORs md.hidden with td.unused. fieldcaption uses the first non-null of: the
        /// localized page content with one trailing colon removed ("Name:" becomes "Name"); a
        /// caption matched on entity+field (tdd1); on the field ending with a singular title item
        /// (tdd2); on an address item (tdd3); on a customer or project-type item (tdd4); and
        /// finally md.field itself. The text ends without a WHERE clause.
        /// </summary>
        private const string Query = @"
	   DECLARE @TimeEntryRestrictionsEnabled BIT = 0x0
        SELECT @TimeEntryRestrictionsEnabled = TimeEntryRestrictionsEnabled FROM ServerSettings WITH (NOLOCK)
        SELECT md.entity,
               md.field,
               md.pagecontentid,
               md.systemmandatory,
               Cast(md.mandatory | Isnull(td.mandatory,0) AS VARCHAR(1)) AS mandatory,
               md.noteditable,
               md.lockedafterentry,
               md.minimum,
               md.maximum,
               md.duplicatecheck,
               md.tablename,
               md.columnname,
               md.systemmaximum,
               md.fieldformat,
		     CASE WHEN @TimeEntryRestrictionsEnabled = 0 AND tcd.ColumnName IS NOT NULL THEN '1' ELSE
								Cast(md.hidden | Isnull(td.unused,0) AS VARCHAR(1)) END   AS hidden,
               md.multiselect,
               md.allowwf,
               md.resetwf,
               md.filteredconditionfield,
               md.historytracking,
               md.rowsnumber,
               md.createdby,
               md.createdon,
               md.updatedby,
               md.updatedon,
               md.boname,
               md.bopropertyname,
               md.metadatatype,
               md.systemreadonly,
               Isnull(CASE Right(Cast(Isnull(dbo.F_getstringlookup(@Language,pc.pagecontentid,@ITD),
                                             pc.contentshort) AS NVARCHAR(4000)),
                                 1) 
                        WHEN ':'
                        THEN Left(Cast(Isnull(dbo.F_getstringlookup(@Language,pc.pagecontentid,@ITD),
                                              pc.contentshort) AS NVARCHAR(4000)),
                                  Len(Cast(Isnull(dbo.F_getstringlookup(@Language,pc.pagecontentid,@ITD),
                                                  pc.contentshort) AS NVARCHAR(4000)))
                                    - 1)
                        ELSE Cast(Isnull(dbo.F_getstringlookup(@Language,pc.pagecontentid,@ITD),
                                         pc.contentshort) AS NVARCHAR(4000))
                      END,Isnull(CASE 
                                   WHEN (tdd1.bcustomcaption = 0x0
                                         AND tdd1.pagecontentid IS NOT NULL)
                                   THEN CASE 
                                          WHEN @ITD = 0x0
                                          THEN p1.contentshort
                                          ELSE Isnull(p1.contentitd,p1.contentshort)
                                        END
                                   ELSE tdd1.caption
                                 END,Isnull(CASE 
                                              WHEN (tdd2.bcustomcaption = 0x0
                                                    AND tdd2.pagecontentid IS NOT NULL)
                                              THEN CASE 
                                                     WHEN @ITD = 0x0
                                                     THEN p2.contentshort
                                                     ELSE Isnull(p2.contentitd,p2.contentshort)
                                                   END
                                              ELSE tdd2.caption
                                            END,Isnull(CASE 
                                                         WHEN (tdd3.bcustomcaption = 0x0
                                                               AND tdd3.pagecontentid IS NOT NULL)
                                                         THEN CASE 
                                                                WHEN @ITD = 0x0
                                                                THEN p3.contentshort
                                                                ELSE Isnull(p3.contentitd,p3.contentshort)
                                                              END
                                                         ELSE tdd3.caption
                                                       END,Isnull(CASE 
                                                                    WHEN (tdd4.bcustomcaption = 0x0
                                                                          AND tdd4.pagecontentid IS NOT NULL)
                                                                    THEN CASE 
                                                                           WHEN @ITD = 0x0
                                                                           THEN p4.contentshort
                                                                           ELSE Isnull(p4.contentitd,p4.contentshort)
                                                                         END
                                                                    ELSE tdd4.caption
                                                                  END,md.field))))) AS fieldcaption,
               md.FORMAT,
               md.ConditionalFilterFieldName
        FROM   cpmetadata md WITH (NOLOCK)
               LEFT OUTER JOIN titledefinition td WITH (NOLOCK)
                 ON Upper(md.entity
                            + md.field) = Upper(td.item)
               LEFT OUTER JOIN CPMetadata tcd WITH (NOLOCK)
                 ON Upper(tcd.entity + tcd.Field) = Upper(md.entity + md.Field)
					AND tcd.Field IN ('RestTimePlannedDates','RestTimePlannedEffort','RestTAPlannedDates','RestTAPlannedEffort','RestTaskPlannedDates','RestTaskPlannedEffort')
               LEFT OUTER JOIN titledefinitiondescription tdd1 WITH (NOLOCK)
                 ON Upper(md.entity
                            + md.field) = Upper(tdd1.item)
               LEFT OUTER JOIN titledefinitiondescription tdd2 WITH (NOLOCK)
                 ON md.field IS NOT NULL 
                    AND Upper(md.field) LIKE '%'
                                               + Upper(tdd2.item)
                    AND Upper(tdd2.titledefinitiontype) = 'SINGULARTITLE'
               LEFT OUTER JOIN titledefinitiondescription tdd3 WITH (NOLOCK)
                 ON Upper(Substring(md.field,5,4)) = Upper(Left(tdd3.item,4))
                    AND Upper(tdd3.titledefinitiontype) = 'ADDRESS'
                    AND Upper(Substring(md.field,4,1)) = Upper(Right(tdd3.item,1))
               LEFT OUTER JOIN titledefinitiondescription tdd4 WITH (NOLOCK)
                 ON (Upper(tdd4.titledefinitiontype) = 'CUSTOMER'
                      OR Upper(tdd4.titledefinitiontype) = 'CPPROJECTTYPE')
                    AND Upper(md.field) = Upper(tdd4.item)
               LEFT OUTER JOIN pagecontent pc WITH (NOLOCK)
                 ON md.pagecontentid = pc.pagecontentid
                    AND pc.LANGUAGE = @Language
               LEFT OUTER JOIN pagecontent p1 WITH (NOLOCK)
                 ON tdd1.pagecontentid = p1.pagecontentid
                    AND p1.LANGUAGE = @Language
               LEFT OUTER JOIN pagecontent p2 WITH (NOLOCK)
                 ON tdd2.pagecontentid = p2.pagecontentid
                    AND p2.LANGUAGE = @Language
               LEFT OUTER JOIN pagecontent p3 WITH (NOLOCK)
                 ON tdd3.pagecontentid = p3.pagecontentid
                    AND p3.LANGUAGE = @Language
               LEFT OUTER JOIN pagecontent p4 WITH (NOLOCK)
                 ON tdd4.pagecontentid = p4.pagecontentid
                    AND p4.LANGUAGE = @Language
                ";
        #endregion

        #region Implementation of IMetaDataRepository
        /// <summary>
        /// A cache hit returns the cached list without touching the database. Callers get the same
        /// list instance the cache holds only as far as MemCache returns it.
        /// </summary>
        public IEnumerable<MetaDataEntityDTO> Get(MetaDataEntityDTOFilter filter)
        {
            // With Language "en", ITDFlag "1", ApplicationType "G", BOName "RequestEntity" and an
            // empty BOPropertyName, the key is "en1G~RequestEntity~". ApplicationType is included
            // because BuildQuery filters differently for "G".
            var key = string.Format("{0}{1}{2}~{3}~{4}", filter.Language, filter.ITDFlag, filter.ApplicationType, filter.BOName, filter.BOPropertyName);

            // A null result is treated as a miss.
            var cache = MemCache<List<MetaDataEntityDTO>>.CacheGet(key, CacheRegion.Metadata, false, CacheSerializer.Json);

            if (cache != null)
            {
                return cache;
            }

            using (IDbConnection db = ConnectionFactory.GetConnection())
            {
                // Dapper binds @Language, @ITD, @BOName and @BOPropertyName from the same-named
                // properties of filter. The generated SQL and the parameters must therefore use
                // matching names.
                var query = db.Query<MetaDataEntityDTO>(BuildQuery(filter), filter);

                // The rows are materialized before the connection is disposed, so the cached list
                // no longer depends on the reader.
                cache = query.ToList();

                // Stored under the same key and region that CacheGet reads, so the next identical
                // filter is served from memory.
                cache.CachePut(key, CacheRegion.Metadata);
            }

            return cache;
        }
        #endregion Implementation of IMetaDataRepository

        #region Private Methods

        /// <summary>
        /// Returns Query plus exactly one WHERE clause. An empty string in BOName or BOPropertyName
        /// means that the value does not filter. The closing Opportunity field condition is added
        /// in every case.
        /// </summary>
        private static string BuildQuery(MetaDataEntityDTOFilter filter)
        {
            // Tracks whether a condition is already written, so the next one is prefixed with AND.
            bool hasClause = false;

            // Only the exact value "G" counts as a global application.
            bool isGlobalApp = filter.ApplicationType.Equals("G");

// ReSharper disable JoinDeclarationAndInitializer
            StringBuilder query;
// ReSharper restore JoinDeclarationAndInitializer

            query = new StringBuilder(3854);

            query.Append(Query);

            // At least one business-object filter is present. Its conditions come first, and the
            // Opportunity condition is ANDed after them.
            if (!filter.BOName.Equals(string.Empty) || !filter.BOPropertyName.Equals(string.Empty))
            {
                query.Append(" WHERE \n");

                if (!filter.BOName.Equals(string.Empty))
                {
                    query.Append(" md.BOName = @BOName \n");

                    hasClause = true;

                    // For a global application, RequestEntity properties in this list are left
                    // out, even when BOPropertyName asks for one of them.
                    if (isGlobalApp && filter.BOName.Equals("RequestEntity"))
                    {
                        query.Append("     AND md.BOPropertyName NOT IN ('Cause','Solution','ProductCost','ServicesCost','ExpenseCost','Effort','Suspend','DateRequired','RequestStatus','HelpDeskId','Responsible') \n");
                    }
                }

                if (!filter.BOPropertyName.Equals(string.Empty))
                {
                    if (hasClause)
                    {
                        query.Append("   AND ");
                    }

                    query.Append("md.BOPropertyName = @BOPropertyName \n");

                    hasClause = true;
                }

                // Both filter branches set hasClause, so here it joins the Opportunity condition
                // to whatever came before.
                if (hasClause)
                {
                    query.Append("   AND ");
                }

                // The CASE makes md.Field compare against '' for a single Opportunity field, which
                // drops that row. AwardedTo is dropped when ITD is set, and PrimaryObjective
                // otherwise. For example, Entity 'Opportunity' with Field 'AwardedTo' and ITD true
                // becomes 'AwardedTo' = '', which is false. Any other field compares equal to
                // itself and is kept.
                if (filter.ITD)
                {
                    query.Append(" md.Field = CASE WHEN md.Entity = 'Opportunity' AND md.Field = 'AwardedTo' THEN '' ELSE md.Field END \n");
                }
                else
                {
                    query.Append(" md.Field = CASE WHEN md.Entity = 'Opportunity' AND md.Field = 'PrimaryObjective' THEN '' ELSE md.Field END \n");
                }

            }
            else
            {
                // With no business-object filter, the Opportunity field condition is the only
                // filter, so every entity's metadata is returned apart from the one dropped field.
                query.Append(" WHERE \n");

                if (filter.ITD)
                {
                    query.Append(" md.Field = CASE WHEN md.Entity = 'Opportunity' AND md.Field = 'AwardedTo' THEN '' ELSE md.Field END \n");
                }
                else
                {
                    query.Append(" md.Field = CASE WHEN md.Entity = 'Opportunity' AND md.Field = 'PrimaryObjective' THEN '' ELSE md.Field END \n");
                }
            }

            // The parameter values stay out of the SQL text, so only the filter's shape changes
            // the statement.
            return query.ToString();
        }

        #endregion Private Methods
    }
}
