/*
 * Lists the stored procedures in the current database whose names match the pattern PFHI_% as
 * string pairs whose key and value are both the procedure name. GetItemHealthItems starts the data
 * portal fetch, which queries the sysobjects catalog and loads the rows in name order.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// PortfolioItemHealthNameValueList
    /// </summary>
    [Serializable()]
    public class PortfolioItemHealthNameValueList : CPNameValueListBase<string, string>
    {
        #region Shared Methods

        public static PortfolioItemHealthNameValueList GetItemHealthItems()
        {
            return DataPortal.Fetch<PortfolioItemHealthNameValueList>();
        }

        #endregion

        #region Data Access

        protected void DataPortal_Fetch()
        {
            // The list is writable and silent only during loading. Both settings revert after the
            // reader has been read to the end.
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var commandText = new StringBuilder(1024);
            // xtype 'P' limits sysobjects to stored procedures. In LIKE, the underscore matches
            // any single character rather than a literal underscore.
            commandText.Append("SELECT name FROM sysobjects WITH (NOLOCK) WHERE xtype='P' AND name LIKE 'PFHI_%' ORDER BY name");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, commandText.ToString()))
            {
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetString("name"), dr.GetString("name")));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
}
