/*
 * Builds a read-only, process-cached list that pairs each non-deleted function with its skills,
 * for binding to pickers. GetList checks the memory cache first. On a miss it runs
 * DataPortal_Fetch through the CSLA data portal and stores the result under the same key and
 * region, so later calls share one instance until the cache drops it. DataPortal_Fetch reads the
 * function-skill join row by row and wraps each row in a Result keyed by the function id.
 */
using System;
using System.Data.SqlTypes;
using System.Data;
using System.Data.Common;
using Csla;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name-value list of function skills.
    /// </summary>
    /// <example>
    /// C#:
    /// <para>
    ///    NameValueList.SetList(fsCombo, FunctionSkillNameValueList.GetList(),"Key", "Value");
    /// </para>
    /// </example> 
    [Serializable()]
    public class FunctionSkillNameValueList : CPNameValueListBase<System.Guid, FunctionSkillNameValueList.Result>
    {

        /// <summary>
        /// Returns the name-value list of function skills.
        /// </summary>
        /// <returns></returns>
        public static FunctionSkillNameValueList GetList()
        {
            // Looks up the shared instance; a null result means it was never stored or has been
            // evicted.
            FunctionSkillNameValueList cachedCopy = MemCache<FunctionSkillNameValueList>.CacheGet(CacheKeys.FunctionSkillNameValueList, CacheRegion.Useractiontolist);

            if (cachedCopy == null)
            {
                // The data portal creates a new list and calls the parameterless DataPortal_Fetch
                // below to fill it.
                cachedCopy = DataPortal.Fetch<FunctionSkillNameValueList>();

                // Stores the fetched list so the next GetList call skips the database; the key and
                // region must match the lookup above, or every call would fetch again.
                cachedCopy.CachePut(CacheKeys.FunctionSkillNameValueList, CacheRegion.Useractiontolist);
            }

            return cachedCopy;
        }

        #region Data Access

        /// <summary>
        /// Loads a FunctionSkillNameValueList collection.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            // Change events are suppressed while rows are added, so bound controls are not
            // notified once per row, and the read-only flag is lifted so Add is allowed; both are
            // restored after the reader is closed.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var cmdProvider = CPUtilities.CreateDatabase();

            StringBuilder dynamicSQL = new StringBuilder();

            dynamicSQL.Append("SELECT f.FunctionId, f.Name as FunctionName, s.SkillCode, s.Name as SkillName ");
            dynamicSQL.Append("FROM FunctionDescription f with(nolock)  ");
            dynamicSQL.Append("Left Outer Join FunctionSkills fs with(nolock) On f.FunctionId=fs.FunctionId ");
            // Keeping the skill Deleted test in the join condition rather than the WHERE clause
            // means a function whose skills are all deleted still appears, with null skill
            // columns, instead of being dropped.
            dynamicSQL.Append("Left Outer Join Skill s with(nolock) On fs.SkillId=s.SkillCode and s.Deleted=0x0 ");
            dynamicSQL.Append("Where f.Deleted = 0x0 ORDER BY f.Name ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cmdProvider, dynamicSQL.ToString()))
            using (CPSafeDataReader dr = new CPSafeDataReader(cmdProvider.ExecuteReader(dbCommand)))
            {
                while (dr.Read())
                {
                    // Every row becomes one entry keyed by FunctionId, so a function linked to
                    // three skills yields three entries sharing the same key, and a function with
                    // none still yields one entry.
                    this.Add(new NameValuePair(dr.GetGuid("FunctionId"), new Result(dr.GetGuid("FunctionId"), dr.GetString("FunctionName"), dr.GetGuid("SkillCode"), dr.GetString("SkillName"))));
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion

        #region Result

        /// <summary>
        /// Defines the columns and data type
        /// of a function skills.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// The setters are private, so values can only be assigned inside Result, and the
            /// four-argument constructor is the only place that assigns them.
            /// </summary>
            public Guid FunctionId
            {
                get { return GetProperty(FunctionIdProperty); }
                private set { LoadProperty(FunctionIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> FunctionIdProperty = RegisterProperty<Guid>(c => c.FunctionId);

            public string FunctionName
            {
                get { return GetProperty(FunctionNameProperty); }
                private set { LoadProperty(FunctionNameProperty, value); }
            }
            public static readonly PropertyInfo<string> FunctionNameProperty = RegisterProperty<string>(c => c.FunctionName);

            public Guid SkillCode
            {
                get { return GetProperty(SkillCodeProperty); }
                private set { LoadProperty(SkillCodeProperty, value); }
            }
            public static readonly PropertyInfo<Guid> SkillCodeProperty = RegisterProperty<Guid>(c => c.SkillCode);

            public string SkillName
            {
                get { return GetProperty(SkillNameProperty); }
                private set { LoadProperty(SkillNameProperty, value); }
            }
            public static readonly PropertyInfo<string> SkillNameProperty = RegisterProperty<string>(c => c.SkillName);

            public Result() { }

            public Result(Guid functionId, string functionName, Guid skillCode, string skillName)
            {
                FunctionId = functionId;
                FunctionName = functionName;
                SkillCode = skillCode;
                SkillName = skillName;
            }
        }

        #endregion
    }
}
