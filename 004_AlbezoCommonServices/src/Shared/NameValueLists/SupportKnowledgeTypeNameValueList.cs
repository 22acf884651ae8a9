using System;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// CSLA-based read-only list populated with the Support Knowledge Types, using key=Code(string)
    /// </summary>
    [Serializable]
    public class SupportKnowledgeTypeNameValueList : CPNameValueListBase<string, string>
    {
        #region Factory Methods

        /// <summary>
        /// This static cache is shared by every caller in the process, and a null value means it
        /// has not been loaded. Two threads seeing null at the same time can both fetch, and the
        /// last assignment wins.
        /// </summary>
        static SupportKnowledgeTypeNameValueList _list = null;
        /// <summary>
        /// Fetches a list of support knowledge types.
        /// </summary>
        public static SupportKnowledgeTypeNameValueList GetList()
        {
            if (_list == null)
            {
                _list = DataPortal.Fetch<SupportKnowledgeTypeNameValueList>();
            }

            return _list;
        }

        /// <summary>
        /// Clearing the field makes the next GetList call reload from the database. Lists already
        /// handed out keep their old contents.
        /// </summary>
        public static void InvalidateCache()
        {
            _list = null;
        }

        #endregion

        #region DataPortal Methods

        /// <summary>
        /// DataPortal Fetch worker method.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sb = new StringBuilder();
            sb.Append("SELECT   Code, ");
            sb.Append("         [Description] ");
            sb.Append("FROM     KBtype WITH (nolock) ");
            sb.Append("WHERE    Deleted = 0 ");
            sb.Append("ORDER BY [Description]");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // Codes are used as keys, so they are assumed to be unique among rows that
                        // are not deleted.
                        this.Add(new NameValuePair(reader.GetString("Code"), reader.GetString("Description")));
                    }
                }
            }

            // In theory, we need IsReadOnly = true in the finally block above; however, an error in
            // record processing on the client is almost certainly going to be a program logic error
            // and unrelated to database access.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
}
