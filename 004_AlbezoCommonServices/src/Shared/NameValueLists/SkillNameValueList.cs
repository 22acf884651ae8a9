/*
 * Lists the non-deleted skills of one skill category, each with a count of its non-deleted
 * competencies. The result is a cached, read-only list keyed by skill Guid whose values are Result
 * objects. GetList looks up a key made from the category Guid. On a miss it sends a
 * CriteriaCategory through the data portal to DataPortal_Fetch, which runs one grouped query and
 * wraps each row in a Result, and the list then goes to CachePut. Result repeats the key inside
 * the value, so a holder of just the value still has the skill code.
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
    public class SkillNameValueList : CPNameValueListBase<Guid, SkillNameValueList.Result>
    {
        #region Constructor
        public SkillNameValueList()
            : base()
        {
            //blank constructor
        }
        #endregion

        #region Factory Methods

        public static SkillNameValueList GetList(Guid skillCategoryCode)
        {
            // The key is the constant followed by the category Guid's text, giving one cache entry
            // per category; a null from the cache is a miss.
            SkillNameValueList list = MemCache<SkillNameValueList>.CacheGet(CacheKeys.SkillNameValueList + skillCategoryCode.ToString(), CacheRegion.NameValueLists);

            if (null == list)
            {
                // CriteriaCategory routes the call to the overload taking that type and carries
                // the category code to it.
                list = DataPortal.Fetch<SkillNameValueList>(new CriteriaCategory(skillCategoryCode));

                list.CachePut(CacheKeys.SkillNameValueList + skillCategoryCode.ToString(), CacheRegion.NameValueLists);
            }
            return list;
        }
        #endregion

        #region Fetch Methods
        [Serializable()]
        protected internal class CriteriaCategory : CPCriteriaBase<CriteriaCategory>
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
            internal CriteriaCategory() { }

            internal CriteriaCategory(Guid code)
            {
                this.CategoryCode = code;
            }
        }
        /// <summary>
        /// Read-only value object for one skill. Its setters are private, so the three properties
        /// are set only by the constructor taking arguments; the parameterless one leaves them at
        /// their defaults.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            public static readonly PropertyInfo<Guid> SkillCodeProperty = RegisterProperty<Guid>(c => c.SkillCode);
            public Guid SkillCode
            {
                get { return GetProperty(SkillCodeProperty); }
                private set { LoadProperty(SkillCodeProperty, value); }
            }

            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            /// <summary>
            /// Holds the competency count computed by the query's COUNT for this skill.
            /// </summary>
            public static readonly PropertyInfo<int> numOfCompetencyProperty = RegisterProperty<int>(c => c.numOfCompetency);
            public int numOfCompetency
            {
                get { return GetProperty(numOfCompetencyProperty); }
                private set { LoadProperty(numOfCompetencyProperty, value); }
            }

            public Result() { }

            public Result(Guid skillCode, string name, int competencies)
            {
                this.SkillCode = skillCode;
                this.Name = name;
                this.numOfCompetency = competencies;

            }
        }

        protected void DataPortal_Fetch(CriteriaCategory criteria)
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder(500);
            commandText.Append("SELECT DISTINCT s.SkillCode, s.Name, count(c.Code) as numOfCompetency ");
            commandText.Append("FROM Skill s WITH (NOLOCK) ");
            // The left join keeps skills that have no competencies. COUNT(c.Code) skips the nulls
            // this produces, so such a skill reports 0, while a skill with three live competencies
            // reports 3. The Deleted test sits in the ON clause, so deleted competencies aren't
            // counted but don't remove their skill from the list.
            commandText.Append("LEFT OUTER JOIN SkillCompetency c WITH (NOLOCK) ON s.SkillCategoryCode=c.SkillCategoryCode and s.SkillCode=c.SkillCode and c.Deleted=0x0 ");
            commandText.Append ("WHERE s.Deleted=0 AND s.SkillCategoryCode = @SkillCategoryCode ");
            // Grouping by code and name gives one row per skill, so each count belongs to a single
            // skill.
            commandText.Append("GROUP BY s.SkillCode, s.Name ");
            commandText.Append("ORDER BY s.Name ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                // The category code is bound as a Guid parameter; a category with no live skills
                // yields an empty list.
                database.AddInParameter(command, "@SkillCategoryCode", DbType.Guid, criteria.CategoryCode);
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // SkillCode is read twice, once as the list key and once inside the
                        // Result.
                        this.Add(new NameValuePair(reader.GetGuid("SkillCode"), new Result(reader.GetGuid("SkillCode"), reader.GetString("Name"), reader.GetInt32("numOfCompetency"))));
                    }
                }
            }
            this.IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }
        #endregion
    }
}
