using System.Collections.Generic;
using System.Linq;

namespace Albezo.BusinessServices.Repositories.EntityFilter
{
    /// <summary>
    /// Represents an implementation of <see cref="IEntityFilter"/>.
    /// </summary>
    public class EntityFilter : IEntityFilter
    {
        #region Constants and Fields

        /// <summary>
        /// The get recent access fetch part of 'EntityFilter' query.
        /// </summary>
        private const string RecentAccessFetch = @"DECLARE @RecentItems TABLE(EntityId UNIQUEIDENTIFIER, RecentOrder INT IDENTITY(1,1));
DECLARE @RecentAccess VARCHAR(MAX);

SELECT @RecentAccess = RecentAccess
FROM RecentAccess WITH(NOLOCK)
WHERE ResourceId = @LoggedInUserId;

INSERT INTO @RecentItems(EntityId)
       SELECT x.EntityId
       FROM OPENJSON(@RecentAccess, 
                     N'$') WITH(Entity VARCHAR(3) N'$.Entity', EntityId UNIQUEIDENTIFIER N'$.EntityId') AS x
       WHERE x.Entity IN ({0});";

        /// <summary>
        /// The get recent access join part of 'EntityFilter' query.
        /// </summary>
        private const string RecentAccessJoin = "INNER JOIN @RecentItems ri ON ri.EntityId = {0}";

        /// <summary>
        /// The get recent item order part of 'EntityFilter' query.
        /// </summary>
        private const string RecentItemOrder = "ORDER BY ri.RecentOrder";

        /// <summary>
        /// The get server settings query part of 'EntityFilter' query.
        /// </summary>
        private const string ServerSettingsQuery = @"
DECLARE @AlternateNameSeparator NVARCHAR(3);
SELECT @AlternateNameSeparator = ISNULL(ss.AlternateNameSeparator, '') FROM ServerSettings ss WITH (NOLOCK);
";

        /// <summary>
        /// The get top records part of 'EntityFilter' query.
        /// </summary>
        private const string TopRecords = "TOP {0} ";

        #endregion

        #region IEntityFilter

        /// <summary>
        /// Retrieve the partial SQL query based on the nominated <paramref name="searchValue"/>.
        /// </summary>
        /// <param name="searchValue">The search value.</param>
        /// <param name="entityFilter">The entity filter.</param>
        /// <returns>
        /// The partial sql string if <paramref name="searchValue"/> is not null or whitespace;
        /// otherwise <see cref="string.Empty"/>.
        /// </returns>
        public virtual string GetFilter(string searchValue, string entityFilter)
        {
            // Whitespace counts as no search value, so the fragment is left out.
            return !string.IsNullOrWhiteSpace(searchValue) ? entityFilter : string.Empty;
        }

        /// <summary>
        /// Retrieve the partial SQL query based on the nominated <paramref name="searchValues"/>.
        /// </summary>
        /// <typeparam name="T">The type of search values.</typeparam>
        /// <param name="searchValues">The search values.</param>
        /// <param name="entityFilter">The entity filter.</param>
        /// <returns>
        /// The partial sql string if <paramref name="searchValues"/> is not null and contains values;
        /// otherwise <see cref="string.Empty"/>.
        /// </returns>
        public virtual string GetFilter<T>(T[] searchValues, string entityFilter)
        {
            // Both null and a zero-length array drop the fragment.
            return (searchValues != null && searchValues.Any()) ? entityFilter : string.Empty;
        }

        /// <summary>
        /// Retrieve the partial SQL query to add constraint to the query.
        /// </summary>
        /// <returns>A blank string.</returns>
        public virtual string GetFilterSql()
        {
            return string.Empty;
        }

        /// <summary>
        /// Retrieve the partial SQL query to optimize performance if client wants to return Recent
        /// Access</summary>
        /// <param name="entityTypes">The entity types.</param>
        /// <returns>
        /// An SQL query which will fetch the entityIds for all the recent entities of the user if
        /// <see cref="IntersectRecent"/> is <c>true</c>; otherwise <see cref="string.Empty"/>.
        /// </returns>
        public string GetRecentAccessFetch(params string[] entityTypes)
        {
            // Entity codes are quoted and placed straight into the SQL, so they must be fixed
            // literals. An empty list gives IN (''), which matches no rows.
            return
                this.IntersectRecent
                    ? string.Format(RecentAccessFetch, entityTypes.Any() ? string.Join(",", entityTypes.Select(x => $"'{x}'")) : "''")
                    : string.Empty;
        }

        /// <summary>
        /// Retrieve the partial SQL query to intersect the recently accessed entities if
        /// <see cref="IntersectRecent"/> is <c>true</c>; otherwise default to
        /// <see cref="string.Empty"/>.
        /// </summary>
        /// <param name="joinColumnName">The entity Id column to join with.</param>
        /// <returns>
        /// An SQL query that will add the join to intersect recently accessed entities if <see
        /// cref="IntersectRecent"/> is <c>true</c>; otherwise <see cref="string.Empty"/>.
        /// </returns>
        public string GetRecentAccessJoin(string joinColumnName)
        {
            // joinColumnName is pasted into the SQL as it is and must be a column expression in
            // scope at the join.
            return this.IntersectRecent ? string.Format(RecentAccessJoin, joinColumnName) : string.Empty;
        }

        /// <summary>
        /// Retrieve the partial SQL query to order the records by the recently accessed items.
        /// </summary>
        /// <returns>The partial SQL query string.</returns>
        public string GetRecentItemOrder()
        {
            // Only valid when the ri alias from GetRecentAccessJoin is in the query.
            return RecentItemOrder;
        }

        /// <summary>
        /// Retrieve the partial SQL query that reads the server settings.
        /// </summary>
        /// <returns>The partial SQL query string.</returns>
        public string GetServerSettingsQuery()
        {
            return ServerSettingsQuery;
        }

        /// <summary>
        /// Retrieve the partial SQL query to set the top records if the <see cref="MaxItems"/> is
        /// set; otherwise default to <see cref="string.Empty"/>.
        /// </summary>
        /// <returns>TOP query string or empty string.</returns>
        public string GetTopRecords()
        {
            // Asks for one row more than MaxItems, so a caller can tell there are more; MaxItems
            // 50 gives "TOP 51 ".
            return this.MaxItems.HasValue ? string.Format(TopRecords, (this.MaxItems.Value + 1).ToString()) : string.Empty;
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets a value indicating whether or not alternate names should be included.
        /// </summary>
        public bool IncludeAlternateName { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the current instance should intersect recent.
        /// </summary>
        public bool IntersectRecent { get; set; }

        /// <summary>
        /// Gets or sets the maximum items to load.
        /// </summary>
        public int? MaxItems { get; set; }

        /// <summary>
        /// Gets or sets the Filters.
        /// </summary>
        /// <value>The filters.</value>
        public IDictionary<string, object> Filters { get; set; } = new Dictionary<string, object>();

        #endregion
    }
}
