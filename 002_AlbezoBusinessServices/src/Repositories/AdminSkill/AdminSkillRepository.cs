/*
 * Reads and writes skill categories, skills and their competencies in SQL Server through Dapper.
 * It keeps one combined snapshot of all three in a shared cache under the Skills key. Every lookup
 * goes through Get, which either returns that cached snapshot or reloads all three tables in one
 * batched query. The reload links competencies and categories to their skills, drops soft-deleted
 * rows unless asked to keep them, and writes the result back to the cache. Add and update methods
 * write a row, then clear _getFromCache so the next lookup reloads and recaches. Delete methods
 * set Deleted instead of removing rows, and set _getDeleted so the reread still finds the row they
 * just marked.
 */
namespace Albezo.BusinessServices.Repositories.AdminSkill
{
    using System;
    using System.Data;
    using System.Linq;
    using System.Transactions;

    using Albezo.CommonServices.CPCache;
    using Albezo.CommonServices.Framework;
    using Albezo.WebApi.Models;
    using Albezo.WebApi.Models.AdminSkill;

    using Dapper;


    /// <summary>
    /// The admin skill repository.
    /// </summary>
    public class AdminSkillRepository : IAdminSkillRepository
    {
        #region Constant Fields

        /// <summary>
        /// The default serializer. <seealso cref="CacheSerializer"/>
        /// </summary>
        private const CacheSerializer DefaultSerializer = CacheSerializer.Json;

        /// <summary>
        /// Query to select skills.
        /// </summary>
        private const string SelectSkillsQuery =
            "SELECT s.SkillCode,\r\n       s.Name,\r\n       s.Description,\r\n       s.SkillCategoryCode CategoryId,\r\n       s.CreatedOn,\r\n       s.CreatedBy CreatedById,\r\n       c.FullName CreatedByName,\r\n       s.UpdatedOn,\r\n       s.UpdatedBy UpdatedById,\r\n       u.FullName UpdatedByName,\r\n       s.Deleted\r\nFROM Skill s WITH (NOLOCK)\r\n     INNER JOIN SkillCategory sc WITH (NOLOCK) ON s.SkillCategoryCode = sc.Code\r\n     INNER JOIN Resources c WITH (NOLOCK) ON s.CreatedBy = c.ResourceId\r\n     LEFT JOIN Resources u WITH (NOLOCK) ON s.UpdatedBy = u.ResourceId\r\nORDER BY s.Name;";

        /// <summary>
        /// Query to select categories.
        /// </summary>
        private const string SelectCategoriesQuery =
            "SELECT s.Code,\r\n       s.Name,\r\n       s.Description,\r\n       s.CreatedOn,\r\n       s.CreatedBy CreatedById,\r\n       c.FullName CreatedByName,\r\n       s.UpdatedOn,\r\n       s.UpdatedBy UpdatedById,\r\n       u.FullName UpdatedByName,\r\n       s.Deleted\r\nFROM SkillCategory s WITH (NOLOCK)\r\n     INNER JOIN Resources c WITH (NOLOCK) ON s.CreatedBy = c.ResourceId\r\n     LEFT JOIN Resources u WITH (NOLOCK) ON s.UpdatedBy = u.ResourceId\r\nORDER BY s.Name;";

        /// <summary>
        /// Query to select competencies.
        /// </summary>
        private const string SelectCompetenciesQuery =
            "SELECT sc.Code AS CompetencyId,\r\n       sc.Name AS CompetencyName,\r\n       sc.Description AS CompetencyDesc,\r\n       sc.SkillCode AS SkillId,\r\n       s.Name AS SkillName,\r\n       cat.Code AS CategoryId,\r\n       cat.Name AS CategoryName,\r\n       sc.CreatedOn,\r\n       sc.CreatedBy CreatedById,\r\n       c.FullName CreatedByName,\r\n       sc.UpdatedOn,\r\n       sc.UpdatedBy UpdatedById,\r\n       u.FullName UpdatedByName,\r\n       sc.Deleted\r\nFROM Skill s WITH (NOLOCK)\r\n     INNER JOIN SkillCompetency sc WITH (NOLOCK) ON s.SkillCode = sc.SkillCode\r\n     INNER JOIN SkillCategory cat WITH (NOLOCK) ON s.SkillCategoryCode = cat.Code\r\n     INNER JOIN Resources c WITH (NOLOCK) ON sc.CreatedBy = c.ResourceId\r\n     LEFT JOIN Resources u WITH (NOLOCK) ON sc.UpdatedBy = u.ResourceId\r\nORDER BY sc.SkillCode, sc.Name;";

