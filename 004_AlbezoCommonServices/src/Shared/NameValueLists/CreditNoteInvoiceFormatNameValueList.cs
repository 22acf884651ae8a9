/*
 * Supplies invoice formats as a read-only name/value list keyed by InvoiceFormatId. GetList
 * returns every non-deleted format ordered by Description. It serves that list from a shared
 * in-memory cache and calls the parameterless DataPortal_Fetch only when the cache has no entry.
 * GetInvoiceFormatsByInputLetter skips the cache and runs a capped LIKE search, driven by
 * CriteriaGetInvoiceFormatsByInputLetter. Both fetch paths turn each row's id, description and
 * format type into an InvoiceFormatResult.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// A collection that contains all the available invoice formats.
    /// </summary>
    [Serializable()]
    public class CreditNoteInvoiceFormatNameValueList : CPNameValueListBase<Guid, CreditNoteInvoiceFormatNameValueList.InvoiceFormatResult>
    {
        /// <summary>
        /// Returns a list of Invoice  formats.
        /// </summary>
        public static CreditNoteInvoiceFormatNameValueList GetList()
        {
            // On a cache miss, the list is fetched and stored under the same key and region, so
            // later calls receive that same shared instance.
            CreditNoteInvoiceFormatNameValueList item = CPCache.MemCache<CreditNoteInvoiceFormatNameValueList>.CacheGet(CPCache.CacheKeys.CreditNoteInvoiceFormatNameValueList, CPCache.CacheRegion.NameValueListCache);
            if (item == null)
            {
                item = DataPortal.Fetch<CreditNoteInvoiceFormatNameValueList>();
                item.CachePut(CPCache.CacheKeys.CreditNoteInvoiceFormatNameValueList, CPCache.CacheRegion.NameValueListCache);
            }
            return (item);
        }

        public static CreditNoteInvoiceFormatNameValueList GetInvoiceFormatsByInputLetter(string searchString,
            int maxRecords)
        {
            // Search results are not cached, so each call queries the database with the given
            // pattern and limit.
            return DataPortal.Fetch<CreditNoteInvoiceFormatNameValueList>(new CriteriaGetInvoiceFormatsByInputLetter(searchString, maxRecords));
        }
        /// <summary>
        /// This method is used to load the 'NameValueListBase' list.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sqlStringBuilder = new StringBuilder();

            // NOLOCK reads without taking shared locks, so rows from uncommitted transactions can
            // appear. The ORDER BY sets the list's order by Description.
            sqlStringBuilder.Append("SELECT InvoiceFormatId, Description, FormatType FROM InvoiceFormats WITH (NOLOCK) WHERE Deleted=0 ORDER BY Description");
            using (DbCommand objCommand = CPUtilities.GetSqlStringCommand(db, sqlStringBuilder.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    while (dr.Read())
                    {
                        // InvoiceFormatId is read twice, once as the pair's key and once inside
                        // the result item. FormatType is read as a single byte.
                        this.Add(new NameValuePair(dr.GetGuid("InvoiceFormatId"),
                                new InvoiceFormatResult(dr.GetGuid("InvoiceFormatId"), dr.GetString("Description"), dr.GetByte("FormatType"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetInvoiceFormatsByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sqlStringBuilder = new StringBuilder();

            // TOP (@MaxRecords + 1) returns one row more than requested; for example, 10 yields up
            // to 11 rows. Because every row is added, a Count above maxRecords shows that more
            // matches exist.
            sqlStringBuilder.Append(@"SELECT TOP ( @MaxRecords + 1 ) InvoiceFormatId, Description, FormatType ");
            sqlStringBuilder.Append(@"FROM    InvoiceFormats WITH (NOLOCK) ");
            sqlStringBuilder.Append(@"WHERE   Deleted=0x0 ");
            // SearchString is used as the LIKE pattern exactly as given. The caller supplies
            // wildcards, for example "AB%" for descriptions starting with AB. The caller also
            // escapes literal %, _ or [ with '|'.
            sqlStringBuilder.Append(@"        AND Description LIKE @SearchString ESCAPE '|' ");
            sqlStringBuilder.Append(@"ORDER BY Description");
            using (DbCommand objCommand = CPUtilities.GetSqlStringCommand(db, sqlStringBuilder.ToString()))
            {
                // MaxRecords is sent as an Int32, and the + 1 is computed in SQL.
                db.AddInParameter(objCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(objCommand, "@SearchString", DbType.String, criteria.SearchString);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("InvoiceFormatId"),
                                new InvoiceFormatResult(dr.GetGuid("InvoiceFormatId"), dr.GetString("Description"), dr.GetByte("FormatType"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }


        /// <summary>
        /// Carries the search pattern and the row limit through the data portal to the matching
        /// DataPortal_Fetch overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetInvoiceFormatsByInputLetter : CPCriteriaBase<CriteriaGetInvoiceFormatsByInputLetter>
        {
            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal static PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal Int32 MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            internal CriteriaGetInvoiceFormatsByInputLetter()
            {
                /* Require use of factory method */
            }

            internal CriteriaGetInvoiceFormatsByInputLetter(string searchString, int maxRecords)
            {
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// A plain serializable holder for one format row. Unlike the list, its public setters are
        /// not locked, so items in the cached list can still be changed by any caller that holds
        /// it.
        /// </summary>
        [Serializable]
        public class InvoiceFormatResult
        {
            public Guid InvoiceFormatId { get; set; }
            public string Description { get; set; }
            public Byte FormatType { get; set; }

            public InvoiceFormatResult(Guid invoiceFormatId, string description, byte formatType)
            {
                InvoiceFormatId = invoiceFormatId;
                Description = description;
                FormatType = formatType;
            }
        }
    }
}
