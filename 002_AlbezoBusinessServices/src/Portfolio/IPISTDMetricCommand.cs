/*
 * Loads the full definition of one standard metric by id into the command's own properties,
 * including its category code and optional extension data. GetSTDMetricInfo sets STDMetricId on a
 * new command and calls DataPortal_Execute on it directly instead of going through DataPortal, so
 * the query runs in the caller's process. DataPortal_Execute builds a SELECT that joins the
 * metric, its category type and any live extension row. It then reads at most one row and copies
 * each column into the matching property. Every property except STDMetricId is output only, and
 * its value before the call is never read.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Core;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable()]
    public class IPISTDMetricCommand : CPCommandBase<IPISTDMetricCommand>
    {
        #region Properties

        /// <summary>
        /// Always returns true, so GetSTDMetricInfo never throws its SecurityException.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// Input key and the only property that DataPortal_Execute reads; it writes all the others.
        /// </summary>
        public static readonly PropertyInfo<Guid> STDMetricIdProperty = RegisterProperty<Guid>(p => p.STDMetricId);
        public Guid STDMetricId
        {
            get { return ReadProperty(STDMetricIdProperty); }
            set { LoadProperty(STDMetricIdProperty, value); }
        }

        /// <summary>
        /// Filled from IPISTDMetric.Name. If no row matches, this and the other outputs keep their
        /// unset defaults, and there is no separate not-found flag.
        /// </summary>
        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
        public string Name
        {
            get { return ReadProperty(NameProperty); }
            set { LoadProperty(NameProperty, value); }
        }

        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public string Description
        {
            get { return ReadProperty(DescriptionProperty); }
            set { LoadProperty(DescriptionProperty, value); }
        }

        public static readonly PropertyInfo<Guid> MetricTypeIdProperty = RegisterProperty<Guid>(p => p.MetricTypeId);
        public Guid MetricTypeId
        {
            get { return ReadProperty(MetricTypeIdProperty); }
            set { LoadProperty(MetricTypeIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> FreqTypeIdProperty = RegisterProperty<Guid>(p => p.FreqTypeId);
        public Guid FreqTypeId
        {
            get { return ReadProperty(FreqTypeIdProperty); }
            set { LoadProperty(FreqTypeIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> MetricCalcIdProperty = RegisterProperty<Guid>(p => p.MetricCalcId);
        public Guid MetricCalcId
        {
            get { return ReadProperty(MetricCalcIdProperty); }
            set { LoadProperty(MetricCalcIdProperty, value); }
        }

        public static readonly PropertyInfo<bool> TeamMetricProperty = RegisterProperty<bool>(p => p.TeamMetric);
        public bool TeamMetric
        {
            get { return ReadProperty(TeamMetricProperty); }
            set { LoadProperty(TeamMetricProperty, value); }
        }

        public static readonly PropertyInfo<Guid> TeamMetricCalcTypeIdProperty = RegisterProperty<Guid>(p => p.TeamMetricCalcTypeId);
        public Guid TeamMetricCalcTypeId
        {
            get { return ReadProperty(TeamMetricCalcTypeIdProperty); }
            set { LoadProperty(TeamMetricCalcTypeIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> CategoryTypeIdProperty = RegisterProperty<Guid>(p => p.CategoryTypeId);
        public Guid CategoryTypeId
        {
            get { return ReadProperty(CategoryTypeIdProperty); }
            set { LoadProperty(CategoryTypeIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> MetricUnitTypeIdProperty = RegisterProperty<Guid>(p => p.MetricUnitTypeId);
        public Guid MetricUnitTypeId
        {
            get { return ReadProperty(MetricUnitTypeIdProperty); }
            set { LoadProperty(MetricUnitTypeIdProperty, value); }
        }

        public static readonly PropertyInfo<decimal> TargetValueProperty = RegisterProperty<decimal>(p => p.TargetValue);
        public decimal TargetValue
        {
            get { return ReadProperty(TargetValueProperty); }
            set { LoadProperty(TargetValueProperty, value); }
        }

        public static readonly PropertyInfo<Guid> TargetTypeIdProperty = RegisterProperty<Guid>(p => p.TargetTypeId);
        public Guid TargetTypeId
        {
            get { return ReadProperty(TargetTypeIdProperty); }
            set { LoadProperty(TargetTypeIdProperty, value); }
        }

        public static readonly PropertyInfo<bool> SysDefProperty = RegisterProperty<bool>(p => p.SysDef);
        public bool SysDef
        {
            get { return ReadProperty(SysDefProperty); }
            set { LoadProperty(SysDefProperty, value); }
        }

        public static readonly PropertyInfo<bool> ActiveProperty = RegisterProperty<bool>(p => p.Active);
        public bool Active
        {
            get { return ReadProperty(ActiveProperty); }
            set { LoadProperty(ActiveProperty, value); }
        }

        /// <summary>
        /// Comes from IPICategoryType rather than from the metric row, matched on both MetricTypeId
        /// and CategoryTypeId.
        /// </summary>
        public static readonly PropertyInfo<string> CodeProperty = RegisterProperty<string>(p => p.Code);
        public string Code
        {
            get { return ReadProperty(CodeProperty); }
            set { LoadProperty(CodeProperty, value); }
        }

        /// <summary>
        /// Nullable because it comes from a LEFT OUTER JOIN, so it is null when the metric has no
        /// non-deleted extension row.
        /// </summary>
        public static readonly PropertyInfo<Guid?> STDMetricExtIdProperty = RegisterProperty<Guid?>(p => p.STDMetricExtId);
        public Guid? STDMetricExtId
        {
            get { return ReadProperty(STDMetricExtIdProperty); }
            set { LoadProperty(STDMetricExtIdProperty, value); }
        }

        /// <summary>
        /// Also taken from the extension row, so it is null both when no extension exists and when
        /// the column itself is NULL.
        /// </summary>
        public static readonly PropertyInfo<bool?> TargetCustomProperty = RegisterProperty<bool?>(p => p.TargetCustom);
        public bool? TargetCustom
        {
            get { return ReadProperty(TargetCustomProperty); }
            set { LoadProperty(TargetCustomProperty, value); }
        }

        #endregion

        /// <summary>
        /// Works synchronously in the current process and returns the same instance it populated.
        /// </summary>
        public static IPISTDMetricCommand GetSTDMetricInfo(Guid stdMetricId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var command = new IPISTDMetricCommand()
            {
                STDMetricId = stdMetricId
            };

            // Calls the method directly rather than through DataPortal.Execute, so there is no
            // data-portal serialization or server hop, and the database is reached from wherever
            // this code runs.
            command.DataPortal_Execute();

            return command;
        }

        protected override void DataPortal_Execute()
        {
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sSql = new StringBuilder(1024);
            sSql.AppendLine("SELECT ");
            sSql.AppendLine("   s.Name, s.Description, s.MetricTypeId, s.FreqTypeId, s.MetricCalcId, s.TeamMetric, s.TeamMetricCalcTypeId, s.CategoryTypeId,");
            sSql.AppendLine("   s.MetricUnitTypeId, s.TargetValue, s.TargetTypeId, s.SysDef, s.Active, c.Code, isme.STDMetricExtId, isme.TargetCustom  ");
            sSql.AppendLine("FROM ");
            sSql.AppendLine("   IPISTDMetric s WITH (NOLOCK) ");
            // The inner join drops the metric entirely if no IPICategoryType row has both matching
            // ids, so a metric with a missing category comes back as not found.
            sSql.AppendLine("   INNER JOIN IPICategoryType c WITH (NOLOCK) ON c.MetricTypeId = s.MetricTypeId AND c.CategoryTypeId = s.CategoryTypeId ");
            // Deleted is tested in the join condition rather than in WHERE, so a deleted or
            // missing extension still leaves the metric row, with NULL extension columns. Moving
            // the test to WHERE would drop those metrics.
            sSql.AppendLine("   LEFT OUTER JOIN IPISTDMetricExtension isme WITH (NOLOCK) ON s.STDMetricID = isme.STDMetricID AND isme.Deleted = 0x0 ");
            // Soft-deleted metrics are excluded, so a deleted id returns no row and all outputs
            // stay unset.
            sSql.AppendLine("   WHERE s.Deleted = 0x0 AND s.STDMetricId = @STDMetricId");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sSql.ToString()))
            {
                database.AddInParameter(dbCommand, "@STDMetricId", DbType.Guid, STDMetricId);

                if (dbCommand != null)
                {
                    using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                    {
                        // Only the first row is read. If several live extension rows exist for the
                        // metric, the join yields several rows and the rest are ignored, in no
                        // fixed order since there is no ORDER BY.
                        if (dataReader.Read())
                        {
                            // LoadProperty writes each field directly, the same path the public
                            // setters use.
                            LoadProperty(NameProperty, dataReader.GetString("Name"));
                            LoadProperty(DescriptionProperty, dataReader.GetString("Description"));
                            LoadProperty(MetricTypeIdProperty, dataReader.GetGuid("MetricTypeId"));
                            LoadProperty(FreqTypeIdProperty, dataReader.GetGuid("FreqTypeId"));
                            LoadProperty(MetricCalcIdProperty, dataReader.GetGuid("MetricCalcId"));
                            LoadProperty(TeamMetricProperty, dataReader.GetBoolean("TeamMetric"));
                            LoadProperty(TeamMetricCalcTypeIdProperty, dataReader.GetGuid("TeamMetricCalcTypeId"));
                            LoadProperty(CategoryTypeIdProperty, dataReader.GetGuid("CategoryTypeId"));
                            LoadProperty(MetricUnitTypeIdProperty, dataReader.GetGuid("MetricUnitTypeId"));
                            LoadProperty(TargetValueProperty, dataReader.GetDecimal("TargetValue"));
                            LoadProperty(TargetTypeIdProperty, dataReader.GetGuid("TargetTypeId"));
                            LoadProperty(SysDefProperty, dataReader.GetBoolean("SysDef"));
                            LoadProperty(ActiveProperty, dataReader.GetBoolean("Active"));
                            LoadProperty(CodeProperty, dataReader.GetString("Code"));
                            // These two columns use nullable reads because the left join can
                            // produce NULL for them.
                            LoadProperty(STDMetricExtIdProperty, dataReader.GetNullableGuid("STDMetricExtId"));
                            LoadProperty(TargetCustomProperty, dataReader.GetNullableBoolean("TargetCustom"));
                        }
                    }
                }
            }
        }
    }
}