        /// <summary>
        /// The insert skill query.
        /// </summary>
        private const string InsertSkillQuery =
            "INSERT INTO Skill\r\n(SkillCategoryCode,\r\n SkillCode,\r\n Name,\r\n Description,\r\n CreatedOn,\r\n CreatedBy,\r\n Deleted\r\n)\r\nVALUES\r\n(@SkillCategoryId,\r\n @SkillId,\r\n @SkillName,\r\n @SkillDescription,\r\n GETDATE(),\r\n @CreatedById,\r\n 0x0\r\n);";

        /// <summary>
        /// The insert category query.
        /// </summary>
        private const string InsertCategoryQuery =
            "INSERT INTO SkillCategory\r\n(Code,\r\n Name,\r\n Description,\r\n CreatedOn,\r\n CreatedBy,\r\n Deleted\r\n)\r\nVALUES\r\n(@SkillCategoryId,\r\n @CatName,\r\n @CatDescription,\r\n GETDATE(),\r\n @CreatedById,\r\n 0x0\r\n);";

        /// <summary>
        /// The insert competency query.
        /// </summary>
        private const string InsertCompetencyQuery =
            "INSERT INTO SkillCompetency\r\n(SkillCategoryCode,\r\n SkillCode,\r\n Code,\r\n Name,\r\n Description,\r\n CreatedOn,\r\n CreatedBy,\r\n Deleted\r\n)\r\nSELECT\r\n s.SkillCategoryCode,\r\n @SkillId,\r\n @CompetencyId,\r\n @CompName,\r\n @CompDescription,\r\n GETDATE(),\r\n @CreatedById,\r\n 0x0\r\nFROM Skill s WITH(NOLOCK)\r\nWHERE s.SkillCode = @SkillId;";

        /// <summary>
        /// Sql Query to update a skill.
        /// </summary>
        private const string UpdateSkillQuery =
            "UPDATE Skill\r\n  SET\r\n      Name = @Name,\r\n      Description = @Description,\r\n      UpdatedOn = GETDATE(),\r\n      UpdatedBy = @UpdatedBy\r\nWHERE SkillCode = @SkillCode\r\n      AND Deleted = 0x0;";

        /// <summary>
        /// Sql Query to update a category.
        /// </summary>
        private const string UpdateCategoryQuery =
            "UPDATE SkillCategory\r\n  SET\r\n      Name = @Name,\r\n      Description = @Description,\r\n      UpdatedOn = GETDATE(),\r\n      UpdatedBy = @UpdatedById\r\nWHERE Code = @CategoryCode\r\n      AND Deleted = 0x0;";

        /// <summary>
        /// Sql Query to update a competency.
        /// </summary>
        private const string UpdateCompetencyQuery =
            "UPDATE SkillCompetency\r\n  SET\r\n      Name = @Name,\r\n      Description = @Description,\r\n      UpdatedOn = GETDATE(),\r\n      UpdatedBy = @UpdatedById\r\nWHERE Code = @CompetencyId\r\n      AND Deleted = 0x0;";

        /// <summary>
        /// The delete query.
        /// </summary>
        private const string DeleteQuery = "UPDATE {0}\r\n  SET\r\n      Deleted = 0x1, \r\n      UpdatedOn = GETDATE(), \r\n      UpdatedBy = {1}\r\nWHERE {2}\r\n      AND Deleted = 0x0;";

        /// <summary>
        /// The cache region.
        /// </summary>
        private const CacheRegion CacheRegion = Albezo.CommonServices.CPCache.CacheRegion.Default;

        #endregion

        #region Fields

