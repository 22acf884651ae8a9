/*
 * Lists the stored procedures in the current database whose names match the pattern PFHS_% as
 * string pairs whose key and value are both the procedure name. GetOverallHealthItems starts the
 * data portal fetch, which queries the sysobjects catalog and loads the rows sorted by name.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// PortfolioOverallHealthNameValueList
    /// </summary>
    [Serializable()]
    public class PortfolioOverallHealthNameValueList : CPNameValueListBase<string, string>
    {
        #region Shared Methods

        public static PortfolioOverallHealthNameValueList GetOverallHealthItems()
        {
            return DataPortal.Fetch<PortfolioOverallHealthNameValueList>();
        }

        #endregion

        #region Data Access

        protected void DataPortal_Fetch()
        {
            // Loading happens with notifications off and the list writable. Both settings revert
            // once every row has been added.
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var commandText = new StringBuilder(1024);
            // xtype 'P' restricts sysobjects to stored procedures. In the LIKE pattern the
            // underscore matches any single character, not only a literal underscore.
            commandText.Append("SELECT name FROM sysobjects WITH (NOLOCK) WHERE xtype='P' AND name LIKE 'PFHS_%' ORDER BY name");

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
