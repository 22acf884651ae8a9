using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.Cookie;

using Dapper;

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.Cookie
{
    /// <summary>
    /// Represents an implementation of <see cref="ICookieRepository"/>.
    /// </summary>
    public class CookieRepository : ICookieRepository
    {
        #region Constants

        private const string DeleteCookieQuery =
@"
DELETE Cookies
WHERE
    Rid = @ResourceId
    AND ObjId = @ObjId
    AND ObjId2 = @ObjId2;";

        /// <summary>
        /// Removes every row for the resource and object, whatever its ObjId2.
        /// </summary>
        private const string DeleteCookiesQuery =
@"
DELETE Cookies
WHERE
    Rid = @ResourceId
    AND ObjId = @ObjId;";

        /// <summary>
        /// NOLOCK allows reading uncommitted rows, so a read can see a save or delete that is still
        /// in progress. TOP 1 limits the result to one row even if the key matches several.
        /// </summary>
        private const string GetCookieQuery =
@"
SELECT TOP 1 c.Rid, c.ObjId, c.ObjId2, c.XMLStr, c.UpdatedOn
FROM Cookies c WITH (NOLOCK)
WHERE
    c.Rid = @ResourceId
    AND c.ObjId = @ObjId
    AND c.ObjId2 = @ObjId2;";

        /// <summary>
        /// Returns every ObjId2 stored under one resource and object. The result is empty when none
        /// match.
        /// </summary>
        private const string GetCookiesQuery =
@"
SELECT c.Rid, c.ObjId, c.ObjId2, c.XMLStr, c.UpdatedOn
FROM Cookies c WITH (NOLOCK)
WHERE
    c.Rid = @ResourceId
    AND c.ObjId = @ObjId;";

        /// <summary>
        /// This is an upsert on the (Rid, ObjId, ObjId2) key. An existing row gets its XML
        /// replaced, and both paths stamp UpdatedOn with the server's GETDATE(), so any UpdatedOn
        /// on the model is ignored. NOCOUNT suppresses row-count messages for the duration of the
        /// statement.
        /// </summary>
        private const string SaveCookieQuery =
@"
SET NOCOUNT ON;

MERGE Cookies AS target
USING
(
    SELECT @ResourceId,
           @ObjId,
           @ObjId2,
           @XmlStr 
) AS source (Rid, ObjId, ObjId2, XmlStr)
ON
(
    target.Rid = source.Rid
    AND target.ObjId = source.ObjId
    AND target.ObjId2 = source.ObjId2
)
WHEN MATCHED
THEN UPDATE SET
    XmlStr = source.XmlStr,
    UpdatedOn = GETDATE()
WHEN NOT MATCHED
THEN INSERT(Rid, ObjId, ObjId2, XmlStr, UpdatedOn)
    VALUES
(
    source.Rid,
    source.ObjId,
    source.ObjId2,
    source.XmlStr,
    GETDATE()
);

SET NOCOUNT OFF;
";

        /// <summary>
        /// The {0} placeholder receives the generated UNION of parameterised SELECTs. Only
        /// parameter names are formatted in, and the values go through DynamicParameters. The
        /// table-variable columns set the types the values are converted to before the MERGE.
        /// </summary>
        private const string SaveCookiesQuery =
@"
SET NOCOUNT ON;

DECLARE @Cookies TABLE
(
    ResourceId UNIQUEIDENTIFIER,
    ObjId VARCHAR(500),
    ObjId2 NVARCHAR(500),
    XmlStr NVARCHAR(MAX)
);

INSERT INTO @Cookies
(
    ResourceId,
    ObjId,
    ObjId2,
    XmlStr
)
{0};

MERGE Cookies AS target
USING
(
    SELECT ResourceId,
           ObjId,
           ObjId2,
           XmlStr 
    FROM @Cookies k
) AS source (Rid, ObjId, ObjId2, XmlStr)
ON
(
    target.Rid = source.Rid
    AND target.ObjId = source.ObjId
    AND target.ObjId2 = source.ObjId2
)
WHEN MATCHED
THEN UPDATE SET
    XmlStr = source.XmlStr,
    UpdatedOn = GETDATE()
WHEN NOT MATCHED
THEN INSERT(Rid, ObjId, ObjId2, XmlStr, UpdatedOn)
    VALUES
(
    source.Rid,
    source.ObjId,
    source.ObjId2,
    source.XmlStr,
    GETDATE()
);

SET NOCOUNT OFF;
";

        #endregion Constants

        #region Fields

        private readonly IConnectionProvider _connectionProvider;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="CookieRepository"/> class.
        /// </summary>
        /// <param name="connectionProvider">The connection provider.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="connectionProvider"/> is null.</exception>
        public CookieRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Deletes the specified cookie.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <param name="objId">The object identifier.</param>
        /// <param name="objId2">The object identifier2.</param>
        /// <exception cref="ArgumentNullException">
        /// Thrown if <paramref name="resourceId"/> is <see langword="null"/>.
        /// Thrown if <paramref name="objId"/> is <see langword="null"/> or empty.
        /// Thrown if <paramref name="objId2"/> is <see langword="null"/>.
        /// </exception>
        public void DeleteCookie(Guid resourceId, string objId, string objId2)
        {
            // The Guid is a value type, so this check never sees null.
            resourceId.ArgumentIsNotNull(nameof(resourceId));
            // An empty objId is rejected. An empty objId2 is accepted and matched as stored.
            objId.ArgumentIsNotNullOrEmpty(nameof(objId));
            objId2.ArgumentIsNotNull(nameof(objId2));

            // Suppress runs the statement outside any ambient transaction from the caller. It
            // commits on its own and is not rolled back with the caller's work. Every method in
            // this class follows the same pattern.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    var parameters = new { ResourceId = resourceId, ObjId = objId, ObjId2 = objId2 };
                    connection.Execute(DeleteCookieQuery, parameters);
                }
            }
        }

        /// <summary>
        /// Deletes the specified cookies.
        /// </summary>
        /// <param name="resourceId">The cookie resource.</param>
        /// <param name="objId">The cookie object identifier.</param>
        /// <exception cref="ArgumentNullException">
        /// Thrown if <paramref name="resourceId"/> is <see langword="null"/>.
        /// Thrown if <paramref name="objId"/> is <see langword="null"/> or empty.
        /// </exception>
        public void DeleteCookies(Guid resourceId, string objId)
        {
            // Only objId is checked for null or empty here, because there is no objId2 to check.
            resourceId.ArgumentIsNotNull(nameof(resourceId));
            objId.ArgumentIsNotNullOrEmpty(nameof(objId));

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    var parameters = new { ResourceId = resourceId, ObjId = objId };
                    connection.Execute(DeleteCookiesQuery, parameters);
                }
            }
        }

        /// <summary>
        /// Gets the specified cookie.
        /// </summary>
        /// <param name="resourceId">The cookie resource.</param>
        /// <param name="objId">The cookie identifier.</param>
        /// <param name="objId2">The cookie object identifier2.</param>
        /// <returns>
        /// The specified <see cref="CookieModel"/>, or <see langword="null"/> if none is found.
        /// </returns>
        /// <exception cref="ArgumentNullException">
        /// Thrown if <paramref name="resourceId"/> is <see langword="null"/>.
        /// Thrown if <paramref name="objId"/> is <see langword="null"/> or empty.
        /// Thrown if <paramref name="objId2"/> is <see langword="null"/>.
        /// </exception>
        public CookieModel GetCookie(Guid resourceId, string objId, string objId2)
        {
            resourceId.ArgumentIsNotNull(nameof(resourceId));
            objId.ArgumentIsNotNullOrEmpty(nameof(objId));
            objId2.ArgumentIsNotNull(nameof(objId2));

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    var parameters = new { ResourceId = resourceId, ObjId = objId, ObjId2 = objId2 };

                    // ToList materialises the rows while the connection is still open.
                    // FirstOrDefault returns null when no row matches.
                    return connection.Query(GetCookieQuery, parameters)
                                     .Select(x => new CookieModel
                                     {
                                         ResourceId = x.Rid,
                                         ObjId = x.ObjId,
                                         ObjId2 = x.ObjId2,
                                         XmlStr = x.XMLStr,
                                         UpdatedOn = x.UpdatedOn
                                     }).ToList().FirstOrDefault();
                }
            }
        }

        /// <summary>
        /// Gets the specified cookies.
        /// </summary>
        /// <param name="resourceId">The cookie resource.</param>
        /// <param name="objId">The cookie object identifier.</param>
        /// <returns>
        /// The specified <see cref="IEnumerable{T}"/> of <see cref="CookieModel"/>.
        /// </returns>
        /// <exception cref="ArgumentNullException">
        /// Thrown if <paramref name="resourceId"/> is <see langword="null"/>.
        /// Thrown if <paramref name="objId"/> is <see langword="null"/> or empty.
        /// </exception>
        public IEnumerable<CookieModel> GetCookies(Guid resourceId, string objId)
        {
            resourceId.ArgumentIsNotNull(nameof(resourceId));
            objId.ArgumentIsNotNullOrEmpty(nameof(objId));

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    var parameters = new { ResourceId = resourceId, ObjId = objId };

                    // The results are materialised before the connection is disposed. This lets
                    // the caller enumerate them after the method returns.
                    return connection.Query(GetCookiesQuery, parameters)
                                     .Select(x => new CookieModel
                                     {
                                         ResourceId = x.Rid,
                                         ObjId = x.ObjId,
                                         ObjId2 = x.ObjId2,
                                         XmlStr = x.XMLStr,
                                         UpdatedOn = x.UpdatedOn
                                     }).ToList();
                }
            }
        }

        /// <summary>
        /// Saves the specified cookie into the cookie table.
        /// </summary>
        /// <param name="cookie">The cookie.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="cookie"/> is <see langword="null"/>.</exception>
        public void SaveCookie(CookieModel cookie)
        {
            // Only the reference is checked. Null members of the model are passed through to the
            // query unchanged.
            cookie.ArgumentIsNotNull(nameof(cookie));

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    // The anonymous property names must match @ResourceId, @ObjId, @ObjId2 and
                    // @XmlStr in the query.
                    var parameters = new { cookie.ResourceId, cookie.ObjId, cookie.ObjId2, cookie.XmlStr };
                    connection.Execute(SaveCookieQuery, parameters);
                }
            }
        }

        /// <summary>
        /// Saves the specified cookies into the cookie table
        /// </summary>
        /// <param name="cookies">The list of cookies.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="cookies"/> is <see langword="null"/>.</exception>
        public void SaveCookies(IEnumerable<CookieModel> cookies)
        {
            cookies.ArgumentIsNotNull(nameof(cookies));

            // An empty list returns before any SQL is built. Otherwise the format placeholder
            // would be filled with an empty string, and the INSERT would have no source rows.
            if (!cookies.Any())
            {
                return;
            }

            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    var parameters = new DynamicParameters();
                    // The lambda adds parameters as a side effect, so ToList must run it once,
                    // before the query text is built. The index suffix keeps each row's parameter
                    // names unique.
                    var selects = cookies.Select((x, index) =>
                                         {
                                             parameters.Add($"ResourceId{index}", x.ResourceId);
                                             parameters.Add($"ObjId{index}", x.ObjId);
                                             // The name is spelled "ObjIdTwo", not "ObjId2". With
                                             // "ObjId2", index 2's "ObjId{index}" would also be
                                             // "ObjId2", and two rows would share one parameter.
                                             parameters.Add($"ObjIdTwo{index}", x.ObjId2);
                                             parameters.Add($"XmlStr{index}", x.XmlStr);
                                             return $"SELECT @ResourceId{index}, @ObjId{index}, @ObjIdTwo{index}, @XmlStr{index} ";
                                         })
                                         .ToList();

                    // Each cookie becomes one parameterised SELECT row, joined with UNION into the
                    // table-variable insert. Two cookies give "SELECT @ResourceId0, @ObjId0,
                    // @ObjIdTwo0, @XmlStr0 UNION SELECT @ResourceId1, ...". UNION drops rows that
                    // are identical in all four values, so exact duplicates are saved once.
                    var query = string.Format(SaveCookiesQuery, string.Join(" UNION ", selects));

                    connection.Execute(query, parameters);
                }
            }
        }

        #endregion Methods
    }
}
