/*
 * Builds the exchange-rate lookup at run time. Each filter value that is set adds one fixed
 * condition and one named parameter. The conditions are joined with AND into the {0} slot of
 * RetrievalQuery, and Dapper runs the result on a new connection. Filter values never enter the
 * SQL text; they are passed only as parameters.
 */
using System.Collections.Generic;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.WebEntities.ExchangeRates;
using System.Linq;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.Data.Common;
using System.Data.SqlTypes;
using Albezo.WebApi.Models;
using Dapper;
using System.Data.SqlClient;

namespace Albezo.BusinessServices.Repositories.ExchangeRates
{
    /// <summary>
    /// Provides methods that are used to perform CRUD operations over Exchange Rate data.
    /// </summary>
    public class ExchangeRatesRepository : IExchangeRatesRepository
    {
        #region Methods
        #region Public

        /// <summary>
        /// This method will fetch all exchange rates based on the supplied filtering criteria.
        /// </summary>
        /// <param name="filter">Search criteria.</param>
        /// <returns>List of exchange rates.</returns>
        public IEnumerable<ExchangeRateDTO> Get(ExchangeRateFilterDTO filter = null)
        {
            // Conditions and parameters are added in pairs, so every @ name in the final text has
            // a value.
            List<string> whereClause = new List<string>();

            #region Dapper 
            DynamicParameters dbParameters = new DynamicParameters();
            // A null filter, or one with nothing set, leaves the list empty, and all rates are
            // returned.
            if (filter != null)
            {
                // Null and empty currency ids both mean no filter on that currency.
                if (filter.BaseCurrencyId != null && filter.BaseCurrencyId != string.Empty)
                {
                    whereClause.Add(@"er.BaseCurr = @BaseCurrency");
                    dbParameters.Add("@BaseCurrency", filter.BaseCurrencyId);
                }
                if (filter.ToCurrencyId != null && filter.ToCurrencyId != string.Empty)
                {
                    whereClause.Add(@"er.ToCurr = @ToCurrency");
                    dbParameters.Add("@ToCurrency", filter.ToCurrencyId);
                }
                if (filter.StartDate != null)
                {
                    // DateTime.MinValue counts as unset, so a default date adds no condition.
                    if (!filter.StartDate.Value.Equals(DateTime.MinValue))
                    {
                        whereClause.Add(@"er.StartDate >= @StartDate");
                        // Date drops the time of day, so 14:30 on a given day becomes midnight of
                        // that day.
                        dbParameters.Add("@StartDate", filter.StartDate.Value.Date);
                    }
                }
                if (filter.EndDate != null)
                {
                    if (!filter.EndDate.Value.Equals(DateTime.MinValue))
                    {
                        // Both date bounds test er.StartDate, so the result holds rates that start
                        // within the range; the rate's own EndDate is never compared.
                        whereClause.Add(@"er.StartDate <= @EndDate");
                        dbParameters.Add("@EndDate", filter.EndDate.Value.Date);
                    }
                }
            }
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // With BaseCurrencyId and EndDate set, {0} becomes " WHERE er.BaseCurr =
                // @BaseCurrency AND er.StartDate <= @EndDate"; with no conditions it becomes
                // empty. ToList runs before the connection is disposed.
                return connection.Query<ExchangeRateDTO>(
                    string.Format(
                        RetrievalQuery, whereClause.Count > 0 ? " WHERE " + string.Join(" AND ", whereClause) : string.Empty),
                        dbParameters, null, true, null, CommandType.Text).ToList();
            }
            #endregion
        }
        #endregion
        #region Private or Protected

        /// <summary>
        /// This Query is the retrieval query for fetching all the exchange rates based on the supplied search criteria.
        /// </summary>
        private const string RetrievalQuery = @"
        SELECT er.BaseCurr AS BaseCurrencyId, basecd.Description AS BaseCurrencyName, er.ToCurr AS ToCurrencyId,
        tocd.Description AS ToCurrencyName, er.ExchangeRateID AS ExchangeRateId, er.Rate AS ExchangeRate, er.StartDate, er.EndDate, er.CurrentRate, er.UpdatedOn,
        er.UpdatedBy AS UpdatedById, r.Name AS UpdatedByName
        FROM ExchangeRates er WITH (NOLOCK)
        INNER JOIN CurrencyDescription basecd WITH (NOLOCK) ON er.BaseCurr = basecd.Code
        INNER JOIN CurrencyDescription tocd WITH (NOLOCK) ON er.ToCurr = tocd.Code
        LEFT OUTER JOIN Resources r WITH (NOLOCK) ON er.UpdatedBy = r.ResourceId
        --insert where clause
        {0}
        ORDER BY BaseCurrencyName, ToCurrencyName, StartDate, ExchangeRate ";
        #endregion
        #endregion
    }
}
