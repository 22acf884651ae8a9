/*
 * Provides a cached, read-only list of skill categories, keyed by their Guid code with the
 * category name as value. Only categories that own at least one non-deleted skill are included.
 * GetList checks the NameValueLists cache region under a single fixed key. On a miss it fetches
 * through the parameterless DataPortal_Fetch and hands the result to CachePut under that key.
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
    public class SkillCategoriesNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Constructor
        public SkillCategoriesNameValueList()
            : base()
        {
            //blank constructor
        }
        #endregion

        #region Factory Methods

        public static SkillCategoriesNameValueList GetList()
        {
            // A null from the cache is a miss. Because the list takes no arguments, every caller
            // shares this one key.
            SkillCategoriesNameValueList list = MemCache<SkillCategoriesNameValueList>.CacheGet(CacheKeys.SkillCategoriesNameValueList, CacheRegion.NameValueLists);

            if (null == list)
            {
                list = DataPortal.Fetch<SkillCategoriesNameValueList>();
                list.CachePut(CacheKeys.SkillCategoriesNameValueList, CacheRegion.NameValueLists);
            }
            return list;
        }
        #endregion

        #region Fetch Methods
        //called when getting all skill categories that have skills
        protected void DataPortal_Fetch()
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder(200);
            // The inner join yields one row per live skill, and DISTINCT collapses them. A
            // category with four skills gives four joined rows but one list entry. A category with
            // no skills, or only deleted ones, is absent.
            commandText.Append("SELECT DISTINCT sc.Name, sc.Code ");
            commandText.Append("FROM SkillCategory sc  WITH (NOLOCK) ");
            commandText.Append("INNER JOIN Skill s WITH (NOLOCK) ON sc.Code=s.SkillCategoryCode and s.Deleted=0 ");
            commandText.Append("WHERE sc.Deleted=0 ORDER BY sc.Name ");
            
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // Columns are read by name, so Code becomes the key and Name the value
                        // even though the SELECT lists Name first.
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
