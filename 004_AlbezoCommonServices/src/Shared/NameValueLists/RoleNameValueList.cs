/*
 * Fills a read-only Guid-to-string list in one of two ways. One way lists roles with their names,
 * either all of them or those whose name matches a LIKE pattern. The other lists the AssignmentId
 * values tied to a request template as role assignments, with empty values. Each factory wraps its
 * argument in a SingleCriteria whose value type, string or Guid, decides which DataPortal_Fetch
 * overload the data portal calls. Both fetches suspend change events and lift the read-only flag
 * while adding rows, and restore both at the end.
 */
using System;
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

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class RoleNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Constructor
        public RoleNameValueList()
            : base()
        {
            //blank constructor
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// The search string is used as given as a LIKE pattern. An empty string lists every role,
        /// "Ad%" matches names starting with Ad, and a value without wildcards matches only a whole
        /// name. The pipe character escapes a literal % or _.
        /// </summary>
        public static RoleNameValueList GetRoles(string searchString)
        {
            return DataPortal.Fetch<RoleNameValueList>(
                new Csla.SingleCriteria<RoleNameValueList, string>(searchString));
        }

        /// <summary>
        /// The Guid value type sends this call to the request-template overload rather than the
        /// name search.
        /// </summary>
        public static RoleNameValueList GetRequestTemplateRolesSelected(Guid requestTemplateId)
        {
            return DataPortal.Fetch<RoleNameValueList>(
                new Csla.SingleCriteria<RoleNameValueList, Guid>(requestTemplateId));
        }
        #endregion

        #region Fetch Methods
        //Called when fetching search results that include Name
        protected void DataPortal_Fetch(Csla.SingleCriteria<RoleNameValueList, string> criteria)
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder();
            // ISNULL turns a missing name into an empty string so each row yields a string value.
            // ORDER BY sorts on this RoleName alias.
            commandText.Append("SELECT  RoleId, ISNULL(Name, '') AS RoleName ");
            commandText.Append("FROM    Role WITH (NOLOCK) ");
            // The clause and its parameter are added under the same length test, so the command
            // never refers to @SearchString without the parameter being supplied.
            if (criteria.Value.Length > 0)
            {
                commandText.Append("WHERE Name like @SearchString ESCAPE '|' ");
            }
            commandText.Append("ORDER BY RoleName");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {

                if (criteria.Value.Length > 0)
                {
                    database.AddInParameter(command, "@SearchString", DbType.String, criteria.Value);
                }


                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("RoleId"), reader.GetString("RoleName")));
                    }
                }
            }
            this.IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }

        //Called when fetching roles that are selected and already include on Request Template
        protected void DataPortal_Fetch(Csla.SingleCriteria<RoleNameValueList, Guid> criteria)
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder();

            commandText.Append("SELECT  AssignmentId ");
            commandText.Append("FROM    RequestTemplateAssignments WITH (NOLOCK) ");
            commandText.Append("WHERE   RequestTemplateId = @RequestTemplateId ");
            // Only rows of assignment type 'ROL' are returned. There is no ORDER BY, so the row
            // order is whatever the database produces.
            commandText.Append("        AND AssignmentType = 'ROL'");



            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                database.AddInParameter(command, "@RequestTemplateId", DbType.Guid, criteria.Value);
              
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // Only the keys carry data: every value is an empty string, so callers can
                        // test membership by key but get no role names.
                        this.Add(new NameValuePair(reader.GetGuid("AssignmentId"), ""));
                    }
                }
            }
            this.IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }
        #endregion
    }
}