        /// <summary>
        /// The value that indicates should we pull data from cache or from the database
        /// </summary>
        private bool _getFromCache = true;

        #endregion

        #region Methods

        /// <summary>
        /// Add skill category to database and return added skill category
        /// </summary>
        /// <param name="entity">
        /// <see cref="AdminSkillCategoryModel"/>
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillCategoryModel"/>
        /// </returns>
        public AdminSkillCategoryModel AddCategory(AdminSkillCategoryModel entity)
        {
            // A null entity returns null without touching the database or the cache.
            if (entity == null)
            {
                return null;
            }

            // Dapper binds the anonymous object by property name, so these names must match the
            // placeholders of InsertCategoryQuery; CreatedBy must be non-null because its Id is
            // read here.
            var parameters = new
            {
                entity.SkillCategoryId,
                CatName = entity.Name,
                CatDescription = entity.Description,
                CreatedById = entity.CreatedBy.Id
            };

            using (var conn = ConnectionFactory.GetConnection())
            {
                // The insert takes CreatedOn from the server clock and sets Deleted to 0, so the
                // new row counts as active.
                conn.Execute(InsertCategoryQuery, parameters);
            }

            // The cached snapshot predates the insert, so the next Get is told to skip it;
            // GetSkillCat then reloads from the database, and that reload also writes the fresh
            // snapshot back to the cache.
            _getFromCache = false;
            var result = this.GetSkillCat(entity.SkillCategoryId);

            // The category name-value list and the qualifications entry in the SkillOptionSettings
            // region depend on this data, so they are evicted after the reload.
            MemCache.CacheRemove(CacheKeys.SkillCategoriesNameValueList, CacheRegion, forceGlobalFlush: true);
            MemCache.CacheRemove(CacheKeys.Qualifications, CacheRegion.SkillOptionSettings, forceGlobalFlush: true);

            return result;
        }

        /// <summary>
        /// Add skill competency to database and return added skill competency
        /// </summary>
        /// <param name="entity">
        /// <see cref="AdminSkillCompetencyModel"/>
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillCompetencyModel"/>
        /// </returns>
        public AdminSkillCompetencyModel AddCompetency(AdminSkillCompetencyModel entity)
        {
            // Null input yields null, as in the other add methods.
            if (entity == null)
            {
                return null;
            }

            // SkillId is an identity model here, so its Id is what reaches @SkillId; no category
            // code is passed because the insert copies it from the parent skill row.
            var parameters = new { SkillId = entity.SkillId.Id, entity.CompetencyId, CompName = entity.Name, CompDescription = entity.Description, CreatedById = entity.CreatedBy.Id };

            using (var conn = ConnectionFactory.GetConnection())
            {
                // The INSERT ... SELECT takes SkillCategoryCode from the Skill row matching
                // @SkillId, so the parent skill must already exist; with no matching skill the
                // statement inserts zero rows.
                conn.Execute(InsertCompetencyQuery, parameters);
            }

            _getFromCache = false;
            // GetSkillComp searches the competencies of every skill in the reloaded snapshot.
            var result = this.GetSkillComp(entity.CompetencyId);

            // The competency list is cached per category and skill, with both ids appended to the
            // key, so only the list for the parent skill is evicted.
            MemCache.CacheRemove(CacheKeys.SkillCompetencyNameValueList + result.SkillCategoryId.Id + result.SkillId.Id,
                CacheRegion, forceGlobalFlush: true);

            MemCache.CacheRemove(CacheKeys.Qualifications, CacheRegion.SkillOptionSettings, forceGlobalFlush: true);

            return result;
        }

