/*
 * Turns a session's pending quick link into a model holding its code, entity id and target URL,
 * and clears it from the session. Get runs one SQL batch that reads the link and then nulls it on
 * the session, so a later call for that session returns null. For the codes INI and INC, a second
 * query on the same connection looks up an invoice format path and rebuilds the URL from it.
 */
using System;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.Shell;
using Dapper;

namespace Albezo.CommonServices.Shell
{
    /// <summary>
    /// Repository handling the business logic for fetching a quick link identifier.
    /// </summary>
    public class QuickLinkRepository : IQuickLinkRepository
    {
        /// <summary>
        /// Creates a new instance of <see cref="QuickLinkRepository"/>.
        /// </summary>
        /// <param name="connectionProvider">Database connection provider.</param>
        /// <exception cref="ArgumentNullException"><paramref name="connectionProvider"/> must not be null.</exception>
        public QuickLinkRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        /// <summary>
        /// Fetches a quick link for the given session.
        /// </summary>
        /// <param name="sessionId">Session Identifier.</param>
        /// <returns>Quick link identifier.</returns>
        public QuickLinkModel Get(Guid sessionId)
        {
            using (var cn = _connectionProvider.GetConnection())
            {
                // Both statements run in one batch, so the row is read before the UPDATE clears
                // it. Null comes back when no session has a quick link with a matching link row.
                dynamic session = cn.QueryFirstOrDefault(QuickLinkBySessionId, new { sessionId });
                if (session == null)
                    return null;

                // A non-empty EntityId is appended straight onto the base URL with no separator.
                // An empty one leaves the base URL as it is.
                var quickLinkModel = new QuickLinkModel { Code = session.QuickLink, EntityId = session.EntityId, QuickLinkUrl = session.EntityId != Guid.Empty ? string.Format("{0}{1}", session.QuickLinkURL, session.EntityId) : session.QuickLinkURL };
                // Ordinal comparison makes the match case-sensitive, so "ini" is not treated as an
                // invoice code.
                if (quickLinkModel.Code.Equals("INI", StringComparison.Ordinal) || quickLinkModel.Code.Equals("INC", StringComparison.Ordinal))
                {
                    dynamic invoice = cn.QueryFirstOrDefault(InvoicePath, new { quickLinkModel.EntityId });
                    // With no invoice row or a null path, the URL built above is kept. Otherwise
                    // INI yields iNum=1 and INC yields iNum=2.
                    if (invoice != null && invoice.Path != null)
                        quickLinkModel.QuickLinkUrl = string.Format("{0}?iNum={1}&sInvoiceId={2}", invoice.Path, quickLinkModel.Code.Equals("INI", StringComparison.Ordinal) ? "1" : "2", quickLinkModel.EntityId);
                }

                return quickLinkModel;
            }
        }

        #region Data members

        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// Reading and clearing in one batch makes each quick link single-use.
        /// </summary>
        private const string QuickLinkBySessionId = @"SET NOCOUNT ON;

SELECT s.QuickLink, 
       s.EntityId, 
       l.QuickLinkURL
FROM Sessions s WITH(NOLOCK)
     INNER JOIN EmailEntityQuickLink l WITH(NOLOCK) ON l.Code = s.QuickLink
WHERE s.QuickLink IS NOT NULL
      AND s.SessionId = @SessionId;

UPDATE Sessions
  SET 
      QuickLink = NULL, 
      EntityId = NULL
WHERE SessionId = @SessionId;

SET NOCOUNT OFF;";
        /// <summary>
        /// The ASPID column is aliased to Path, which Get reads back from the dynamic row.
        /// </summary>
        private const string InvoicePath = @"SELECT ifs.ASPID Path
FROM Invoice i WITH(NOLOCK)
     INNER JOIN InvoiceFormats ifs WITH(NOLOCK) ON i.InvoiceFormatId = ifs.InvoiceFormatId
WHERE i.InvoiceId = @EntityId;";

        #endregion Data members
    }
}
