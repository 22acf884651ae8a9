/*
 * Supplies the invoice status lookup as a read-only list pairing each status Code with its
 * Description. GetList first looks in MemCache under a fixed key and only queries the database
 * when nothing is found there; the fetch reads the non-deleted InvoiceStatus rows sorted by
 * Description.
 */
using System;
using System.Data.Common;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// InvoiceStatus CPNameValueList
    /// </summary>
    [Serializable()]
    public class InvoiceStatusNameValueList : CPNameValueListBase<System.String, System.String>
    {
        public static InvoiceStatusNameValueList GetList()
        {
            InvoiceStatusNameValueList list = MemCache<InvoiceStatusNameValueList>.CacheGet(CacheKeys.InvoiceStatusNameValueList);
            // On a miss the list is fetched through the data portal and put under the same key
            // that CacheGet reads, so a later call can reuse it instead of querying again.
            if (list == null)
            {
                list = DataPortal.Fetch<InvoiceStatusNameValueList>();
                list.CachePut(CacheKeys.InvoiceStatusNameValueList);
            }
            return (list);
        }
        
		protected void DataPortal_Fetch()
        {
            RaiseListChangedEvents = false;
			IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder commandText = new StringBuilder();
            commandText.Append("SELECT Code, Description FROM InvoiceStatus WITH (NOLOCK) WHERE Deleted=0 ORDER BY Description");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (dataReader.Read())
                    {
                        // Code becomes the key and Description the displayed value; both are read
                        // as strings.
                        this.Add(new NameValuePair(dataReader.GetString("Code"), dataReader.GetString("Description")));
                    }
                }
            }
			IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
	}
}
