/*
 * Fetches the rows of the [~BudgetItemUDF] table that have one item type and returns them as a
 * read-only list keyed by ItemId. Each value is a Result that holds the row's item id, status and
 * item type. GetList packs the budget id, resource id and entity into a criteria object and sends
 * it through the CSLA data portal to DataPortal_Fetch. The fetch asks TempDbUtility to rewrite the
 * query text for that resource and budget, and it derives the item-type filter from the entity's
 * enum name.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Csla;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists {
    /// <summary>
    /// Name Value List, NVL to retrieve budget item udfs by budget and type.
    /// </summary>
    [Serializable]
    public class BudgetUdfItemsNameValueList : CPNameValueListBase<Guid, BudgetUdfItemsNameValueList.Result> {

        #region Factory methods

        /// <summary>
        /// Fetches the budget item udfs from [~BudgetItemUDF] for a given budgetId
        /// </summary>
        /// <param name="budgetId">budget Id to filter by</param>
        /// <param name="resourceId">Resource Id to filter by</param>
        /// <param name="entity">Entity</param>
        /// <returns>Budget item udf NVL</returns>
        public static BudgetUdfItemsNameValueList GetList(Guid budgetId, Guid resourceId, UDFEntity entity) {
            return Csla.DataPortal.Fetch<BudgetUdfItemsNameValueList>(new CriteriaGetList(budgetId, resourceId, entity));
        }

        #endregion

        #region Data Management

        /// <summary>Fetch method</summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetList criteria) {
            // Change events are paused and the list is unlocked so that Add works during the load;
            // both settings are restored after the reader is done.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            // The budget id and resource id never become SQL parameters. They only shape the query
            // text that TempDbUtility returns, and @ItemType is the sole bound parameter.
            sb.Append(TempDbUtility.ParseQueryForTempDb("SELECT ItemId, Status, ItemType FROM [~BudgetItemUDF] WITH (NOLOCK) WHERE ItemType = @ItemType", criteria.ResourceId, criteria.BudgetId, true));
            // The filter is the single character at index 6 of the enum member's name. A name such
            // as BudgetLabor gives "L" (B0 u1 d2 g3 e4 t5 L6). A member name shorter than seven
            // characters makes Substring throw ArgumentOutOfRangeException.
            var type = criteria.Entity.ToString().Substring(6, 1);

            using (var dbcmd = CPUtilities.GetSqlStringCommand(db, sb.ToString())) {
                // The one-character string derived above is bound as a string parameter, and it is
                // compared against the ItemType column.
                db.AddInParameter(dbcmd, "@ItemType", System.Data.DbType.String, type);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(dbcmd))) {
                    while (dr.Read()) {
                        // ItemId is read twice, once as the pair's key and once inside Result. A
                        // Result taken out of the pair therefore still carries its own id.
                        Add(new NameValuePair(dr.GetGuid("ItemId"), new Result(dr.GetGuid("ItemId"), dr.GetString("Status"), dr.GetString("ItemType"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        #region Criteria

        /// <summary>Nested criteria class, contains the budgetId</summary>
        [Serializable]
        protected internal class CriteriaGetList : CPCriteriaBase<CriteriaGetList> {

            /// <summary>Budget ID</summary>
            public Guid BudgetId {
                get { return ReadProperty<Guid>(BudgetIdProperty); }
                // LoadProperty stores the value directly into CSLA's managed field without running
                // authorization or business rules. That is the behaviour needed for a plain
                // criteria holder.
                set { LoadProperty(BudgetIdProperty, value); }
            }

            /// <summary>Resource Id</summary>
            internal Guid ResourceId {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>Budget Entity type</summary>
            internal UDFEntity Entity {
                get { return ReadProperty<UDFEntity>(EntityProperty); }
                set { LoadProperty(EntityProperty, value); }
            }

            /// <summary>
            /// All three values must be supplied here, because the fetch reads each of them: the
            /// entity for the filter, and the budget and resource ids for the query rewrite.
            /// </summary>
            internal CriteriaGetList(Guid budgetId, Guid resourceId, UDFEntity entity) {
                BudgetId = budgetId;
                ResourceId = resourceId;
                Entity = entity;
            }
            /// <summary>
            /// These registrations back the criteria properties above, so the values are serialized
            /// with the criteria when it crosses the data portal.
            /// </summary>
            public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<UDFEntity> EntityProperty = RegisterProperty<UDFEntity>(c => c.Entity);
        }

        #endregion

        #region NameValuePair Class

        /// <summary>
        /// A single item
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result> {

            public Guid ItemId {
                get { return GetProperty<Guid>(ItemIdProperty); }
                private set { LoadProperty(ItemIdProperty, value); }
            }

            public string Status {
                get { return GetProperty<string>(StatusProperty); }
                private set { LoadProperty(StatusProperty, value); }
            }

            public string ItemType {
                get { return GetProperty<string>(ItemTypeProperty); }
                private set { LoadProperty(ItemTypeProperty, value); }
            }

            /// <summary>Data portal constructor</summary>
            public Result() { }

            /// <summary>Parameterized constructor</summary>
            /// <param name="itemId"></param>
            /// <param name="status"></param>
            /// <param name="itemType"></param>
            public Result(Guid itemId, string status, string itemType) {
                // The private setters can only be reached from inside Result, so after
                // construction a Result's values do not change through its public surface.
                ItemId = itemId;
                Status = status;
                ItemType = itemType;
            }

            #region Identity key definition

            /// <summary>
            /// Budget item udf uses itemId as the primary key
            /// </summary>
            public static readonly PropertyInfo<Guid> ItemIdProperty = RegisterProperty<Guid>(c => c.ItemId);
            /// <summary>
            /// Status of the item udf
            /// </summary>
            public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(c => c.Status);
            /// <summary>
            /// The item type for the item udf
            /// </summary>
            public static readonly PropertyInfo<string> ItemTypeProperty = RegisterProperty<string>(c => c.ItemType);
            #endregion // Identity key definition

        }
        #endregion

    }

}
