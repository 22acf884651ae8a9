/*
 * Loads a read-only snapshot of one resource (id, name, alternate name, deleted flag and email
 * address) from the Resources and ResourceAddress tables. The two static factories each send a
 * different criteria type through the CSLA data portal, and the portal picks the DataPortal_Fetch
 * overload whose parameter matches that type. Both fetches run the same joined query, except that
 * the active variant also requires Deleted = 0. Each fetch fills the properties from the first
 * returned row, or throws RecordNotFoundException when no row comes back.
 */
using System;
using System.Data;
using System.Text;

using Csla;
using Csla.Data;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Resource
{
    #region ResourceInfo Read Only Class
    /// <summary>
    /// Summary description for ResourceInfo.
    /// </summary>
    [Serializable]
    public class ResourceInfo : CPReadOnlyBase<ResourceInfo>
    {
        #region Business Methods

        #region Attributes

        /// <summary>
        /// Values get in only through LoadProperty in the fetch methods, so the public getters are
        /// the only way to read them and there are no setters.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);
        public Guid ResourceId
        {
            get { return GetProperty<Guid>(ResourceIdProperty); }
        }

        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
        public string Name
        {
            get { return GetProperty<string>(NameProperty); }
        }
        public static readonly PropertyInfo<string> AlternateNameProperty = RegisterProperty<string>(p => p.AlternateName);
        public string AlternateName
        {
            get { return GetProperty<string>(AlternateNameProperty); }
        }
        /// <summary>
        /// On an object returned by GetActiveResource this is always false, because that query
        /// filters out deleted rows.
        /// </summary>
        public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
        public bool Deleted
        {
            get { return GetProperty<bool>(DeletedProperty); }
        }

        public static readonly PropertyInfo<string> EmailAddressProperty = RegisterProperty<string>(p => p.EmailAddress);
        public string EmailAddress
        {
            get { return GetProperty<string>(EmailAddressProperty); }
        }

        #endregion Attributes

        #region Read Only Child Factory Methods

        /// <summary>
        /// Factory method. Returns the <see cref="ResourceInfo" /> for the given resource id.
        /// </summary>
        public static ResourceInfo GetResource(Guid resourceId)
        {
            // A SingleCriteria of Guid makes the data portal run the DataPortal_Fetch overload
            // that takes SingleCriteria, which does not filter on Deleted.
            return DataPortal.Fetch<ResourceInfo>(new SingleCriteria<ResourceInfo, Guid>(resourceId));
        }

        /// <summary>
        /// Factory method. Returns the <see cref="ResourceInfo" /> for the given resource id if it is not deleted.
        /// </summary>
        public static ResourceInfo GetActiveResource(Guid resourceId)
        {
            // The separate criteria class exists so the portal routes this call to the overload
            // that adds the Deleted = 0 filter.
            return DataPortal.Fetch<ResourceInfo>(new CriteriaGetActiveResource(resourceId));
        }

        /// <summary>
        /// Builds the query, binds the id, and loads the properties from the first row, throwing
        /// RecordNotFoundException if there is none.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<ResourceInfo, Guid> criteria)
        {

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT r.ResourceId, ");
            sb.Append("       r.Name, ");
            sb.Append("       r.AlternateName, ");
            sb.Append("       r.Deleted, ");
            sb.Append("       ra.EmailAddress ");
            sb.Append("FROM   Resources r WITH (NOLOCK) ");
            // Because this is an inner join, a resource with no ResourceAddress row returns
            // nothing and ends in RecordNotFoundException even though the Resources row exists.
            sb.Append("INNER JOIN ResourceAddress ra WITH (NOLOCK) ON r.ResourceId = ra.ResourceId ");
            sb.Append("WHERE  r.ResourceId = @ResourceId");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                // The id is bound as a typed Guid parameter rather than written into the SQL text.
                database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // Only the first row is read; if a resource has several address rows, the
                    // email comes from whichever row the server returns first.
                    if (reader.Read())
                    {
                        LoadProperty<Guid>(ResourceIdProperty, reader.GetGuid("ResourceId"));
                        LoadProperty<string>(NameProperty, reader.GetString("Name"));
                        LoadProperty<bool>(DeletedProperty, reader.GetBoolean("Deleted"));
                        LoadProperty<string>(AlternateNameProperty, reader.GetString("AlternateName"));
                        LoadProperty<string>(EmailAddressProperty, reader.GetString("EmailAddress"));
                        // Returning here skips the throw below, and the using blocks still dispose
                        // the reader and the command.
                        return;
                    }
                }
                // if we're here then the record could not be found.
                throw new RecordNotFoundException();
            }
        }

        /// <summary>
        /// This is the same as the unfiltered fetch, but it also rejects deleted resources, so a
        /// deleted id raises RecordNotFoundException just as a missing one does.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetActiveResource criteria)
        {

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT r.ResourceId, ");
            sb.Append("       r.Name, ");
            sb.Append("       r.AlternateName, ");
            sb.Append("       r.Deleted, ");
            sb.Append("       ra.EmailAddress ");
            sb.Append("FROM   Resources r WITH (NOLOCK) ");
            sb.Append("INNER JOIN ResourceAddress ra WITH (NOLOCK) ON r.ResourceId = ra.ResourceId ");
            sb.Append("WHERE  r.ResourceId = @ResourceId ");
            // This is the only difference from the other query: rows flagged as deleted are
            // excluded at the database.
            sb.Append("       AND r.Deleted = 0");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    if (reader.Read())
                    {
                        LoadProperty<Guid>(ResourceIdProperty, reader.GetGuid("ResourceId"));
                        LoadProperty<string>(NameProperty, reader.GetString("Name"));
                        LoadProperty<bool>(DeletedProperty, reader.GetBoolean("Deleted"));
                        LoadProperty<string>(AlternateNameProperty, reader.GetString("AlternateName"));
                        LoadProperty<string>(EmailAddressProperty, reader.GetString("EmailAddress"));
                        return;
                    }
                }
                // if we're here then the record could not be found.
                throw new RecordNotFoundException();
            }

        }

        #endregion Read Only Child Factory Methods

        #endregion Business Methods

        #region Criteria

        /// <summary>
        /// This criteria class carries the resource id for GetActiveResource, and its own type is
        /// what selects the second fetch overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetActiveResource : CPCriteriaBase<CriteriaGetActiveResource>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty =
                RegisterProperty<Guid>(c => c.ResourceId);

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal CriteriaGetActiveResource() { /* Required by MobileFormatter */ }

            /// <summary>
            /// LoadProperty in the setter stores the id without running rules or marking anything
            /// dirty.
            /// </summary>
            internal CriteriaGetActiveResource(Guid resourceId)
            {
                ResourceId = resourceId;
            }
        }

        #endregion Criteria
    }
    #endregion ResourceInfo Read Only Class
}
