/*
 * Loads request status codes and their descriptions into a read-only list keyed by code.
 * GetRequestStatus calls the data portal with no criteria, which reaches the parameterless
 * DataPortal_Fetch. That method runs one fixed SQL query and adds one pair per returned row.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Load a NameValueList of the request status codes and descriptions.
    /// </summary>
    [Serializable()]
    public class RequestStatusNameValueList : CPNameValueListBase<string, string>
    {
        #region Factory Methods
        /// <summary>
        /// Load the request statuses that are not deleted, rejected, cancelled or pending.
        /// </summary>
        /// <returns></returns>
        public static RequestStatusNameValueList GetRequestStatus()
        {
            return Csla.DataPortal.Fetch<RequestStatusNameValueList>();
        }
        #endregion

        #region Constructor

        public RequestStatusNameValueList() { }

        #endregion

        #region Data Access

        /// <summary>
        /// Load the NameValueListBase object with the request status codes
        /// and descriptions.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            // Add requires IsReadOnly false, and notifications are held off while loading; both
            // are set back once the reader is done.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();

           StringBuilder cmdText = new StringBuilder();

            // The query takes no parameters and has no ORDER BY, so entries come in whatever order
            // SQL Server returns them. The excluded codes are fixed in the text, so changing them
            // means editing this string.
            cmdText.Append("Select Code, Description From RequestStatus Where Deleted = 0 And Code Not in ('REJ','CAN','PEN') ");
                      
            using (DbCommand myCommand = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(myCommand)))
                {
                    while (reader.Read())
                    {
                        // Code is the key and Description the value, both read by column name
                        // rather than position.
                        Add(new NameValuePair
                             (reader.GetString("Code"),
                                 reader.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion

    }

}