        /// <summary>
        /// Add skill to database and return added skill
        /// </summary>
        /// <param name="entity">
        /// <see cref="AdminSkillModel"/>
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillModel"/>
        /// </returns>
        public AdminSkillModel AddSkill(AdminSkillModel entity)
        {
            if (entity == null)
            {
                return null;
            }

            // The category id comes from the nested Category model, while the skill's own id and
            // texts come from the entity itself.
            var parameters = new { SkillCategoryId = entity.Category.SkillCategoryId, entity.SkillId, SkillName = entity.Name, SkillDescription = entity.Description, CreatedById = entity.CreatedBy.Id};

            using (var conn = ConnectionFactory.GetConnection())
            {
                // The skill row goes in before its competencies, because each competency insert
                // reads SkillCategoryCode from this row.
                conn.Execute(InsertSkillQuery, parameters);
            }

            // Each competency goes through AddCompetency, and its own SkillId decides the parent
            // row. Every call reloads the snapshot and evicts caches, so a skill with three
            // competencies causes three reloads before the final one below.
            foreach (var competency in entity.Competencies)
            {
                this.AddCompetency(competency);
            }

            _getFromCache = false;
            // The last reload picks up the skill together with its competencies and resolves its
            // Category from the reloaded categories.
            var result = this.GetSkill(entity.SkillId);

            // Evicts the skill list for this category (category id appended to the key) and the
            // function skill list.
            MemCache.CacheRemove(new[] { CacheKeys.SkillNameValueList + result.Category.SkillCategoryId, CacheKeys.FunctionSkillNameValueList },
                CacheRegion, forceGlobalFlush: true);

            MemCache.CacheRemove(CacheKeys.Qualifications, CacheRegion.SkillOptionSettings, forceGlobalFlush: true);

            return result;
        }

        /// <summary>
        /// Marks a skill category as deleted in database and returns cached skill categories after updation
        /// </summary>
        /// <param name="catId">
        /// Skill category id.
        /// </param>
        /// <param name="resourceId">
        /// The resources Id.
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillCategoryModel"/>
        /// </returns>
        public AdminSkillCategoryModel DeleteCategory(Guid catId, Guid resourceId)
        {
            // An empty id short-circuits to null.
            if (catId == Guid.Empty)
            {
                return null;
            }

            // The category must be among the active rows; an unknown or already deleted category
            // returns null and nothing is written.
            var catEntity = this.GetSkillCat(catId);

            if (catEntity == null)
            {
                return null;
            }

            // DynamicParameters is needed because the number of parameters depends on how many
            // skills and competencies the category holds.
            var parameters = new DynamicParameters();
            parameters.Add("ResourceId", resourceId);
            // index is shared by competencies and skills, so every generated parameter name is
            // unique across the batch. For skill A with two competencies and skill B with one, A's
            // competencies get @Code0 and @Code1, A gets @Code2, B's competency @Code3 and B
            // @Code4.
            var index = 0;
            // Starting from null works with += and the later concatenation, since C# treats a null
            // string operand as empty; a category with no skills sends only the category
            // statement.
            string deleteQuery = null;

            // Only skills active in the current snapshot are cascaded, so rows already deleted
            // keep their earlier UpdatedOn and UpdatedBy.
            foreach (var skill in this.Get().Skills.Where(x => x.Category.SkillCategoryId == catId))
            {
                foreach (var comp in skill.Competencies)
                {
                    // Each statement is DeleteQuery filled with the table, the shared @ResourceId
                    // and a WHERE clause; its Deleted = 0 condition leaves an already marked row
                    // untouched.
                    deleteQuery += string.Format(DeleteQuery, "SkillCompetency", "@ResourceId",
                        string.Format("Code = @Code{0}", index));
                    parameters.Add("Code" + index++, comp.CompetencyId);
                }

                // The skill's own statement follows its competencies and takes the next index.
                deleteQuery += string.Format(DeleteQuery, "Skill", "@ResourceId", string.Format("SkillCode = @Code{0}", index));
                parameters.Add("Code" + index++, skill.SkillId);
            }

            parameters.Add("CategoryId", catId);

            using (var conn = ConnectionFactory.GetConnection())
            {
                // All child statements and the category statement, which comes last, run in one
                // Execute call as a single batch.
                conn.Execute(deleteQuery + string.Format(DeleteQuery, "SkillCategory", "@ResourceId",
                                 "Code = @CategoryId"), parameters);
            }

            // Loading with deleted rows included lets GetSkillCat find the category now marked
            // deleted, so the caller gets it back with Deleted set; a filtered load would return
            // null here.
            _getDeleted = true;
            catEntity = this.GetSkillCat(catId);

            // The reread cached an unfiltered snapshot under the Skills key, so that key is
            // evicted along with the name-value lists; otherwise later lookups would see deleted
            // rows.
            MemCache.CacheRemove(new[] { CacheKeys.Skills, CacheKeys.SkillCategoriesNameValueList, CacheKeys.SkillNameValueList + catId, CacheKeys.FunctionSkillNameValueList }, CacheRegion, forceGlobalFlush: true);
            MemCache.CacheRemove(CacheKeys.Qualifications, CacheRegion.SkillOptionSettings, forceGlobalFlush: true);

            return catEntity;
        }

