/*
 * Loads resource-type code and description pairs from the database into a read-only name-value
 * list. It can load either every non-deleted type sorted by description, or the type joined to one
 * resource. Each public factory hands a criteria object, or none, to the CSLA data portal, which
 * calls the DataPortal_Fetch overload whose parameter matches. That overload unlocks the list and
 * silences change events, runs inline SQL built with CPUtilities, and adds one pair per row keyed
 * by Code. It then relocks the list and turns events back on. No state is kept between calls.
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

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class ResourceTypeNameValueList : CPNameValueListBase<string, string>
    {
        #region Constructor
        public ResourceTypeNameValueList()
            : base()
        {
            //blank constructor
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Wrapping the id in a SingleCriteria with a Guid value makes the data portal route to the
        /// Guid overload of DataPortal_Fetch. The result holds one pair per joined row, or is empty
        /// when no resource has this id.
        /// </summary>
        public static ResourceTypeNameValueList GetResourceType(Guid resourceId)
        {
            return DataPortal.Fetch<ResourceTypeNameValueList>(
                new Csla.SingleCriteria<ResourceTypeNameValueList, Guid>(resourceId));
        }

        /// <summary>
        /// Passing no criteria makes the data portal call the parameterless DataPortal_Fetch.
        /// </summary>
        public static ResourceTypeNameValueList GetAllResourceTypes()
        {
            return DataPortal.Fetch<ResourceTypeNameValueList>();
        }

        #endregion

        #region Fetch Methods
        //Called when getting a single resource type
        protected void DataPortal_Fetch(Csla.SingleCriteria<ResourceTypeNameValueList, Guid> criteria)
        {
            // Events are suppressed and the read-only flag lifted so rows can be added without a
            // change notification per row; both are restored once the reader and command are
            // disposed.
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder();
            commandText.Append("SELECT rt.Code, rt.Description ");
            commandText.Append("FROM Resources r WITH (NOLOCK) ");
            commandText.Append("INNER JOIN ResourceType rt WITH (NOLOCK) ON r.ResourceType=rt.Code ");
            // The type comes from the resource's ResourceType column. Unlike the full list, no
            // Deleted filter and no ORDER BY apply here.
            commandText.Append("WHERE r.ResourceId=@ResourceId ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                // The resource id is bound as a Guid parameter rather than written into the SQL
                // text.
                database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.Value);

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

        //called when getting all resource types
        protected void DataPortal_Fetch()
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder commandText = new StringBuilder();
            commandText.Append("SELECT Code, Description ");
            commandText.Append("FROM ResourceType  WITH (NOLOCK) ");
            // Only types whose Deleted column equals zero are listed.
            commandText.Append("WHERE Deleted=0x0 ");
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
            // Relocking here hands callers a list they cannot add to.
            this.IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }
        #endregion
    }
}
