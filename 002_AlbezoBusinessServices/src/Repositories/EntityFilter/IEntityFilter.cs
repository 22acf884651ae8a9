namespace Albezo.BusinessServices.Repositories.EntityFilter
{
    using System.Collections.Generic;

    /// <summary>
    /// Shared filter for entity list queries; implementations emit SQL fragments built from its
    /// settings.
    /// </summary>
    public interface IEntityFilter
    {
        /// <summary>
        /// Filter values keyed by name.
        /// </summary>
        IDictionary<string, object> Filters { get; set; }

        /// <summary>
        /// Also returns the alternate name of each entity when set.
        /// </summary>
        bool IncludeAlternateName { get; set; }

        /// <summary>
        /// When set, results are limited to recently accessed items, using the recent access fetch
        /// and join.
        /// </summary>
        bool IntersectRecent { get; set; }

        /// <summary>
        /// Null leaves the number of returned items unlimited by this setting.
        /// </summary>
        int? MaxItems { get; set; }

        /// <summary>
        /// Gets the segement of SQL based on the single SQL replacement parameter and the entity data filters defined by the view.
        /// </summary>
        /// <param name="searchValue">Search criteria value.</param>
        /// <param name="entityFilter">The string to search in such as projectservername.queues.qe_query ='QueCUS'.</param>
        /// <returns>Filtered SQL segement.</returns>
        string GetFilter(string searchValue, string entityFilter);

        /// <summary>
        /// Gets the segement of SQL based on entity filter.
        /// </summary>
        /// <typeparam name="T">Type of search values.</typeparam>
        /// <param name="searchValues">Search Values.</param>
        /// <param name="entityFilter">The string to search in such as projectservername.queues.qe_query ='QueCUS'.</param>
        /// <returns>Filtered SQL segement.</returns>
        string GetFilter<T>(T[] searchValues, string entityFilter);

        /// <summary>
        /// Gets the server database segement of SQL.
        /// </summary>
        /// <returns>The filtered SQL.</returns>
        string GetFilterSql();

        /// <summary>
        /// Gets the recent access to fetch the entity types.
        /// </summary>
        /// <param name="entityTypes">The entity types.</param>
        /// <returns>The sql string.</returns>
        string GetRecentAccessFetch(params string[] entityTypes);

        /// <summary>
        /// Gets the recent access left join with the join column name in ProjectServer databas.
        /// </summary>
        /// <param name="joinColumnName">Name of the join column.</param>
        /// <returns>The sql string.</returns>
        string GetRecentAccessJoin(string joinColumnName);

        /// <summary>
        /// Gets the recent item order.
        /// </summary>
        /// <returns>The sql string.</returns>
        string GetRecentItemOrder();

        /// <summary>
        /// Gets server settings SQL without system settings, depends on the Instance Name and using the instance name.
        /// </summary>
        /// <returns>The sql string.</returns>
        string GetServerSettingsQuery();

        /// <summary>
        /// Gets the defined max records for the entity view definition in AlbezoTec database.
        /// </summary>
        /// <returns>The sql.</returns>
        string GetTopRecords();
    }
}