        /// <summary>
        /// Marks a skill competency as deleted in database and returns cached skill competency after updation
        /// </summary>
        /// <param name="compId">
        /// The competence identifier.
        /// </param>
        /// <param name="resourceId">
        /// The resources Id.
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillCompetencyModel"/>
        /// </returns>
        public AdminSkillCompetencyModel DeleteCompetency(Guid compId, Guid resourceId)
        {
            // An empty id returns null before any lookup.
            if (compId == Guid.Empty)
            {
                return null;
            }

            // Only an active competency can be deleted; unknown or already deleted ids return
            // null.
            var compEntity = this.GetSkillComp(compId);
            if (compEntity == null)
            {
                return null;
            }
            
            using (var conn = ConnectionFactory.GetConnection())
            {
                // One statement marks the competency deleted and stamps UpdatedOn and UpdatedBy.
                conn.Execute(string.Format(DeleteQuery, "SkillCompetency", "@ResourceId",
                    "Code = @CompetencyId"), new { ResourceId = resourceId, CompetencyId = compId });
            }

            // The reread keeps deleted rows, so the just-marked competency is returned and its
            // skill and category ids are available for the cache key below.
            _getDeleted = true;
            compEntity = this.GetSkillComp(compId);

            // Evicting Skills removes the unfiltered snapshot cached by the reread.
            MemCache.CacheRemove(new[] { CacheKeys.Skills, CacheKeys.SkillCompetencyNameValueList + compEntity.SkillCategoryId.Id + compEntity.SkillId.Id },
                CacheRegion, forceGlobalFlush: true);

            MemCache.CacheRemove(CacheKeys.Qualifications, CacheRegion.SkillOptionSettings, forceGlobalFlush: true);

            return compEntity;
        }

        /// <summary>
        /// Marks a skill as deleted in database and returns cached skill after updation
        /// </summary>
        /// <param name="skillId">
        /// The skill Id.
        /// </param>
        /// <param name="resourceId">
        /// The resources Id.
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillModel"/>
        /// </returns>
        public AdminSkillModel DeleteSkill(Guid skillId, Guid resourceId)
        {
            if (skillId == Guid.Empty)
            {
                return null;
            }

            // Only an active skill can be deleted; an unknown or already deleted id returns null.
            var skillEntity = this.GetSkill(skillId);
            if (skillEntity == null)
            {
                return null;
            }
            var parameters = new DynamicParameters();
            parameters.Add("ResourceId", resourceId);
            string deleteQuery = null;
            // These are the skill's active competencies. Each gets its own parameter numbered from
            // 0, so two competencies use @Code0 and @Code1, while the skill statement uses
            // @SkillId.
            if (skillEntity.Competencies.Count > 0)
            {
                var index = 0;
                foreach (var comp in skillEntity.Competencies)
                {
                    deleteQuery += string.Format(DeleteQuery, "SkillCompetency", "@ResourceId",
                        string.Format("Code = @Code{0}", index));
                    parameters.Add("Code" + index++, comp.CompetencyId);
                }
            }

            parameters.Add("SkillId", skillId);

            using (var conn = ConnectionFactory.GetConnection())
            {
                // Competency statements and the skill statement run together as one batch, skill
                // last.
                conn.Execute(deleteQuery + string.Format(DeleteQuery, "Skill", "@ResourceId", "SkillCode = @SkillId"), parameters);
            }

            _getDeleted = true;
            // As in the other deletes, the reread includes deleted rows so the marked skill is
            // returned with its category still attached.
            skillEntity = this.GetSkill(skillId);

            // Skills is evicted because the reread cached deleted rows; the category's skill list
            // and the function skill list follow.
            MemCache.CacheRemove(new[] { CacheKeys.Skills, CacheKeys.SkillNameValueList + skillEntity.Category.SkillCategoryId, CacheKeys.FunctionSkillNameValueList },
                CacheRegion, forceGlobalFlush: true);

            MemCache.CacheRemove(CacheKeys.Qualifications, CacheRegion.SkillOptionSettings, forceGlobalFlush: true);

            return skillEntity;
        }

