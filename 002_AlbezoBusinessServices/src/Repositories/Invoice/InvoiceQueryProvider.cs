/*
 * Builds the SQL batch that lists the invoices and credit notes a user can access, filling the
 * numbered placeholders of RetrievalQuery with fixed fragments and with pieces taken from an
 * IInvoiceFilter. The batch works in two stages. It first writes the ids of matching invoices and
 * credit notes into the temporary table #AccessibleInvoices, applying access, filter, order and
 * TOP limits. It then selects full rows for those ids, adding customer, contract, billing office,
 * payment terms and currency names. Which branches appear depends on whether invoices, credit
 * notes or both are to be viewed, and the caller must supply @LoggedInUserId and
 * @CreditNoteSuffix.
 */
using System;

using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.Repositories.Invoice
{
    /// <summary>
    /// Provide queries used in  InvoiceRepository.cs
    /// </summary>
    public class InvoiceQueryProvider : IInvoiceQueryProvider
    {
        /// <summary>
        /// Used when the filter targets one entity: newest status change first, with ties broken by
        /// invoice number.
        /// </summary>
        private const string DefaultOrder = " ORDER BY t.StatusChangeDate DESC, t.InvoiceNumber; ";

        /// <summary>
        /// Used for general lists: by status display order, then entity date, customer name,
        /// contract name and number. It relies on the aliases t, c and e, which both stages of
        /// RetrievalQuery provide.
        /// </summary>
        private const string ListOrder = " ORDER BY t.StatusOrder, t.EntityDate, c.Name, e.Name, t.InvoiceNumber; ";

        /// <summary>
        /// First-stage invoice branch: reads ids from the access CTE, skips deleted invoices and
        /// exposes EntityId so the outer query can apply TOP, filters and order before storing ids.
        /// StatusChangeDate falls back to UpdatedOn, then CreatedOn, and loses its time part.
        /// </summary>
        private const string RetrievalQueryAccessibleInvoices = @"
SELECT
    i.InvoiceId 'EntityId',
    i.InvoiceId,
    i.DisplayInvoiceId 'InvoiceNumber',
    i.[Status] 'Status',
    invs.[Description] 'StatusName',
    CAST(ISNULL(i.StatusChangeDate, ISNULL(i.UpdatedOn, i.CreatedOn)) AS DATE) 'StatusChangeDate',
    i.InvoiceDate 'EntityDate',
    invs.StatusOrder
    FROM CTE ai WITH (NOLOCK)
    INNER JOIN Invoice i WITH (NOLOCK) ON ai.InvoiceId = i.InvoiceId
    INNER JOIN InvoiceStatus invs WITH(NOLOCK) ON i.[Status] = invs.Code
    WHERE i.Deleted  = 0x00 
";

        private const string RetrievalQueryAccessibleCreditNotes = @"
SELECT
    cn.CreditNoteId 'EntityId',
    cn.InvoiceId,
    i.DisplayInvoiceId + ISNULL(@CreditNoteSuffix, '') 'InvoiceNumber',
    cn.[Status] 'Status',
    invs.[Description] 'StatusName',
    CAST(ISNULL(cn.StatusChangedDate, ISNULL(cn.UpdatedOn, cn.CreatedOn)) AS DATE) 'StatusChangeDate',
    cn.CreditNoteDate 'EntityDate',
    invs.StatusOrder
    FROM CTE ai WITH (NOLOCK)
    INNER JOIN Invoice i WITH (NOLOCK) ON ai.InvoiceId = i.InvoiceId
    INNER JOIN CreditNotes cn WITH (NOLOCK) ON ai.InvoiceId = cn.InvoiceId
    INNER JOIN InvoiceStatus invs WITH(NOLOCK) ON cn.[Status] = invs.Code
    WHERE cn.Deleted  = 0x00 
";


        /// <summary>
        /// Second-stage invoice branch: only ids found in the Invoice table match, so credit note
        /// ids stored in #AccessibleInvoices drop out here, and CreditNoteId is NULL for these
        /// rows.
        /// </summary>
        private const string RetrievalQueryInvoices = @"
SELECT i.InvoiceID 'EntityId',
    i.InvoiceID 'InvoiceId', 
    NULL 'CreditNoteId', 
    i.DisplayInvoiceID 'InvoiceNumber', 
    i.InvoiceDate 'EntityDate',
    CAST(ISNULL(i.StatusChangeDate, ISNULL(i.UpdatedOn, i.CreatedOn)) AS DATE) 'StatusChangeDate', 
    i.BillingOfficeId 'BillingOfficeId', 
    i.CustomerID 'CustomerId', 
    i.EngagementID 'ContractId', 
    i.InvoiceCurrency 'CurrencyId', 
    i.[Status] 'StatusId',
    invs.[Description] 'StatusName',
    i.InvoiceTotal 'TotalAmount',
    i.UpdatedOn 'UpdatedOn',
    invs.StatusOrder
FROM #AccessibleInvoices cte
    INNER JOIN Invoice i WITH(NOLOCK) ON i.InvoiceID = cte.EntityId
    INNER JOIN InvoiceStatus invs WITH(NOLOCK) ON i.[Status] = invs.Code
";

        /// <summary>
        /// Second-stage credit note branch: billing office, customer, contract and currency come
        /// from the parent invoice, and TotalAmount is the credit amount.
        /// </summary>
        private const string RetrievalQueryCreditNotes = @"
SELECT cn.CreditNoteID 'EntityId',
    cn.InvoiceID 'InvoiceId', 
    cn.CreditNoteID 'CreditNoteId', 
    i.DisplayInvoiceID + ISNULL(@CreditNoteSuffix, '') 'InvoiceNumber', 
    cn.CreditNoteDate 'EntityDate',
    CAST(ISNULL(cn.StatusChangedDate, ISNULL(cn.UpdatedOn, cn.CreatedOn)) AS DATE) 'StatusChangeDate', 
    i.BillingOfficeId 'BillingOfficeId', 
    i.CustomerID 'CustomerId', 
    i.EngagementID 'ContractId', 
    i.InvoiceCurrency 'CurrencyId', 
    cn.[Status] 'StatusId',
    invs.[Description] 'StatusName',
    cn.CreditAmount 'TotalAmount',
    cn.UpdatedOn 'UpdatedOn',
    invs.StatusOrder
FROM #AccessibleInvoices cte 
    INNER JOIN CreditNotes cn WITH (NOLOCK) ON cn.CreditNoteId = cte.EntityId
    INNER JOIN Invoice i WITH(NOLOCK) ON cn.InvoiceID = i.InvoiceID
    INNER JOIN InvoiceStatus invs WITH(NOLOCK) ON cn.[Status] = invs.Code
";

        /// <summary>
        /// Placeholders: {0} recent-access fetch, {1} TOP, {2} and {3} first-stage branches, {4}
        /// recent-access join, {5} entity-related SQL, {6} filter SQL, {7} ORDER BY, {8} and {9}
        /// second-stage branches. Only {4} and {7} are used in both stages. The WITH must follow a
        /// statement ended by a semicolon, which both the CREATE TABLE and the recent fetch
        /// provide. The EntityId primary key holds each id once, so a repeated id fails the insert.
        /// PaymentTerms is a LEFT JOIN so a contract without terms still returns its row.
        /// </summary>
        private const string RetrievalQuery = @"
CREATE TABLE #AccessibleInvoices (EntityId UNIQUEIDENTIFIER PRIMARY KEY);

{0}

WITH CTE (InvoiceId)
    AS (SELECT InvoiceId 
        FROM AccessCheck_Invoice
        WHERE ResourceId = @LoggedInUserId
            AND Accessible = 0x01)
INSERT INTO #AccessibleInvoices(EntityId)
SELECT {1} t.EntityId
FROM (
	{2}
	{3}
) t
INNER JOIN Invoice i WITH (NOLOCK) ON t.InvoiceId = i.InvoiceId
INNER JOIN Customer c WITH(NOLOCK) ON i.CustomerID = c.CustomerId
INNER JOIN Engagement e WITH(NOLOCK) ON i.EngagementID = e.EngagementId
{4}
WHERE i.Deleted  = 0x00
{5}
{6}
{7}

SELECT t.InvoiceId, 
    t.CreditNoteId, 
    t.InvoiceNumber, 
    t.EntityDate, 
    t.StatusChangeDate, 
    t.BillingOfficeId, 
    bo.[Description] 'BillingOfficeName', 
    t.CustomerId, 
    c.[Name] 'CustomerName', 
    t.ContractId, 
    e.[Name] 'ContractName', 
    e.PaymentTerms 'PaymentTermsId', 
    pt.[Description] 'PaymentTermsName', 
    t.CurrencyId, 
    cd.[Description] 'CurrencyName', 
    t.StatusId, 
    t.StatusName, 
    t.TotalAmount,
    t.UpdatedOn
FROM (
    {8}
    {9}
) t
INNER JOIN Customer c WITH(NOLOCK) ON t.CustomerID = c.CustomerId
INNER JOIN Engagement e WITH(NOLOCK) ON t.ContractId = e.EngagementId
INNER JOIN BillingOffice bo WITH(NOLOCK) ON t.BillingofficeId = bo.BillingofficeId
LEFT JOIN PaymentTerms pt WITH(NOLOCK) ON e.PaymentTerms = pt.Code
INNER JOIN CurrencyDescription cd WITH(NOLOCK) ON t.CurrencyId = cd.Code
{4}
{7}

DROP TABLE #AccessibleInvoices;
";

        /// <summary>
        /// UNION ALL keeps every row without a duplicate check. It is only put before a credit note
        /// branch when an invoice branch comes first.
        /// </summary>
        private const string UnionQuery = " UNION ALL {0} ";

        /// <summary>
        /// Compose the retrieval query to search for invoices and credit notes
        /// </summary>
        /// <param name="filter">Search criteria</param>
        /// <param name="viewInvoice">Indicate to include invoice retrieval query</param>
        /// <param name="viewCreditNote">Indicate to include credit note retrieval query</param>
        /// <returns>The retrieval query string</returns>
        /// <exception cref="ArgumentNullException">When <paramref name="filter"/> is null</exception>
        /// <exception cref="NotAuthorizedException">When both <paramref name="viewInvoice"/> and <paramref name="viewCreditNote"/> are false</exception>
        public string GetRetrievalQueryInvoices(IInvoiceFilter filter, bool viewInvoice, bool viewCreditNote)
        {
            // A null filter is rejected before any of its fragment methods are called.
            if (filter == null)
            {
                throw new ArgumentNullException(nameof(filter));
            }
            // With neither flag set, both branch pairs would be empty and leave FROM ( ) with no
            // SELECT, so the call is refused instead.
            if (!viewInvoice && !viewCreditNote)
            {
                throw new NotAuthorizedException();
            }
            // With the EntityFilter implementation, GetTopRecords yields TOP MaxItems + 1; for
            // example, MaxItems 50 gives TOP 51, which limits the ids stored and so the rows
            // returned. The recent fetch receives INV and CRN, producing IN ('INV','CRN'). The
            // order is the recent order when IntersectRecent is set, else DefaultOrder when
            // EntityId is set and not Guid.Empty, else ListOrder.
            return string.Format(RetrievalQuery,
                                 filter.GetRecentAccessFetch(new[] { "INV", "CRN" }),
                                 filter.GetTopRecords(),
                                 viewInvoice ? RetrievalQueryAccessibleInvoices : string.Empty,
                                 viewCreditNote ? (viewInvoice ? string.Format(UnionQuery, RetrievalQueryAccessibleCreditNotes) : RetrievalQueryAccessibleCreditNotes) : string.Empty,
                                 filter.GetRecentAccessJoin("t.EntityId"),
                                 filter.GetEntityRelatedQuery(),
                                 filter.GetFilterSql(),
                                 filter.IntersectRecent
                                     ? filter.GetRecentItemOrder()
                                     : (filter.EntityId != null && filter.EntityId != Guid.Empty) ? DefaultOrder : ListOrder,
                                 viewInvoice ? RetrievalQueryInvoices : string.Empty,
                                 viewCreditNote ? (viewInvoice ? string.Format(UnionQuery, RetrievalQueryCreditNotes) : RetrievalQueryCreditNotes) : string.Empty);
        }
    }
}
