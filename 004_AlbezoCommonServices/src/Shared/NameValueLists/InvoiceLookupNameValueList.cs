using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Provides a NameValueList of invoice billable statuses where the name
    /// is the status code and the value is the description.
    /// </summary>
    [Serializable]
    public class InvoiceLookupNameValueList : CPNameValueListBase<System.String, System.String>
    {
        /// <summary>
        /// Returns the shared cached list. On a cache miss, it loads from the database once and
        /// stores the result under InvoiceLookupNameValueList plus the session's language and
        /// company profile, as the descriptions are localized for both.
        /// </summary>
        public static InvoiceLookupNameValueList GetItemBillableStatus()
        {
            string cacheKey = CacheKeys.InvoiceLookupNameValueList + ApplicationContext.GlobalContext["Language"] + ApplicationContext.GlobalContext["CompanyProfile"];
            var workTypesList = MemCache<InvoiceLookupNameValueList>.CacheGet(cacheKey);
            if (workTypesList == null)
            {
                workTypesList = DataPortal.Fetch<InvoiceLookupNameValueList>();
                workTypesList.CachePut(cacheKey);
            }
            return workTypesList;
        }

        /// <summary>
        /// The list is made writable only while it is filled, and change events are suppressed
        /// during loading. It is then locked read-only for callers.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            System.Text.StringBuilder sqlCommand = new System.Text.StringBuilder();
            sqlCommand.Append("SELECT      Code ");
            // Uses localized page content for the session language and ITD profile when the
            // function returns one, and otherwise falls back to the table description.
            sqlCommand.Append("            ,ISNULL(dbo.F_GetPageContent(PageContentId, @Language, @ITD), Description) AS Description ");
            sqlCommand.Append("FROM        InvoiceBillableStatus WITH (NOLOCK) ");
            sqlCommand.Append("ORDER BY    Code DESC ");

            var db = CPUtilities.CreateDatabase();

            using (var command = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
            {
                db.AddInParameter(command, "@Language", System.Data.DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());
                // Any CompanyProfile other than "ITD", compared case-insensitively, sends false.
                db.AddInParameter(command, "@ITD", System.Data.DbType.Boolean, Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpperInvariant() == "ITD" ? 1 : 0);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetString("Code"), dr.GetString("Description")));

                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }


    }
}