        /// <summary>
        /// Gets skills from cache or from database if not exists on the cache
        /// </summary>
        /// <returns>
        /// <see cref="AdminSkillsModel"/>
        /// </returns>
        public AdminSkillsModel Get()
        {
            // _getDeleted takes priority: while it is set the cache is bypassed even if
            // _getFromCache is true, because the cached snapshot has deleted rows filtered out.
            if (!_getDeleted)
            {
                if (_getFromCache)
                {
                    // A cache miss falls through to the database load.
                    var cachedSkills = MemCache<AdminSkillsModel>.CacheGet(CacheKeys.Skills, CacheRegion, false, DefaultSerializer);

                    if (cachedSkills != null)
                    {
                        return cachedSkills;
                    }
                }
            }

            // The scope is created with Suppress, so this read does not enlist in any transaction
            // the caller has open.
            using (ConnectionFactory.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (var conn = ConnectionFactory.GetConnection())
                {
                    // The three SELECTs run as one batch, and the Read calls below must consume
                    // the result sets in concatenation order: categories, competencies, then
                    // skills.
                    using (var results = conn.QueryMultiple(SelectCategoriesQuery + SelectCompetenciesQuery + SelectSkillsQuery))
                    {
                        // Categories are keyed by Code; ToDictionary throws if two rows share a
                        // Code.
                        var skillCategories = results.Read().ToDictionary(
                            x => (Guid)x.Code,
                            x =>
                                new AdminSkillCategoryModel
                                {
                                    SkillCategoryId = (Guid)x.Code,
                                    Name = (string)x.Name,
                                    Description = x.Description,
                                    CreatedOn = x.CreatedOn,
                                    CreatedBy = new IdentityModel<Guid> { Id = (Guid)x.CreatedById, Name = x.CreatedByName },
                                    UpdatedOn = x.UpdatedOn,
                                    UpdatedBy = new IdentityModel<Guid?> { Id = (Guid?)x.UpdatedById, Name = x.UpdatedByName },
                                    Deleted = x.Deleted,
                                });

                        // With no categories at all, null is returned before the other result sets
                        // are read, leaving the cache and both flags as they were.
                        if (!skillCategories.Any())
                        {
                            return null;
                        }

                        // Competencies are grouped by skill id. A lookup yields an empty sequence
                        // for a key it lacks, so a skill with no competencies gets an empty list
                        // without a null check.
                        var skillCompetencies = results.Read().ToLookup(
                            x => (Guid)x.SkillId,
                            x =>
                                new AdminSkillCompetencyModel
                                {
                                    CompetencyId = x.CompetencyId,
                                    Name = x.CompetencyName,
                                    Description = x.CompetencyDesc,
                                    SkillId = new IdentityModel<Guid> { Id = x.SkillId, Name = x.SkillName },
                                    SkillCategoryId = new IdentityModel<Guid> { Id = x.CategoryId, Name = x.CategoryName },
                                    CreatedOn = x.CreatedOn,
                                    CreatedBy = new IdentityModel<Guid> { Id = (Guid)x.CreatedById, Name = x.CreatedByName },
                                    UpdatedOn = x.UpdatedOn,
                                    UpdatedBy = new IdentityModel<Guid?> { Id = (Guid?)x.UpdatedById, Name = x.UpdatedByName },
                                    Deleted = x.Deleted
                                });

                        // Each skill's Category is matched by id from the loaded categories, and
                        // SingleOrDefault leaves it null if none matches. At this point all three
                        // lists still include deleted rows.
                        var skills = results.Read().Select(
                            x =>
                                new AdminSkillModel
                                {
                                    SkillId = (Guid)x.SkillCode,
                                    Name = (string)x.Name,
                                    Description = x.Description,
                                    CreatedOn = x.CreatedOn,
                                    CreatedBy = new IdentityModel<Guid> { Id = (Guid)x.CreatedById, Name = x.CreatedByName },
                                    UpdatedOn = x.UpdatedOn,
                                    UpdatedBy = new IdentityModel<Guid?> { Id = (Guid?)x.UpdatedById, Name = x.UpdatedByName },
                                    Category = skillCategories.Values.SingleOrDefault(y => y.SkillCategoryId == x.CategoryId),
                                    Competencies = skillCompetencies[(Guid)x.SkillCode].ToList(),
                                    Deleted = x.Deleted
                                })
                            .ToList();

                        // Unless deleted rows were requested, deleted categories and skills are
                        // dropped, and then deleted competencies are dropped from each remaining
                        // skill.
                        if (!_getDeleted)
                        {
                            skillCategories = skillCategories.Values.Where(x => x.Deleted == false).ToDictionary(x => x.SkillCategoryId, x => x);
                            skills = skills.Where(x => x.Deleted == false).ToList();

                            foreach (var skill in skills)
                            {
                                skill.Competencies = skill.Competencies.Where(x => x.Deleted == false).ToList();
                            }
                        }

                        // Only the surviving categories go into Categories, while Skills carries
                        // the skill list passed to the constructor.
                        var result = new AdminSkillsModel(skills) { Categories = skillCategories.Values.ToList() };

                        // The result is cached whether or not deleted rows were kept, which is why
                        // the delete methods evict the Skills key afterwards.
                        result.CachePut(CacheKeys.Skills, CacheRegion);
                        // Both flags are reset only after a successful load, so each bypass
                        // applies to a single load.
                        _getFromCache = true;
                        _getDeleted = false;
                        return result;
                    }
                }
            }
        }

