/*
 * Loads metric rows for a portfolio from the temporary metric tables into a read-only keyed list,
 * with one Result object per row. Each static factory hands a different criteria object to the
 * CSLA data portal, which calls the DataPortal_Fetch overload whose parameter type matches.
 * GetList ends in a fetch for a single portfolio item, keyed by metric id. GetDelta ends in a
 * fetch for every item in the portfolio whose row has a non-empty Action, keyed by item id and
 * metric id. Both fetches unlock the list, read rows from the query into Result objects, and lock
 * the list again.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Data;
using Csla;

namespace Albezo.BusinessServices.Portfolio
{
    /// <summary>
    /// A list of the metrics for a portfolio item.
    /// </summary>
    [Serializable]
    public class PortfolioItemMetricsNameValueList : CPNameValueListBase<string, PortfolioItemMetricsNameValueList.Result>
    {
        /// <summary>
        /// Wraps the two ids in a PortfolioItemCriteria, so the data portal runs the single-item
        /// fetch. The result is keyed by each metric's id as a string.
        /// </summary>
        public static PortfolioItemMetricsNameValueList GetList(Guid portfolioId, Guid porfolioItemId)
        {
            return DataPortal.Fetch<PortfolioItemMetricsNameValueList>(new PortfolioItemCriteria(portfolioId, porfolioItemId));
        }

        /// <summary>
        /// Passes a bare SingleCriteria&lt;Guid&gt;, so the data portal runs the portfolio-wide
        /// fetch. Rows come from every item in the portfolio but only where Action is set, and each
        /// key joins the item id and the metric id.
        /// </summary>
        public static PortfolioItemMetricsNameValueList GetDelta(Guid portfolioId)
        {
            return DataPortal.Fetch<PortfolioItemMetricsNameValueList>(new SingleCriteria<Guid>(portfolioId));
        }
        protected void DataPortal_Fetch(PortfolioItemCriteria criteria)
        {
            // Change notifications are turned off and the read-only flag is cleared so that Add
            // can fill the list. Both are restored at the end of the method. If the query or a
            // read throws, those closing lines are not reached and the flags stay as set here.
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sqlCommand = new StringBuilder(512);
            sqlCommand.AppendLine("SELECT	pimt.MetricId, ");
            sqlCommand.AppendLine("		pimt.SName AS MetricName, ");
            sqlCommand.AppendLine("		pimt.SDesc AS MetricDescription, ");
            sqlCommand.AppendLine("		pimt.Weighting AS MetricWeighting, ");
            sqlCommand.AppendLine("		pimt.ThresholdOnTargetTypeId AS TargetTypeId, ");
            sqlCommand.AppendLine("		tt.Name AS TargetTypeName, ");
            sqlCommand.AppendLine("		tt.SortOrder AS TargetTypeSortOrder, ");
            sqlCommand.AppendLine("		pimt.ThresholdOnTargetStart AS TargetStart, ");
            sqlCommand.AppendLine("		pimt.ThresholdOnProblemStart AS ProblemStart, ");
            sqlCommand.AppendLine("		pimt.TargetValue, ");
            sqlCommand.AppendLine("		pimt.TargetDate, ");
            sqlCommand.AppendLine("		pimt.IsThresholdAbsolute AS Absolute, ");
            sqlCommand.AppendLine("        ipimt.MetricUnitTypeId AS MetricUnitId, ");
            sqlCommand.AppendLine("        u.Name AS MetricUnitName, ");
            sqlCommand.AppendLine("        ipimt.LowerLevelThresholds, ");
            sqlCommand.AppendLine("        c.Code, ");
            sqlCommand.AppendLine("        isme.TargetCustom, ");
            sqlCommand.AppendLine("        isme.ActualCustom, ");
            sqlCommand.AppendLine("        ipimt.STDMetricId, ");
            sqlCommand.AppendLine("		pimt.Action AS ItemAction, ");
            sqlCommand.AppendLine("		pimt.RowNo AS ItemRowNo ");
            // NOLOCK lets SQL Server read these tables without taking shared locks, so rows that
            // are still uncommitted can appear. Because of the INNER JOINs, a metric row appears
            // only if it has a matching target type, metric definition, unit type and category.
            sqlCommand.AppendLine("FROM	PortfolioItemMetricsTemp pimt WITH (NOLOCK) ");
            sqlCommand.AppendLine("		INNER JOIN IPITargetType tt ON pimt.ThresholdOnTargetTypeId = tt.TargetTypeId ");
            // Matching on RefId = PortfolioId as well as MetricId limits the metric definitions to
            // those recorded for the same portfolio as the item row.
            sqlCommand.AppendLine("        INNER JOIN IPIMetricTemp ipimt WITH (NOLOCK) ON ipimt.MetricId = pimt.MetricId AND ipimt.RefId = pimt.PortfolioId ");
            sqlCommand.AppendLine("        INNER JOIN IPIMetricUnitType u WITH (NOLOCK) ON ipimt.MetricUnitTypeId = u.MetricTargetUnitTypeId ");
            sqlCommand.AppendLine("        INNER JOIN IPICategoryType c WITH (NOLOCK) ON c.MetricTypeId = ipimt.MetricTypeId AND c.CategoryTypeId = ipimt.CategoryTypeId ");
            // The Deleted test sits in the ON clause and not in WHERE. A metric whose only
            // extension rows are deleted is still returned, with TargetCustom and ActualCustom as
            // NULL.
            sqlCommand.AppendLine("        LEFT JOIN IPISTDMetricExtension isme WITH (NOLOCK) ON isme.STDMetricId = ipimt.STDMetricId AND isme.Deleted = 0x0 ");
            sqlCommand.AppendLine("WHERE	pimt.PortfolioId = @PortfolioId ");
            sqlCommand.AppendLine("		AND pimt.PortfolioItemId = @PortfolioItemId ");

            // Both ids are bound as Guid parameters, so no value is pasted into the SQL text. The
            // command is disposed when the block ends.
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sqlCommand.ToString()))
            {
                database.AddInParameter(dbCommand, "@PortfolioId", DbType.Guid, criteria.PortfolioId);
                database.AddInParameter(dbCommand, "@PortfolioItemId", DbType.Guid, criteria.PortfolioItemId);

                // The reader is wrapped and disposed before the list is locked again. An empty
                // result leaves the list empty but still read-only afterwards.
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        // The key is the MetricId string. Portfolio and item ids come from the
                        // criteria rather than the row, because the WHERE clause fixes them to
                        // those values. The column "Code" feeds the metricCode argument. Arguments
                        // are positional and must follow the Result constructor's order. Keys are
                        // not checked for repeats here, so a metric that the joins return twice
                        // adds two entries.
                        this.Add(new NameValuePair(dataReader.GetGuid("MetricId").ToString(), new Result(criteria.PortfolioId, criteria.PortfolioItemId, dataReader.GetGuid("MetricId"), dataReader.GetString("MetricName"), dataReader.GetString("MetricDescription"), dataReader.GetDecimal("MetricWeighting"), dataReader.GetGuid("TargetTypeId"), dataReader.GetString("TargetTypeName"), dataReader.GetInt32("TargetTypeSortOrder"), dataReader.GetDecimal("TargetStart"), dataReader.GetDecimal("ProblemStart"), dataReader.GetDecimal("TargetValue"), dataReader.GetSmartDate("TargetDate"), dataReader.GetBoolean("Absolute"), dataReader.GetGuid("MetricUnitId"), dataReader.GetString("MetricUnitName"), dataReader.GetBoolean("LowerLevelThresholds"), dataReader.GetString("Code"),
                         dataReader.GetBoolean("TargetCustom"), dataReader.GetNullableBoolean("ActualCustom"), dataReader.GetGuid("STDMetricId"),
                        dataReader.GetString("ItemAction"),
                        dataReader.GetInt32("ItemRowNo"))));
                    }
                }
            }

            // Locks the list again before turning notifications back on, so listeners only ever
            // see the finished, read-only list.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Runs the same select as the single-item fetch with PortfolioItemId added. The filter is
        /// the portfolio id plus a non-empty Action instead of a specific item.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<Guid> criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sqlCommand = new StringBuilder(512);
            sqlCommand.AppendLine("SELECT	pimt.MetricId, ");
            // This column is needed here because rows span many items. It feeds both the key and
            // the Result's PortfolioItemId.
            sqlCommand.AppendLine("        pimt.PortfolioItemId, ");
            sqlCommand.AppendLine("		pimt.SName AS MetricName, ");
            sqlCommand.AppendLine("		pimt.SDesc AS MetricDescription, ");
            sqlCommand.AppendLine("		pimt.Weighting AS MetricWeighting, ");
            sqlCommand.AppendLine("		pimt.ThresholdOnTargetTypeId AS TargetTypeId, ");
            sqlCommand.AppendLine("		tt.Name AS TargetTypeName, ");
            sqlCommand.AppendLine("		tt.SortOrder AS TargetTypeSortOrder, ");
            sqlCommand.AppendLine("		pimt.ThresholdOnTargetStart AS TargetStart, ");
            sqlCommand.AppendLine("		pimt.ThresholdOnProblemStart AS ProblemStart, ");
            sqlCommand.AppendLine("		pimt.TargetValue, ");
            sqlCommand.AppendLine("		pimt.TargetDate, ");
            sqlCommand.AppendLine("		pimt.IsThresholdAbsolute AS Absolute, ");
            sqlCommand.AppendLine("        ipimt.MetricUnitTypeId AS MetricUnitId, ");
            sqlCommand.AppendLine("        u.Name AS MetricUnitName, ");
            sqlCommand.AppendLine("        ipimt.LowerLevelThresholds, ");
            sqlCommand.AppendLine("        c.Code, ");
            sqlCommand.AppendLine("        isme.TargetCustom, ");
            sqlCommand.AppendLine("        isme.ActualCustom, ");
            sqlCommand.AppendLine("        ipimt.STDMetricId, ");
            sqlCommand.AppendLine("		pimt.Action AS ItemAction, ");
            sqlCommand.AppendLine("		pimt.RowNo AS ItemRowNo ");
            sqlCommand.AppendLine("FROM	PortfolioItemMetricsTemp pimt WITH (NOLOCK) ");
            sqlCommand.AppendLine("		INNER JOIN IPITargetType tt ON pimt.ThresholdOnTargetTypeId = tt.TargetTypeId ");
            sqlCommand.AppendLine("        INNER JOIN IPIMetricTemp ipimt WITH (NOLOCK) ON ipimt.MetricId = pimt.MetricId AND ipimt.RefId = pimt.PortfolioId ");
            sqlCommand.AppendLine("        INNER JOIN IPIMetricUnitType u WITH (NOLOCK) ON ipimt.MetricUnitTypeId = u.MetricTargetUnitTypeId ");
            sqlCommand.AppendLine("        INNER JOIN IPICategoryType c WITH (NOLOCK) ON c.MetricTypeId = ipimt.MetricTypeId AND c.CategoryTypeId = ipimt.CategoryTypeId ");
            sqlCommand.AppendLine("        LEFT JOIN IPISTDMetricExtension isme WITH (NOLOCK) ON isme.STDMetricId = ipimt.STDMetricId AND isme.Deleted = 0x0 ");
            sqlCommand.AppendLine("WHERE	pimt.PortfolioId = @PortfolioId ");
            // ISNULL maps a NULL Action to an empty string, so one comparison drops both NULL and
            // empty actions. For example, a row with Action NULL becomes '' and is skipped, while
            // any row with text in Action is kept.
            sqlCommand.AppendLine("		AND ISNULL(pimt.Action, '') <> '' ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sqlCommand.ToString()))
            {
                // Only the portfolio id is bound. The item is not fixed, unlike the other fetch.
                database.AddInParameter(dbCommand, "@PortfolioId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        // The key is the item id, a space, then the metric id. With default Guid
                        // formatting that is 36 + 1 + 36 = 73 characters, so the same metric under
                        // two items gets two distinct keys. The portfolio id comes from
                        // criteria.Value and the item id from the row.
                        this.Add(new NameValuePair(dataReader.GetGuid("PortfolioItemId").ToString() +" "+dataReader.GetGuid("MetricId").ToString(), new Result(criteria.Value, dataReader.GetGuid("PortfolioItemId"), dataReader.GetGuid("MetricId"), dataReader.GetString("MetricName"), dataReader.GetString("MetricDescription"), dataReader.GetDecimal("MetricWeighting"), dataReader.GetGuid("TargetTypeId"), dataReader.GetString("TargetTypeName"), dataReader.GetInt32("TargetTypeSortOrder"), dataReader.GetDecimal("TargetStart"), dataReader.GetDecimal("ProblemStart"), dataReader.GetDecimal("TargetValue"), dataReader.GetSmartDate("TargetDate"), dataReader.GetBoolean("Absolute"), dataReader.GetGuid("MetricUnitId"), dataReader.GetString("MetricUnitName"), dataReader.GetBoolean("LowerLevelThresholds"), dataReader.GetString("Code"),
                             dataReader.GetBoolean("TargetCustom"), dataReader.GetNullableBoolean("ActualCustom"), dataReader.GetGuid("STDMetricId"),
                        dataReader.GetString("ItemAction"),
                        dataReader.GetInt32("ItemRowNo"))));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Carries the portfolio id and item id through the data portal to the single-item fetch.
        /// Its properties are registered with CSLA so the framework can carry them when the
        /// criteria is serialized.
        /// </summary>
        [Serializable]
        protected internal class PortfolioItemCriteria : CPCriteriaBase<PortfolioItemCriteria>
        {
            /// <summary>
            /// The accessors use ReadProperty and LoadProperty, which skip CSLA's per-property
            /// authorization checks. Only code in this assembly can read or set the values.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
            internal System.Guid PortfolioId
            {
                get { return ReadProperty(PortfolioIdProperty); }
                set { LoadProperty(PortfolioIdProperty, value); }
            }
            public static readonly PropertyInfo<System.Guid> PortfolioItemIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioItemId);
            internal System.Guid PortfolioItemId
            {
                get { return ReadProperty(PortfolioItemIdProperty); }
                set { LoadProperty(PortfolioItemIdProperty, value); }
            }


            internal PortfolioItemCriteria() { }

            /// <summary>
            /// Sets both ids through the internal setters. GetList passes them in the order
            /// portfolio first, then item.
            /// </summary>
            internal PortfolioItemCriteria(System.Guid portfolioId, System.Guid portfolioItemId)
            {
                PortfolioId = portfolioId;
                PortfolioItemId = portfolioItemId;
            }
        }

        /// <summary>
        /// One metric row, as a read-only CSLA object. Public getters go through GetProperty, and
        /// the setters are private and use LoadProperty. As a result, values are set only by the
        /// full constructor and cannot be changed by callers afterwards.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// Both fetches take this value from the criteria, not from a column.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
            public System.Guid PortfolioId
            {
                get { return GetProperty(PortfolioIdProperty); }
                private set { LoadProperty(PortfolioIdProperty, value); }
            }

            /// <summary>
            /// In GetList this comes from the criteria; in GetDelta it comes from the row's
            /// PortfolioItemId column.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> PortfolioItemIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioItemId);
            public System.Guid PortfolioItemId
            {
                get { return GetProperty(PortfolioItemIdProperty); }
                private set { LoadProperty(PortfolioItemIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> MetricIdProperty = RegisterProperty<System.Guid>(c => c.MetricId);
            public System.Guid MetricId
            {
                get { return GetProperty(MetricIdProperty); }
                private set { LoadProperty(MetricIdProperty, value); }
            }

            public static readonly PropertyInfo<System.String> MetricNameProperty = RegisterProperty<System.String>(c => c.MetricName);
            public System.String MetricName
            {
                get { return GetProperty(MetricNameProperty); }
                private set { LoadProperty(MetricNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> MetricDescriptionProperty = RegisterProperty<System.String>(c => c.MetricDescription);
            public System.String MetricDescription
            {
                get { return GetProperty(MetricDescriptionProperty); }
                private set { LoadProperty(MetricDescriptionProperty, value); }
            }

            public static readonly PropertyInfo<System.Decimal> MetricWeightingProperty = RegisterProperty<System.Decimal>(c => c.MetricWeighting);
            public System.Decimal MetricWeighting
            {
                get { return GetProperty(MetricWeightingProperty); }
                private set { LoadProperty(MetricWeightingProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> TargetTypeIdProperty = RegisterProperty<System.Guid>(c => c.TargetTypeId);
            public System.Guid TargetTypeId
            {
                get { return GetProperty(TargetTypeIdProperty); }
                private set { LoadProperty(TargetTypeIdProperty, value); }
            }

            public static readonly PropertyInfo<System.String> TargetTypeNameProperty = RegisterProperty<System.String>(c => c.TargetTypeName);
            public System.String TargetTypeName
            {
                get { return GetProperty(TargetTypeNameProperty); }
                private set { LoadProperty(TargetTypeNameProperty, value); }
            }

            public static readonly PropertyInfo<System.Int32> TargetTypeSortOrderProperty = RegisterProperty<System.Int32>(c => c.TargetTypeSortOrder);
            public System.Int32 TargetTypeSortOrder
            {
                get { return GetProperty(TargetTypeSortOrderProperty); }
                private set { LoadProperty(TargetTypeSortOrderProperty, value); }
            }

            /// <summary>
            /// Filled from ThresholdOnTargetStart. ProblemStart below comes from
            /// ThresholdOnProblemStart in the same row.
            /// </summary>
            public static readonly PropertyInfo<System.Decimal> TargetStartProperty = RegisterProperty<System.Decimal>(c => c.TargetStart);
            public System.Decimal TargetStart
            {
                get { return GetProperty(TargetStartProperty); }
                private set { LoadProperty(TargetStartProperty, value); }
            }

            public static readonly PropertyInfo<System.Decimal> ProblemStartProperty = RegisterProperty<System.Decimal>(c => c.ProblemStart);
            public System.Decimal ProblemStart
            {
                get { return GetProperty(ProblemStartProperty); }
                private set { LoadProperty(ProblemStartProperty, value); }
            }

            public static readonly PropertyInfo<System.Decimal> TargetValueProperty = RegisterProperty<System.Decimal>(c => c.TargetValue);
            public System.Decimal TargetValue
            {
                get { return GetProperty(TargetValueProperty); }
                private set { LoadProperty(TargetValueProperty, value); }
            }

            /// <summary>
            /// SmartDate comes from the reader's GetSmartDate, read from the TargetDate column.
            /// </summary>
            public static readonly PropertyInfo<Csla.SmartDate> TargetDateProperty = RegisterProperty<Csla.SmartDate>(c => c.TargetDate);
            public Csla.SmartDate TargetDate
            {
                get { return GetProperty(TargetDateProperty); }
                private set { LoadProperty(TargetDateProperty, value); }
            }

            /// <summary>
            /// Filled from the IsThresholdAbsolute column, which the query renames to Absolute.
            /// </summary>
            public static readonly PropertyInfo<System.Boolean> AbsoluteProperty = RegisterProperty<System.Boolean>(c => c.Absolute);
            public System.Boolean Absolute
            {
                get { return GetProperty(AbsoluteProperty); }
                private set { LoadProperty(AbsoluteProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> MetricUnitIdProperty = RegisterProperty<System.Guid>(c => c.MetricUnitId);
            public System.Guid MetricUnitId
            {
                get { return GetProperty(MetricUnitIdProperty); }
                private set { LoadProperty(MetricUnitIdProperty, value); }
            }

            public static readonly PropertyInfo<System.String> MetricUnitNameProperty = RegisterProperty<System.String>(c => c.MetricUnitName);
            public System.String MetricUnitName
            {
                get { return GetProperty(MetricUnitNameProperty); }
                private set { LoadProperty(MetricUnitNameProperty, value); }
            }

            public static readonly PropertyInfo<System.Boolean> LowerLevelThresholdsProperty = RegisterProperty<System.Boolean>(c => c.LowerLevelThresholds);
            public System.Boolean LowerLevelThresholds
            {
                get { return GetProperty(LowerLevelThresholdsProperty); }
                private set { LoadProperty(LowerLevelThresholdsProperty, value); }
            }

            /// <summary>
            /// The name differs from its source. The query's column is "Code" from the category
            /// type table, which the fetches pass in as metricCode.
            /// </summary>
            public static readonly PropertyInfo<System.String> MetricCodeProperty = RegisterProperty<System.String>(c => c.MetricCode);
            public System.String MetricCode
            {
                get { return GetProperty(MetricCodeProperty); }
                private set { LoadProperty(MetricCodeProperty, value); }
            }

            /// <summary>
            /// Comes from the LEFT-JOINed extension table. When no live extension row matches, the
            /// column is NULL, yet it is read with the non-nullable boolean getter.
            /// </summary>
            public static readonly PropertyInfo<System.Boolean> TargetCustomProperty = RegisterProperty<System.Boolean>(c => c.TargetCustom);
            public System.Boolean TargetCustom
            {
                get { return GetProperty(TargetCustomProperty); }
                private set { LoadProperty(TargetCustomProperty, value); }
            }

            /// <summary>
            /// Read with the nullable getter, so this property can hold no value when the LEFT JOIN
            /// finds no live extension row.
            /// </summary>
            public static readonly PropertyInfo<System.Nullable<System.Boolean>> ActualCustomProperty = RegisterProperty<System.Nullable<System.Boolean>>(c => c.ActualCustom);
            public System.Nullable<System.Boolean> ActualCustom
            {
                get { return GetProperty(ActualCustomProperty); }
                private set { LoadProperty(ActualCustomProperty, value); }
            }

            /// <summary>
            /// Taken from the metric definition and not from the extension table, so it is read
            /// even when no extension row matches.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> STDMetricIdProperty = RegisterProperty<System.Guid>(c => c.STDMetricId);
            public System.Guid STDMetricId
            {
                get { return GetProperty(STDMetricIdProperty); }
                private set { LoadProperty(STDMetricIdProperty, value); }
            }

            /// <summary>
            /// Filled from the Action column. Rows from GetDelta always have a non-empty value here
            /// because of its filter, while rows from GetList may hold NULL or empty actions.
            /// </summary>
            public static readonly PropertyInfo<System.String> ItemActionProperty = RegisterProperty<System.String>(c => c.ItemAction);
            public System.String ItemAction
            {
                get { return GetProperty(ItemActionProperty); }
                private set { LoadProperty(ItemActionProperty, value); }
            }

            /// <summary>
            /// Filled from the RowNo column of the temporary item metrics table.
            /// </summary>
            public static readonly PropertyInfo<System.Int32> ItemRowNoProperty = RegisterProperty<System.Int32>(c => c.ItemRowNo);
            public System.Int32 ItemRowNo
            {
                get { return GetProperty(ItemRowNoProperty); }
                private set { LoadProperty(ItemRowNoProperty, value); }
            }

            /// <summary>
            /// Leaves every property at its type's default. Only the full constructor below fills
            /// the values.
            /// </summary>
            public Result()
            {}

            /// <summary>
            /// Both fetches call this positionally, with 23 arguments. Several neighbours share a
            /// type, such as the three decimals targetStart, problemStart and targetValue. If two
            /// of them swap places, the code still compiles but loads the wrong values, so the
            /// query columns and this order must be changed together.
            /// </summary>
            public Result(
                Guid portfolioId,
                Guid portfolioItemid,
                Guid metricId, 
                string metricName, 
                string metricDescription, 
                decimal metricWeighting, 
                Guid targetTypeId, 
                string targetTypeName, 
                int targetTypeSortOrder, 
                decimal targetStart,
                decimal problemStart, 
                decimal targetValue, 
                SmartDate targetDate, 
                bool absolute,
                Guid metricUnitId,
                string metricUnitName,
                bool lowerLevelThresholds,
                string metricCode, 
                bool targetCustom,
                bool? actualCustom,
                Guid stdMetricId,
                string itemAction, 
                int itemRowNo)
            {
                // Each assignment goes through a private setter into LoadProperty, so no
                // authorization check runs while the object is built.
                PortfolioId = portfolioId;
                PortfolioItemId = portfolioItemid;
                MetricId = metricId;
                MetricName = metricName;
                MetricDescription = metricDescription;
                MetricWeighting = metricWeighting;
                TargetTypeId = targetTypeId;
                TargetTypeName = targetTypeName;
                TargetTypeSortOrder = targetTypeSortOrder;
                TargetStart = targetStart;
                ProblemStart = problemStart;
                TargetValue = targetValue;
                TargetDate = targetDate;
                Absolute = absolute;
                MetricUnitId = metricUnitId;
                MetricUnitName = metricUnitName;
                LowerLevelThresholds = lowerLevelThresholds;
                MetricCode = metricCode;
                TargetCustom = targetCustom;
                ActualCustom = actualCustom;
                STDMetricId = stdMetricId;
                ItemAction = itemAction;
                ItemRowNo = itemRowNo;
            }
        }
    }
}
