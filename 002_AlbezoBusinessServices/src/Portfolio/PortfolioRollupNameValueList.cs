/*
 * Loads a read-only list of threshold rows for one portfolio, keyed by standard metric id. Each
 * Result holds that id, the sort order of the metric's target type, and the portfolio's green and
 * red thresholds. GetList sends the portfolio id through the CSLA data portal to DataPortal_Fetch.
 * DataPortal_Fetch runs one parameterised SQL query and adds a name/value pair for each row. A row
 * is kept only when its metric and target type are not flagged deleted.
 */
using System;
using Albezo.CommonServices.BO;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using Albezo.CommonServices.BO.Data;
using Csla;
using System.Data.Common;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable()]
    public class PortfolioRollupNameValueList : CPNameValueListBase<Guid, PortfolioRollupNameValueList.Result>
    {
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            public static readonly PropertyInfo<Guid> STDMetricIdProperty = RegisterProperty<Guid>(c => c.STDMetricId);
            public Guid STDMetricId 
            { 
                get 
                { 
                    return GetProperty(STDMetricIdProperty); 
                } 
                private set 
                { 
                    LoadProperty(STDMetricIdProperty, value); 
                } 
            }

            public static readonly PropertyInfo<int> SortOrderProperty = RegisterProperty<int>(c => c.SortOrder);
            public int SortOrder 
            { 
                get 
                { 
                    return GetProperty(SortOrderProperty); 
                } 
                private set 
                { 
                    LoadProperty(SortOrderProperty, value); 
                } 
            }

            public static readonly PropertyInfo<decimal> PortfolioThresholdGreenProperty = RegisterProperty<decimal>(c => c.PortfolioThresholdGreen);
            public decimal PortfolioThresholdGreen 
            { 
                get 
                { 
                    return GetProperty(PortfolioThresholdGreenProperty); 
                } 
                private set 
                { 
                    LoadProperty(PortfolioThresholdGreenProperty, value); 
                } 
            }

            public static readonly PropertyInfo<decimal> PortfolioThresholdRedProperty = RegisterProperty<decimal>(c => c.PortfolioThresholdRed);
            public decimal PortfolioThresholdRed 
            { 
                get 
                { 
                    return GetProperty(PortfolioThresholdRedProperty); 
                } 
                private set 
                { 
                    LoadProperty(PortfolioThresholdRedProperty, value); 
                } 
            }

            public Result()
            { }

            /// <summary>
            /// STDMetricId stored here is also the key of the pair that holds this Result.
            /// </summary>
            public Result(Guid sTDMetricId, int sortOrder, decimal portfolioThresholdGreen, decimal portfolioThresholdRed)
            {
                this.STDMetricId = sTDMetricId;
                this.SortOrder = sortOrder;
                this.PortfolioThresholdGreen = portfolioThresholdGreen;
                this.PortfolioThresholdRed = portfolioThresholdRed;
            }
        }

        public static PortfolioRollupNameValueList GetList(Guid portfolioId)
        {
            // Wrapping the id in SingleCriteria<Guid> routes the call to the DataPortal_Fetch
            // overload that takes it.
            return DataPortal.Fetch<PortfolioRollupNameValueList>(new SingleCriteria<Guid>(portfolioId));
        }

        protected void DataPortal_Fetch(SingleCriteria<Guid> criteria)
        {
            // The list is opened for writing and notifications are suppressed for the load; both
            // are restored at the end, leaving the list read-only again.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();
           
            StringBuilder txtBuilder = new StringBuilder(512);
            txtBuilder.AppendLine("SELECT m.stdmetricid, ");
            txtBuilder.AppendLine("       t.sortorder, ");
            txtBuilder.AppendLine("       pm.PortfolioThresholdGreen, ");
            txtBuilder.AppendLine("       pm.PortfolioThresholdRed ");
            // WITH (NOLOCK) reads without taking shared locks, so rows being changed by other
            // transactions can be read uncommitted.
            txtBuilder.AppendLine("FROM   portfoliometricstemp pm WITH (NOLOCK) ");
            txtBuilder.AppendLine("       INNER JOIN ipimetrictemp m WITH (NOLOCK) ");
            txtBuilder.AppendLine("         ON m.metricid = pm.metricid ");
            // Besides the deleted = 0 filters, the INNER JOINs drop portfolio metrics that lack a
            // matching metric or target type row.
            txtBuilder.AppendLine("            AND m.deleted = 0 ");
            txtBuilder.AppendLine("       INNER JOIN ipitargettype t WITH (NOLOCK) ");
            txtBuilder.AppendLine("         ON m.thresholdontargettypeid = t.targettypeid ");
            txtBuilder.AppendLine("            AND t.deleted = 0 ");
            txtBuilder.AppendLine("WHERE  pm.portfolioid = @PortfolioId ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, txtBuilder.ToString()))
            {
                // The portfolio id is bound as a Guid parameter rather than concatenated into the
                // query text.
                database.AddInParameter(command, "@PortfolioId", DbType.Guid, criteria.Value);
                // The using blocks dispose the reader and command even when reading throws.
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // The pair's key and the Result's STDMetricId come from the same column,
                        // so lookups by key find the row's own metric.
                        this.Add(new NameValuePair(reader.GetGuid("STDMetricId"), new Result(reader.GetGuid("STDMetricId"), reader.GetInt32("SortOrder"), reader.GetDecimal("PortfolioThresholdGreen"), reader.GetDecimal("PortfolioThresholdRed"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
    }
}