        /// <summary>
        /// When set, the next Get loads from the database and keeps soft-deleted rows; when
        /// _getFromCache is cleared, it only forces a reload. Both are instance state set by one
        /// method and reset inside Get, so a set and its following lookup must run in that order on
        /// the same instance.
        /// </summary>
        bool _getDeleted;

        /// <summary>
        /// Get skill from cached skills based on skill id
        /// </summary>
        /// <param name="skillId">
        /// The skill identifier.
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillModel"/>
        /// </returns>
        public AdminSkillModel GetSkill(Guid skillId)
        {
            // SingleOrDefault returns null when no skill matches and throws if the snapshot holds
            // two skills with the same id.
            return this.Get().Skills.SingleOrDefault(x => x.SkillId == skillId);
        }

        /// <summary>
        /// Get skill category from cached skill categories based on skill category id
        /// </summary>
        /// <param name="catId">
        /// The category id.
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillCategoryModel"/>
        /// </returns>
        public AdminSkillCategoryModel GetSkillCat(Guid catId)
        {
            // Categories come from the same snapshot as skills, so this can be served from the
            // cache unless a flag forced a reload.
            return this.Get().Categories.SingleOrDefault(x => x.SkillCategoryId == catId);
        }

        /// <summary>
        /// Get skill competency from cached skill competencies based on skill competency id
        /// </summary>
        /// <param name="compId">
        /// The competence id
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillCompetencyModel"/>
        /// </returns>
        public AdminSkillCompetencyModel GetSkillComp(Guid compId)
        {
            // Competencies are reachable only through their skills, so one whose skill is missing
            // from the snapshot, such as a deleted skill in a filtered load, is not found.
            return this.Get().Skills.SelectMany(x => x.Competencies).SingleOrDefault(x => x.CompetencyId == compId);
        }

