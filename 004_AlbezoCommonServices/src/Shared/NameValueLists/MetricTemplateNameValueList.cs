/*
 * Builds a read-only lookup of standard metrics keyed by STDMetricId, where each value is a Result
 * holding the metric's name, description, unit type, category code and optional extension
 * settings. GetList without arguments lists active, non-deleted metrics in the allowed category
 * codes. GetList with a portfolio id also adds metrics that a non-deleted IPIMetric ties to that
 * portfolio, even when they are inactive or deleted. Both calls go through the CSLA data portal,
 * which picks the DataPortal_Fetch overload matching the criteria passed. Both overloads map rows
 * into Result the same way.
 */
using System;
using System.Linq;
using System.Text;

using Csla;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// MetricTemplate CPNameValueList
    /// </summary>
    [Serializable()]
    public class MetricTemplateNameValueList : CPNameValueListBase<System.Guid, MetricTemplateNameValueList.Result>
    {
        /// <summary>
        /// No criteria is passed, so the data portal runs the parameterless DataPortal_Fetch.
        /// </summary>
        public static MetricTemplateNameValueList GetList()
        {
            return DataPortal.Fetch<MetricTemplateNameValueList>();
        }
        /// <summary>
        /// Wrapping the portfolio id in SingleCriteria routes the call to the DataPortal_Fetch
        /// overload that takes that criteria type.
        /// </summary>
        public static MetricTemplateNameValueList GetList(Guid portfolioId)
        {
            return DataPortal.Fetch<MetricTemplateNameValueList>(new SingleCriteria<Guid>(portfolioId));
        }

        /// <summary>
        /// Fills the list with every active, non-deleted metric whose unit type is not deleted and
        /// whose category code is in the allowed list; extension data is joined in when it exists.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var database = CPUtilities.CreateDatabase();
            var commandText = new StringBuilder(512);

            commandText.Append("SELECT s.STDMetricId, ");
            // The two Name columns are aliased to sname and uname because both tables have a Name
            // column; the reader below looks them up by these aliases.
            commandText.Append("       s.Name as sname, ");
            commandText.Append("       s.Description, ");
            commandText.Append("       u.metricTargetUnitTypeId, ");
            commandText.Append("       u.Name as uname, ");
            commandText.Append("       c.code, ");
            commandText.Append("       isme.STDMetricExtId, ");
            commandText.Append("       isme.TargetCustom, ");
            commandText.Append("       isme.TargetFieldType, ");
            commandText.Append("       isme.ActualCustom, ");
            commandText.Append("       isme.ActualFieldType ");
            commandText.Append("FROM   IPISTDMetric s WITH (NOLOCK) ");
            commandText.Append("       INNER JOIN IPIMetricUnitType u WITH (NOLOCK) ON s.metricUnitTypeId=u.metricTargetUnitTypeId ");
            commandText.Append("       INNER JOIN IPICategoryType c WITH (NOLOCK) ON c.metrictypeid=s.metrictypeid AND c.categorytypeid=s.categorytypeid ");
            // The LEFT OUTER JOIN keeps metrics that have no non-deleted extension row, and for
            // those every isme column comes back NULL. The Deleted test sits in the ON clause
            // rather than in WHERE, so a deleted extension yields NULLs instead of dropping the
            // metric.
            commandText.Append("       LEFT OUTER JOIN IPISTDMetricExtension isme WITH (NOLOCK) ON isme.STDMetricId = s.STDMetricId AND isme.Deleted = 0x0 ");
            commandText.Append("WHERE  (s.deleted=0x0 ");
            commandText.Append("       AND u.deleted=0x0 ");
            commandText.Append("       AND s.active=0x1 ");
            //Removing S and T (SCOPE and TIME) from the list
            commandText.Append("       AND c.code IN ('PFC','PFR','PEF','PCT','PSA','PCH','PSB','PEB','PCP','0', 'D0','PPB','PBB')) ");
            commandText.Append("ORDER BY s.name, ");
            commandText.Append("       c.sortorder");

            using (var command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                using (var dataReader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (dataReader.Read())
                    {
                        // One pair per row, keyed by STDMetricId. The extension id and the two
                        // Custom flags use the nullable getters because the outer join can leave
                        // them NULL. The constructor takes TargetCustom and ActualCustom before
                        // the two field types, which is not the SELECT order, so the arguments
                        // must stay in constructor order.
                        Add(
new NameValuePair(
    dataReader.GetGuid("STDMetricId"),
    new Result(dataReader.GetGuid("STDMetricId")
        , dataReader.GetString("sname")
        , dataReader.GetString("Description")
        , dataReader.GetGuid("metricTargetUnitTypeId")
        , dataReader.GetString("uname")
        , dataReader.GetString("code")
        , dataReader.GetNullableGuid("STDMetricExtId")
        , dataReader.GetNullableBoolean("TargetCustom")
        , dataReader.GetNullableBoolean("ActualCustom")
        , dataReader.GetString("TargetFieldType")
        , dataReader.GetString("ActualFieldType")
        )));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Reads the same columns as the parameterless fetch but widens the row set: a row
        /// qualifies when it is active and non-deleted with a non-deleted unit type, or when its
        /// metric is referenced by the given portfolio.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<Guid> criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var singleCriteria = criteria.Value;
            var database = CPUtilities.CreateDatabase();
            var commandText = new StringBuilder(512);

            commandText.Append("SELECT s.STDMetricId, ");
            commandText.Append("       s.Name as sname, ");
            commandText.Append("       s.Description, ");
            commandText.Append("       u.metricTargetUnitTypeId, ");
            commandText.Append("       u.Name as uname, ");
            commandText.Append("       c.code, ");
            commandText.Append("       isme.STDMetricExtId, ");
            commandText.Append("       isme.TargetCustom, ");
            commandText.Append("       isme.TargetFieldType, ");
            commandText.Append("       isme.ActualCustom, ");
            commandText.Append("       isme.ActualFieldType ");
            commandText.Append("FROM   IPISTDMetric s WITH (NOLOCK) ");
            commandText.Append("       INNER JOIN IPIMetricUnitType u WITH (NOLOCK) ON s.metricUnitTypeId=u.metricTargetUnitTypeId ");
            // Here the category code filter is part of the join condition rather than the WHERE
            // clause, so it applies to both halves of the OR below; a portfolio metric outside
            // these codes is still left out.
            commandText.Append("       INNER JOIN IPICategoryType c WITH (NOLOCK) ON c.metrictypeid=s.metrictypeid AND c.categorytypeid=s.categorytypeid AND c.code IN ('PFC','PFR','PEF','PCT','PSA','PCH','PSB','PEB','PCP','0', 'D0','PPB','PBB') ");
            commandText.Append("       LEFT OUTER JOIN IPISTDMetricExtension isme WITH (NOLOCK) ON isme.STDMetricId = s.STDMetricId AND isme.Deleted = 0x0 ");
            commandText.Append("WHERE  (s.deleted=0x0 ");
            commandText.Append("       AND u.deleted=0x0 ");
            // The first group covers the ordinary active metrics. The OR group adds portfolio
            // metrics even when they are inactive or deleted, or their unit type is deleted.
            commandText.Append("       AND s.active=0x1) ");
            commandText.Append("       OR ");
            commandText.Append("       (s.STDMetricId IN ");
            // The subquery returns STDMetricIds that have a non-deleted IPIMetric whose MetricId
            // is listed in PortfolioMetrics for @PortfolioId. For example, if portfolio P lists
            // MetricId M and IPIMetric M points to standard metric S with Deleted 0, then S is
            // included even when S.active is 0. Inside the subquery c names IPIMetric; the outer c
            // used in ORDER BY is still the category type.
            commandText.Append("             (SELECT a.STDMetricId ");
            commandText.Append("             FROM IPISTDMetric a WITH (NOLOCK) ");
            commandText.Append("             INNER JOIN PortfolioMetrics b  WITH (NOLOCK) ON b.portfolioId = @PortfolioId ");
            commandText.Append("             INNER JOIN IPIMetric c WITH (NOLOCK) ON a.STDMetricId=c.STDMetricId AND b.MetricId=c.MetricId AND c.deleted=0x0)) ");
            commandText.Append("ORDER BY s.name, ");
            commandText.Append("        c.sortorder");

            using (var command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                // The portfolio id is bound as a Guid parameter rather than placed in the SQL
                // text; its name must match @PortfolioId in the subquery.
                database.AddInParameter(command, "@PortfolioId", System.Data.DbType.Guid, criteria.Value);
                           
                using (var dataReader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (dataReader.Read())
                    {
                        // Row mapping matches the parameterless fetch exactly, so a column added
                        // to one query must be added to both, along with the reader calls and
                        // Result.
                        Add(
                            new NameValuePair(
                                dataReader.GetGuid("STDMetricId"),
                                new Result(dataReader.GetGuid("STDMetricId")
                                    , dataReader.GetString("sname")
                                    , dataReader.GetString("Description")
                                    , dataReader.GetGuid("metricTargetUnitTypeId")
                                    , dataReader.GetString("uname")
                                    , dataReader.GetString("code")
                                    , dataReader.GetNullableGuid("STDMetricExtId")
                                    , dataReader.GetNullableBoolean("TargetCustom")
                                    , dataReader.GetNullableBoolean("ActualCustom")
                                    , dataReader.GetString("TargetFieldType")
                                    , dataReader.GetString("ActualFieldType")
                                    )));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Immutable value for one metric row; every property is a CSLA registered property whose
        /// private setter uses LoadProperty, so values are set only through the constructor.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {

            #region properties

            public static readonly PropertyInfo<Guid> STDMetricIdProperty = RegisterProperty<Guid>(c => c.STDMetricId);
            public Guid STDMetricId
            {
                get
                {
                    return this.GetProperty(STDMetricIdProperty);
                }
                private set
                {
                    this.LoadProperty(STDMetricIdProperty, value);
                }
            }

            public static readonly PropertyInfo<String> NameProperty = RegisterProperty<String>(c => c.Name);
            public String Name
            {
                get
                {
                    return this.GetProperty(NameProperty);
                }
                private set
                {
                    this.LoadProperty(NameProperty, value);
                }
            }

            public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(c => c.Description);
            public String Description
            {
                get
                {
                    return this.GetProperty(DescriptionProperty);
                }
                private set
                {
                    this.LoadProperty(DescriptionProperty, value);
                }
            }

            /// <summary>
            /// TargetUnitTypeId and TargetUnitTypeName come from the IPIMetricUnitType join
            /// (metricTargetUnitTypeId and uname), not from the metric table.
            /// </summary>
            public static readonly PropertyInfo<Guid> TargetUnitTypeIdProperty = RegisterProperty<Guid>(c => c.TargetUnitTypeId);
            public Guid TargetUnitTypeId
            {
                get
                {
                    return this.GetProperty(TargetUnitTypeIdProperty);
                }
                private set
                {
                    this.LoadProperty(TargetUnitTypeIdProperty, value);
                }
            }

            public static readonly PropertyInfo<String> TargetUnitTypeNameProperty = RegisterProperty<String>(c => c.TargetUnitTypeName);
            public String TargetUnitTypeName
            {
                get
                {
                    return this.GetProperty(TargetUnitTypeNameProperty);
                }
                private set
                {
                    this.LoadProperty(TargetUnitTypeNameProperty, value);
                }
            }

            public static readonly PropertyInfo<String> CodeProperty = RegisterProperty<String>(c => c.Code);
            public String Code
            {
                get
                {
                    return this.GetProperty(CodeProperty);
                }
                private set
                {
                    this.LoadProperty(CodeProperty, value);
                }
            }

            /// <summary>
            /// STDMetricExtId, TargetCustom and ActualCustom are nullable because a metric without
            /// an extension row has no values for them.
            /// </summary>
            public static readonly PropertyInfo<Guid?> STDMetricExtIdProperty = RegisterProperty<Guid?>(c => c.STDMetricExtId);
            public Guid? STDMetricExtId
            {
                get
                {
                    return this.GetProperty(STDMetricExtIdProperty);
                }
                private set
                {
                    this.LoadProperty(STDMetricExtIdProperty, value);
                }
            }

            public static readonly PropertyInfo<bool?> TargetCustomProperty = RegisterProperty<bool?>(c => c.TargetCustom);
            public bool? TargetCustom
            {
                get
                {
                    return this.GetProperty(TargetCustomProperty);
                }
                private set
                {
                    this.LoadProperty(TargetCustomProperty, value);
                }
            }

            public static readonly PropertyInfo<bool?> ActualCustomProperty = RegisterProperty<bool?>(c => c.ActualCustom);
            public bool? ActualCustom
            {
                get
                {
                    return this.GetProperty(ActualCustomProperty);
                }
                private set
                {
                    this.LoadProperty(ActualCustomProperty, value);
                }
            }

            public static readonly PropertyInfo<String> TargetFieldTypeProperty = RegisterProperty<String>(c => c.TargetFieldType);
            public String TargetFieldType
            {
                get
                {
                    return this.GetProperty(TargetFieldTypeProperty);
                }
                private set
                {
                    this.LoadProperty(TargetFieldTypeProperty, value);
                }
            }

            public static readonly PropertyInfo<String> ActualFieldTypeProperty = RegisterProperty<String>(c => c.ActualFieldType);
            public String ActualFieldType
            {
                get
                {
                    return this.GetProperty(ActualFieldTypeProperty);
                }
                private set
                {
                    this.LoadProperty(ActualFieldTypeProperty, value);
                }
            }

            #endregion

            #region constructors
            public Result()
            {
                //constructor for deserialization
            }

            /// <summary>
            /// keyField becomes STDMetricId and equals the pair's key; the two Custom flags come
            /// before the two field types.
            /// </summary>
            public Result(
                Guid keyField,
                String nameField,
                String descriptionField,
                Guid targetUnitTypeIdField,
                String targetUnitTypeNameField,
                String codeField,
                Guid? stdMetricExtIdField,
                bool? targetCustomField,
                bool? actualCustomField,
                String targetFieldTypeField,
                String actualFieldTypeField
                )
            {
                STDMetricId = keyField;
                Name = nameField;
                Description = descriptionField;
                TargetUnitTypeId = targetUnitTypeIdField;
                TargetUnitTypeName = targetUnitTypeNameField;
                Code = codeField;
                STDMetricExtId = stdMetricExtIdField;
                TargetCustom = targetCustomField;
                ActualCustom = actualCustomField;
                TargetFieldType = targetFieldTypeField;
                ActualFieldType = actualFieldTypeField;
            }



            #endregion
        }
    }
}
