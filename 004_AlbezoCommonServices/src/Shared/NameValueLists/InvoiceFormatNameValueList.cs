/*
 * Serves a read-only list of invoice formats that are not deleted, each keyed by its Guid and
 * shown by its description. GetInvoiceFormats first looks in an in-memory cache under a fixed key.
 * Only on a miss does it fetch from the database through the CSLA data portal and store the
 * result. Every call then passes the full list through Filter with the given pattern and count.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Represents a System.Collections.Generic.IList&lt;T&gt; of Invoice Format
    /// objects.
    /// </summary>
    [Serializable()]
    public class InvoiceFormatNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Constructor

        /// <summary>
        /// For framework use only.
        /// </summary>
        public InvoiceFormatNameValueList()
        { }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Returns all Invoice Formats using caching.
        /// </summary>
        public static InvoiceFormatNameValueList GetInvoiceFormats(string pattern = null, int count = 0)
        {
            // The cached list is unfiltered, so one entry serves callers with any pattern or
            // count.
            var invoiceFormats = MemCache<InvoiceFormatNameValueList>.CacheGet(CacheKeys.InvoiceFormatNameValueList, CacheRegion.ExtraLong);
            if (invoiceFormats == null)
            {
                invoiceFormats = DataPortal.Fetch<InvoiceFormatNameValueList>();
                invoiceFormats.CachePut(CacheKeys.InvoiceFormatNameValueList, CacheRegion.ExtraLong);
            }
            return Filter<InvoiceFormatNameValueList>(invoiceFormats, pattern, count);
        }


        #endregion

        #region Data Access

        /// <summary>
        /// Called by Csla.DataPortal when fetching an object.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            // turn off list-changed events
            RaiseListChangedEvents = false;
            // temporarily allow changes
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var sb = new StringBuilder();
            // Deleted=0 leaves out removed formats, and rows arrive sorted by Description, which
            // sets the order of the list.
            sb.Append("SELECT InvoiceFormatId, Description, FormatType FROM InvoiceFormats WITH (NOLOCK) WHERE Deleted=0 ORDER BY Description");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("InvoiceFormatId"), dr.GetString("Description")));
                    }
                }
            }

            // allow change notification
            IsReadOnly = true;
            // Read-only is restored before change events resume, so the loaded list is locked
            // again.
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