        /// <summary>
        /// Updates skill category in database and return updated skill category
        /// </summary>
        /// <param name="entity">
        /// <see cref="AdminSkillCategoryModel"/>
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillCategoryModel"/>
        /// </returns>
        public AdminSkillCategoryModel UpdateCategory(AdminSkillCategoryModel entity)
        {
            // A null entity returns null without any write.
            if (entity == null)
            {
                return null;
            }

            // CategoryCode and UpdatedById match the placeholders in UpdateCategoryQuery.
            var parameters = new { CategoryCode = entity.SkillCategoryId, entity.Name, entity.Description, UpdatedById = entity.UpdatedBy.Id };

            using (var conn = ConnectionFactory.GetConnection())
            {
                // Only a row whose Deleted flag is 0 is changed; for a deleted or unknown category
                // no row changes and the reload below returns null.
                conn.Execute(UpdateCategoryQuery, parameters);
            }

            _getFromCache = false;
            // The reload makes the updated name, description and UpdatedOn visible and recaches
            // the snapshot.
            var result = this.GetSkillCat(entity.SkillCategoryId);

            MemCache.CacheRemove(CacheKeys.SkillCategoriesNameValueList, CacheRegion, forceGlobalFlush: true);
            MemCache.CacheRemove(CacheKeys.Qualifications, CacheRegion.SkillOptionSettings, forceGlobalFlush: true);

            return result;
        }

        /// <summary>
        /// Updates skill competency in database and return updated skill competency
        /// </summary>
        /// <param name="entity">
        /// <see cref="AdminSkillCompetencyModel"/>
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillCompetencyModel"/>
        /// </returns>
        public AdminSkillCompetencyModel UpdateCompetency(AdminSkillCompetencyModel entity)
        {
            if (entity == null)
            {
                return null;
            }

            // The property names must match UpdateCompetencyQuery's placeholders, including
            // UpdatedById.
            var parameters = new { CompetencyId = entity.CompetencyId, Name = entity.Name, Description = entity.Description, UpdatedById = entity.UpdatedBy.Id };

            using (var conn = ConnectionFactory.GetConnection())
            {
                // The WHERE clause restricts the update to a competency not marked deleted.
                conn.Execute(UpdateCompetencyQuery, parameters);
            }

            _getFromCache = false;
            // Reloading picks up the change, and the returned competency supplies the category and
            // skill ids for the cache key.
            var result = this.GetSkillComp(entity.CompetencyId);

            // Only the competency list for this category and skill pair is evicted.
            MemCache.CacheRemove(CacheKeys.SkillCompetencyNameValueList + result.SkillCategoryId.Id + result.SkillId.Id,
                CacheRegion, forceGlobalFlush: true);

            MemCache.CacheRemove(CacheKeys.Qualifications, CacheRegion.SkillOptionSettings, forceGlobalFlush: true);

            return result;
        }

        /// <summary>
        /// Updates skill in database and return updated skill
        /// </summary>
        /// <param name="entity">
        /// <see cref="AdminSkillModel"/>
        /// </param>
        /// <returns>
        /// <see cref="AdminSkillModel"/>
        /// </returns>
        public AdminSkillModel UpdateSkill(AdminSkillModel entity)
        {
            if (entity == null)
            {
                return null;
            }

            // The parameter is named UpdatedBy to match the @UpdatedBy placeholder of
            // UpdateSkillQuery, whereas the category and competency updates use UpdatedById.
            var parameters = new { SkillCode = entity.SkillId, Name = entity.Name, Description = entity.Description, UpdatedBy = entity.UpdatedBy.Id };

            using (var conn = ConnectionFactory.GetConnection())
            {
                // As with the other updates, a skill already marked deleted is not changed.
                conn.Execute(UpdateSkillQuery, parameters);
            }

            _getFromCache = false;
            // The reload returns the updated skill and recaches the snapshot, so Skills needs no
            // eviction here.
            var result = this.GetSkill(entity.SkillId);


            // The skill's category id picks which skill list to evict; the function skill list is
            // evicted too.
            MemCache.CacheRemove(new[] { CacheKeys.SkillNameValueList + result.Category.SkillCategoryId, CacheKeys.FunctionSkillNameValueList },
                CacheRegion, forceGlobalFlush: true);

            MemCache.CacheRemove(CacheKeys.Qualifications, CacheRegion.SkillOptionSettings, forceGlobalFlush: true);

            return result;
        }

        #endregion
    }
}
