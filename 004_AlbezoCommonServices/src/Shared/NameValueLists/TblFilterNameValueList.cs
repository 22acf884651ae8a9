/*
 * Loads the saved filters a user may pick for an entity: those the user owns plus those marked
 * shared, each flagged as the user's default or not. GetList packs the entity, resource id and PPW
 * flag into CriteriaFilter and sends it through the CSLA data portal to DataPortal_Fetch. The
 * fetch builds one SQL query that left-joins TblFilter to tblDefaultFilter to compute the default
 * flag. It adds one Result per row, keyed by the filter id as a string. With the PPW flag set, the
 * entity argument is ignored and Task and TaskAssignment filters are returned together.
 */
using System;
using System.Linq;
using System.Text;
using System.Data.Common;

using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Load a NameValueList for TblFilter.FilterId and TblFilter.Name
    /// This list is filterable by entity type.
    /// </summary>
    [Serializable]
    public class TblFilterNameValueList : CPNameValueListBase<string, TblFilterNameValueList.Result>
    {
        #region Factory Methods

        /// <summary>
        /// Load the filter list by entity for the given resource.
        /// </summary>
        /// <param name="Entity"></param>
        /// <param name="ResourceId"></param>
        /// <param name="isPPW"></param>
        /// <returns></returns>
        public static TblFilterNameValueList GetList(AlbezoEntity Entity, Guid ResourceId, bool isPPW = false)
        {
            // isPPW defaults to false, so callers that omit it get the single-entity query.
            return Csla.DataPortal.Fetch<TblFilterNameValueList>(new CriteriaFilter(Entity, ResourceId, isPPW));
        }
        #endregion

        #region Constructor

        public TblFilterNameValueList() { }

        #endregion

        #region Data Access

        #region Criteria

        [Serializable()]
        protected internal class CriteriaFilter : CPCriteriaBase<CriteriaFilter>
        {
            #region Properties

            /// <summary>
            /// The entity is sent to SQL as its enum member name through ToString. Only rows whose
            /// Entity column equals that name are returned, unless the PPW flag is set.
            /// </summary>
            internal AlbezoEntity Entity
            {
                get { return ReadProperty<AlbezoEntity>(EntityProperty); }
                set { LoadProperty<AlbezoEntity>(EntityProperty, value); }
            }

            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }

            internal bool ProjectPlanningWorksheet
            {
                get { return ReadProperty<bool>(ProjectPlanningWorksheetProperty); }
                set { LoadProperty<bool>(ProjectPlanningWorksheetProperty, value); }
            }

            #endregion

            #region Constructors

            /// <summary>
            /// This is the only constructor, so every criteria object carries all three values.
            /// </summary>
            internal CriteriaFilter(AlbezoEntity entity, Guid resourceId, bool isPPW)
            {
                Entity = entity;
                ResourceId = resourceId;
                ProjectPlanningWorksheet = isPPW;
            }

            #endregion


            internal static PropertyInfo<AlbezoEntity> EntityProperty = RegisterProperty<AlbezoEntity>(c => c.Entity);
            internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal static PropertyInfo<bool> ProjectPlanningWorksheetProperty = RegisterProperty<bool>(c => c.ProjectPlanningWorksheet);

        }

        #endregion

        #region Result

        /// <summary>
        /// Holds one filter row. The setters are private, so values are fixed by the constructor
        /// and read through CSLA's GetProperty.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public string FilterId
            {
                get { return GetProperty<string>(FilterIdProperty); }
                private set { LoadProperty<string>(FilterIdProperty, value); }
            }

            public string Name
            {
                get { return GetProperty<string>(NameProperty); }
                private set { LoadProperty<string>(NameProperty, value); }
            }

            /// <summary>
            /// True only when tblDefaultFilter holds a row linking this filter to the resource in
            /// the criteria.
            /// </summary>
            public bool DefaultFilter
            {
                get { return GetProperty<bool>(DefaultFilterProperty); }
                private set { LoadProperty<bool>(DefaultFilterProperty, value); }
            }

            public bool Shared
            {
                get { return GetProperty<bool>(SharedProperty); }
                private set { LoadProperty<bool>(SharedProperty, value); }
            }

            /// <summary>
            /// Filled from TblFilter's ResourceId column. This can differ from the criteria's
            /// resource, because shared filters of other resources also pass the query.
            /// </summary>
            public Guid CreatedBy
            {
                get { return GetProperty<Guid>(CreatedByProperty); }
                private set { LoadProperty<Guid>(CreatedByProperty, value); }
            }

            /// <summary>
            /// The entity name stored on the filter; in PPW mode it tells the caller whether a row
            /// is a Task or a TaskAssignment filter.
            /// </summary>
            public string Entity
            {
                get { return GetProperty<string>(EntityProperty); }
                private set { LoadProperty<string>(EntityProperty, value); }
            }

            #endregion

            #region Constructors

            public Result() { }

            /// <summary>
            /// Each argument is stored in the managed field of the same meaning; strName goes to
            /// Name and gCreatedBy to CreatedBy.
            /// </summary>
            public Result(string FilterId, string strName, bool bolDefault, bool bolShared, Guid gCreatedBy, string entity)
            {
                this.FilterId = FilterId;
                Name = strName;
                DefaultFilter = bolDefault;
                Shared = bolShared;
                CreatedBy = gCreatedBy;
                Entity = entity;
            }

            #endregion

            #region Property Defs

            public static readonly PropertyInfo<string> FilterIdProperty = RegisterProperty<string>(c => c.FilterId);
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public static readonly PropertyInfo<bool> DefaultFilterProperty = RegisterProperty<bool>(c => c.DefaultFilter);
            public static readonly PropertyInfo<bool> SharedProperty = RegisterProperty<bool>(c => c.Shared);
            public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
            public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);

            #endregion
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Load the NameValueListBase object with all of the filters for this user and entity.
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaFilter criteria)
        {
            // Add is accepted only while IsReadOnly is false, and notifications stay off during
            // the load; both are restored after reading.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            var sql = new System.Text.StringBuilder(512);

            sql.Append("SELECT tf.FilterId, tf.Name, ");
            // A filter counts as the default only if tblDefaultFilter has a row for it with this
            // same resource. The resource test sits in the join condition, so filters without such
            // a row still appear, with DefaultFilter 0.
            sql.Append("CASE WHEN tdf.FilterId IS NULL THEN CAST(0 AS bit) ELSE CAST(1 AS bit) END as 'DefaultFilter', ");
            sql.Append("tf.Shared, tf.ResourceId, tf.Entity ");
            sql.Append("FROM TblFilter tf WITH (NOLOCK) ");
            sql.Append("LEFT OUTER JOIN tblDefaultFilter tdf WITH (NOLOCK) ON tf.FilterId = tdf.FilterId and tdf.ResourceId = @ResourceId ");

            // In PPW mode the entity filter is replaced by a fixed pair of entity names, so the
            // @Entity parameter is not referenced.
            if (criteria.ProjectPlanningWorksheet) {
                sql.Append("WHERE tf.Entity IN ('Task', 'TaskAssignment') ");
            } else {
                sql.Append("WHERE tf.Entity=@Entity ");
            }


            // Shared=0x1 compares the bit column to 1. A filter of another resource with Shared 0
            // is dropped. The same filter with Shared 1 is kept, with CreatedBy set to that other
            // resource.
            sql.Append("AND (tf.ResourceId=@ResourceId OR tf.Shared=0x1) ");
            sql.Append("ORDER BY tf.Name");

            using (DbCommand myCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // @Entity is added only when the text references it. @ResourceId is added in both
                // cases because the join and the WHERE both use it, and one parameter serves both
                // references.
                if (!criteria.ProjectPlanningWorksheet) {
                    db.AddInParameter(myCommand, "@Entity", System.Data.DbType.String, criteria.Entity.ToString());
                }
                db.AddInParameter(myCommand, "@ResourceId", System.Data.DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(myCommand)))
                {
                    while (reader.Read())
                    {
                        // FilterId is read as a GUID and converted with Guid.ToString's default
                        // lower-case hyphenated form for both the key and Result.FilterId. Callers
                        // looking up by key must use that same form.
                        Add(new NameValuePair
                             (reader.GetGuid("FilterId").ToString(),
                                 new Result(reader.GetGuid("FilterId").ToString(),
                                     reader.GetString("Name"),
                                     reader.GetBoolean("DefaultFilter"),
                                     reader.GetBoolean("Shared"),
                                     reader.GetGuid("ResourceId"),
                                     reader.GetString("Entity"))));
                    }
                }
            }

            // Locks the list and re-enables notifications only after every row is added.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion
        #endregion

    }

}
