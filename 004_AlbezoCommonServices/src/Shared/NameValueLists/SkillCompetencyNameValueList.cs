/*
 * Provides a cached, read-only list of the competencies for one skill within one skill category,
 * keyed by competency Guid with the name as value. GetList builds a cache key from both Guids and
 * returns a cached list when one is found. Otherwise it sends a CriteriaSkillCategory carrying
 * both codes through the data portal to DataPortal_Fetch, which filters on both codes and on
 * Deleted. It then passes the result to CachePut under that key. The fetch suspends change events
 * and lifts the read-only flag only while rows are added.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Logging;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class SkillCompetencyNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Constructor
        public SkillCompetencyNameValueList()
            : base()
        {
            //blank constructor
        }
        #endregion

        #region Factory Methods

        public static SkillCompetencyNameValueList GetList(Guid skillCategoryCode, Guid skillCode)
        {
            // The key is the constant followed by both Guids' default text forms, so each category
            // and skill pair is cached on its own. Swapping the two arguments gives a different
            // key and a different query.
            SkillCompetencyNameValueList list = MemCache<SkillCompetencyNameValueList>.CacheGet(CacheKeys.SkillCompetencyNameValueList + skillCategoryCode.ToString() + skillCode.ToString(), CacheRegion.NameValueLists);

            if (null == list)
            {
                // The criteria object selects the DataPortal_Fetch overload taking
                // CriteriaSkillCategory and carries both codes to it.
                list = DataPortal.Fetch<SkillCompetencyNameValueList>(new CriteriaSkillCategory(skillCategoryCode, skillCode));

                list.CachePut(CacheKeys.SkillCompetencyNameValueList + skillCategoryCode.ToString() + skillCode.ToString(), CacheRegion.NameValueLists);
            }
            return list;
        }
        #endregion

        #region Fetch Methods
        /// <summary>
        /// Serializable criteria holding the two codes the fetch binds as parameters; the
        /// parameterless constructor leaves both as Guid.Empty.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaSkillCategory : CPCriteriaBase<CriteriaSkillCategory>
        {
            public static readonly PropertyInfo<Guid> CategoryCodeProperty = RegisterProperty<Guid>(c => c.CategoryCode);
            internal Guid CategoryCode
            {
                get
                {
                    return ReadProperty(CategoryCodeProperty);
                }
                set { LoadProperty(CategoryCodeProperty, value); }
            }
            public static readonly PropertyInfo<Guid> SkillCodeProperty = RegisterProperty<Guid>(c => c.SkillCode);
            internal Guid SkillCode
            {
                get
                {
                    return ReadProperty(SkillCodeProperty);
                }
                set { LoadProperty(SkillCodeProperty, value); }
            }
            internal CriteriaSkillCategory() { }
            
            internal CriteriaSkillCategory(Guid categoryCode, Guid skillCode)
            {
                this.CategoryCode = categoryCode;
                this.SkillCode = skillCode;
            }
        }

        protected void DataPortal_Fetch(CriteriaSkillCategory criteria)
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder(200);
            commandText.Append("SELECT Code, Name ");
            commandText.Append("FROM   SkillCompetency WITH (NOLOCK) ");
            // Both codes must match. A skill code given with a category it doesn't belong to
            // returns an empty list, and that empty list is still passed to CachePut.
            commandText.Append("WHERE  SkillCategoryCode=@SkillCategoryCode AND SkillCode=@SkillCode AND Deleted=0x0 ");
            commandText.Append("ORDER  BY Name ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                // Both Guids are bound as parameters rather than concatenated into the SQL text.
                database.AddInParameter(command, "@SkillCategoryCode", DbType.Guid, criteria.CategoryCode);
                database.AddInParameter(command, "@SkillCode", DbType.Guid, criteria.SkillCode);
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("Code"), reader.GetString("Name")));
                    }
                }
            }
            this.IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }
        #endregion
    }
}
