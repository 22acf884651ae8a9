/*
 * Provides the sales-status code and description list, cached per flavour: one variant excludes
 * codes U and P, the other keeps them. GetSalesStatus first looks in the NameValueLists cache
 * region. Only on a miss does it call the data portal, which runs the Boolean-criteria
 * DataPortal_Fetch, and then it passes the new list to CachePut under the same key. The fetch
 * lists non-deleted statuses by description, with event and read-only handling around the row
 * loop.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Logging;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class SalesStatusNameValueList : CPNameValueListBase<string, string>
    {
        #region Constructor
        public SalesStatusNameValueList()
            : base()
        {
        }
        #endregion

        #region Factory Methods

        public static SalesStatusNameValueList GetSalesStatus(bool fromOpportunity)
        {
            // The key appends the flag's text, "True" or "False", so the two variants are cached
            // separately; a null result counts as a miss.
            SalesStatusNameValueList statusList = MemCache<SalesStatusNameValueList>
                .CacheGet(CacheKeys.SalesStatusNameValueList + fromOpportunity.ToString(), CacheRegion.NameValueLists);

            if (null == statusList)
            {
                // The flag becomes criteria.Value in the fetch, which decides whether the extra
                // filter is added.
                statusList = DataPortal.Fetch<SalesStatusNameValueList>(new Csla.SingleCriteria<SalesStatusNameValueList, Boolean>(fromOpportunity));

                statusList.CachePut(CacheKeys.SalesStatusNameValueList + fromOpportunity.ToString(), CacheRegion.NameValueLists);
            }
            return statusList;
        }
       
        #endregion

        #region Fetch Methods
        //Called when getting Status list for opportunities    
        protected void DataPortal_Fetch(Csla.SingleCriteria<SalesStatusNameValueList, Boolean> criteria)
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder();
            commandText.Append("SELECT Code, Description ");
            commandText.Append("FROM SalesStatus WITH (NOLOCK) ");
            commandText.Append("WHERE Deleted = 0x0 ");

            // When the flag is true, codes U and P are dropped on top of the Deleted filter; when
            // it is false, every non-deleted status is listed.
            if (criteria.Value)
            {
                commandText.Append("AND Code not in('U','P') ");
            }

            commandText.Append("ORDER BY Description ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetString("Code"), reader.GetString("Description")));
                    }
                }
            }
            this.IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }

        #endregion
    }
}
