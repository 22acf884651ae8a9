/*
 * Loads the skill catalogue (categories, their skills and each skill's competencies) from three
 * result sets of one batched query and nests them into a tree of SkillCategoryDTO objects. The
 * finished tree is stored in the memory cache as JSON under a fixed key and region. Later calls
 * that find it there return it without touching the database.
 */
namespace Albezo.BusinessServices.Repositories.Qualification
{
    using Albezo.CommonServices.CPCache;
    using Albezo.CommonServices.Framework;
    using Dapper;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Threading.Tasks;

    public class QualificationRepository : IQualificationRepository
    {
        /// <summary>
        /// Three SELECTs run as one batch, and their order must match the Read calls below. Only
        /// rows with Deleted = 0x0 are returned. NOLOCK lets the reads skip waiting on locks, at
        /// the cost of possibly seeing uncommitted rows.
        /// </summary>
        private const string QualificationsQuery = @"
SELECT Code SkillCategoryId,
    [Name] AS SkillCategoryName 
FROM SkillCategory WITH (NOLOCK)
WHERE Deleted = 0x0
ORDER BY SkillCategoryName;
SELECT SkillCode SkillId,
    [Name] AS SkillName,
    SkillCategoryCode SkillCategoryId
FROM Skill WITH (NOLOCK)
WHERE Deleted = 0x0
ORDER BY SkillCategoryId, SkillName;
SELECT Code SkillCompetencyId,
    [Name] AS SkillCompetencyName,
    SkillCode SkillId
FROM SkillCompetency WITH (NOLOCK)
WHERE Deleted = 0x0
ORDER BY SkillId, SkillCompetencyName;
";

        private readonly IConnectionProvider _connectionProvider;

        public QualificationRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException("connectionProvider");
        }

        public async Task<IEnumerable<SkillCategoryDTO>> GetAsync(IExecutionContext executionContext)
        {
            if (executionContext == null)
                throw new ArgumentNullException(nameof(executionContext));

            // A cache hit returns the stored tree as is, with no check against the database.
            var dto = MemCache<List<SkillCategoryDTO>>.CacheGet(CacheKeys.Qualifications, CacheRegion.Qualifications, false, CacheSerializer.Json);

            if (dto != null)
                return dto;

            using (var connection = ConnectionFactory.GetConnection())
            {
                using (var resultSet = await connection.QueryMultipleAsync(QualificationsQuery).ConfigureAwait(false))
                {
                    var result = resultSet.Read<SkillCategoryDTO>().ToList();
                    var skills = resultSet.Read<SkillDTO>().ToList();

                    // When there are no skills, the competency result set is never read and every
                    // category keeps its initial empty Skills list.
                    if (skills.Any())
                    {
                        var competencies = resultSet.Read<SkillCompetencyDTO>().ToList();

                        if (competencies.Any())
                        {
                            // Each skill gets the competencies whose SkillId matches its own. For
                            // example, competencies with SkillIds A, A and B give skill A two
                            // entries and skill B one.
                            skills = skills.Select(x =>
                            {
                                x.SkillCompetencies = competencies.Where(y => y.SkillId == x.SkillId).ToList();
                                return x;
                            }).ToList();
                        }

                        result = result.Select(r =>
                        {
                            // Categories are matched to skills by SkillCategoryId the same way, so
                            // a category with no matching skills gets an empty list.
                            r.Skills = skills.Where(s => s.SkillCategoryId == r.SkillCategoryId).ToList();
                            return r;
                        }).ToList();
                    }

                    // After a database read, the assembled list is cached before it is returned,
                    // so the next call can be served from the cache.
                    result.CachePut(CacheKeys.Qualifications, CacheRegion.Qualifications, null, false, false, CacheSerializer.Json);
                    return result ?? Enumerable.Empty<SkillCategoryDTO>();
                }
            }
        }
    }
}
