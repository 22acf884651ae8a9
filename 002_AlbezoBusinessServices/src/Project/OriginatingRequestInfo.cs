/*
 * Loads the requests raised against a project as a read-only list, each row holding the request
 * number and id, description, priority, status and type text, creation date, initiator names and
 * action code. OriginatingRequestInfoList fills itself through the CSLA data portal in one of two
 * ways. Given a project id, it runs a two-branch SQL query itself. Given a reader opened
 * elsewhere, it reads that reader instead. Either way it walks the reader and calls
 * OriginatingRequestInfo.GetItem once per row, which copies the current row into get-only
 * properties by column name, so the query's aliases and the names read in Fetch must stay in step.
 */
using System; 
using System.Xml.XPath; 
using System.Text; 
using System.Linq;
using System.ComponentModel; 
using System.Web; 
using Csla; 
using Albezo.CommonServices.BO; 
using Albezo.CommonServices.BO.DataTypes; 
using Microsoft.Practices.EnterpriseLibrary.Data.Sql; 
using System.Data.Common; 
using System.Data; 
using Microsoft.Practices.EnterpriseLibrary.Data; 
using Albezo.CommonServices.BO.Data; 
using Csla.Data; 
using Albezo.CommonServices;
namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// OriginatingRequestInfo
    /// </summary>
    [Serializable]
    public class OriginatingRequestInfo : CPReadOnlyBase<OriginatingRequestInfo>
    {

        #region Properties
        /// <summary>
        /// Each property pairs a static PropertyInfo registered with CSLA with a getter that
        /// returns the stored value through GetProperty; values are set only by the LoadProperty
        /// calls in Fetch.
        /// </summary>
        public static readonly PropertyInfo<string> RequestNumberProperty = RegisterProperty<string>(p => p.RequestNumber);
        public string RequestNumber
        {
            get
            {
                return GetProperty(RequestNumberProperty);
            }
        }

        public static readonly PropertyInfo<System.Guid> RequestIdProperty = RegisterProperty<System.Guid>(p => p.RequestId);
        public System.Guid RequestId
        {
            get
            {
                return GetProperty(RequestIdProperty);
            }
        }

        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public string Description
        {
            get
            {
                return GetProperty(DescriptionProperty);
            }
        }

        public static readonly PropertyInfo<string> RequestPriorityProperty = RegisterProperty<string>(p => p.RequestPriority);
        public string RequestPriority
        {
            get
            {
                return GetProperty(RequestPriorityProperty);
            }
        }

        public static readonly PropertyInfo<string> RequestStatusProperty = RegisterProperty<string>(p => p.RequestStatus);
        public string RequestStatus
        {
            get
            {
                return GetProperty(RequestStatusProperty);
            }
        }

        public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(p => p.RequestType);
        public string RequestType
        {
            get
            {
                return GetProperty(RequestTypeProperty);
            }
        }

        public static readonly PropertyInfo<Csla.SmartDate> CreatedOnProperty = RegisterProperty<Csla.SmartDate>(p => p.CreatedOn);
        public Csla.SmartDate CreatedOn
        {
            get
            {
                return GetProperty(CreatedOnProperty);
            }
        }

        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
        public string Name
        {
            get
            {
                return GetProperty(NameProperty);
            }
        }

        public static readonly PropertyInfo<string> AlternateNameProperty = RegisterProperty<string>(p => p.AlternateName);
        public string AlternateName
        {
            get
            {
                return GetProperty(AlternateNameProperty);
            }
        }

        public static readonly PropertyInfo<string> ActionProperty = RegisterProperty<string>(p => p.Action);
        public string Action
        {
            get
            {
                return GetProperty(ActionProperty);
            }
        }
        #endregion
        #region Data Access
        /// <summary>
        /// This method initializes the instance values. 
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
        }

        /// <summary>
        /// The data portal creates the object and routes to the Child_Fetch overload whose
        /// parameter matches the reader; no Read happens here, so the caller must already have
        /// moved the reader onto the row to copy.
        /// </summary>
        internal static OriginatingRequestInfo GetItem(CPSafeDataReader reader)
        {
            return Csla.DataPortal.FetchChild<OriginatingRequestInfo>(reader);
        }
        /// <summary>
        /// This method invokes the Fetch().
        /// </summary>
        /// <param name="reader"></param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // All loading is done in Fetch, so Child_Fetch is the only entry the data portal
            // needs.
            Fetch(reader);
        }

        private void Fetch(CPSafeDataReader reader)
        {
            // These column names must match the aliases produced by the list's SQL; priority,
            // status and type receive the description text of the joined lookup rows, not the
            // codes stored on the request.
            LoadProperty(RequestNumberProperty, reader.GetString("RequestNum"));
            LoadProperty(RequestIdProperty, reader.GetGuid("Requestid"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(RequestPriorityProperty, reader.GetString("requestPriority"));
            LoadProperty(RequestStatusProperty, reader.GetString("requeststatus"));
            LoadProperty(RequestTypeProperty, reader.GetString("requesttype"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // For rows from the contact branch of the query, name is an empty string when the
            // contact has no name, and alternatename is always an empty string.
            LoadProperty(NameProperty, reader.GetString("name"));
            LoadProperty(AlternateNameProperty, reader.GetString("alternatename"));
            LoadProperty(ActionProperty, reader.GetString("action"));

        }
        #endregion
    }
    #region Implements
    /// <summary>
    /// OriginatingRequestInfoList
    /// </summary>
    [Serializable]
    public class OriginatingRequestInfoList : CPReadOnlyListBase<OriginatingRequestInfoList, OriginatingRequestInfo>
    {
        /// <summary>
        /// Returns an empty list without touching the database.
        /// </summary>
        internal static OriginatingRequestInfoList NewList()
        {
            return new OriginatingRequestInfoList();
        }

        /// <summary>
        /// Wrapping the project id in SingleCriteria makes the data portal call the criteria
        /// overload of Child_Fetch, which runs the SQL below.
        /// </summary>
        internal static OriginatingRequestInfoList GetItems(System.Guid projectId)
        {
            return Csla.DataPortal.FetchChild<OriginatingRequestInfoList>(new SingleCriteria<OriginatingRequestInfoList, System.Guid>(projectId));
        }

        /// <summary>
        /// Passing a reader selects the reader overload, which consumes every remaining row of that
        /// reader; the reader stays with the caller, who must dispose it.
        /// </summary>
        internal static OriginatingRequestInfoList GetItem(CPSafeDataReader reader)
        {
            return Csla.DataPortal.FetchChild<OriginatingRequestInfoList>(reader);
        }
        /// <summary>
        /// This method invokes the OriginatingRequestInfo.GetItem() method to create OriginatingRequestInfo objects.
        /// </summary>
        /// <param name="reader"> Instance of SafeDataReader[CPSafedataReader].</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Notifications are switched off so adding rows raises no per-item list events, and
            // IsReadOnly is lowered for the loop so Add is allowed.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            while (reader.Read())
            {
                // Each Read advances one row and GetItem copies it without advancing, so exactly
                // one item is added per row; a reader with no rows leaves the list empty.
                Add(OriginatingRequestInfo.GetItem(reader));
            }
            // Restored in reverse order once the reader is exhausted, so the list is read-only
            // again before callers see change events.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        /// <summary>
        /// This method picks values from criteria object and reads the originating requests to fill OriginatingRequestInfoList class	
        /// </summary>
        /// <param name="criteria">Criteria Object that holds ProjectId as parameter</param>
        protected void Child_Fetch(SingleCriteria<OriginatingRequestInfoList, System.Guid> criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();

            #region [ SQL COMMAND ]

            // Two SELECTs are combined with UNION: the first resolves the request's Initiator
            // against Resources, the second against contact, so a request is listed through
            // whichever of the two tables holds its initiator id.
            var sql = new System.Text.StringBuilder();

            sql.Append("SELECT R.RequestNum AS RequestNum, ");
            sql.Append("       R.Requestid, ");
            // Both branches cast the descriptions to NVARCHAR(4000), so the UNION combines columns
            // of one type.
            sql.Append("       CAST(R.DESCRIPTION AS NVARCHAR(4000)) AS DESCRIPTION, ");
            sql.Append("       CAST(RP.DESCRIPTION AS NVARCHAR(4000)) AS requestPriority, ");
            sql.Append("       CAST(RTS.DESCRIPTION AS NVARCHAR(4000)) AS requeststatus, ");
            sql.Append("       CAST(RT.DESCRIPTION AS NVARCHAR(4000)) AS requesttype, ");
            sql.Append("       R.Createdon AS CreatedOn, ");
            sql.Append("       RES.name, ");
            sql.Append("       RES.alternatename, ");
            sql.Append("       RE.ACTION ");
            // Tables are joined through equalities in the WHERE clause; NOLOCK makes SQL Server
            // read without taking shared locks, so rows still being changed by other transactions
            // can appear.
            sql.Append("FROM   request R WITH (NOLOCK), ");
            sql.Append("       requestEntity RE WITH (NOLOCK), ");
            sql.Append("       requestPriority RP WITH (NOLOCK), ");
            sql.Append("       requesttype RT WITH (NOLOCK), ");
            sql.Append("       requeststatus RTS WITH (NOLOCK), ");
            sql.Append("       Resources res WITH (NOLOCK) ");
            sql.Append("WHERE  RES.resourceid = R.Initiator ");
            sql.Append("       AND RP.code = R.requestPriority ");
            sql.Append("       AND R.requesttype = RT.code ");
            sql.Append("       AND RTS.code = R.requeststatus ");
            sql.Append("       AND R.requestid = RE.requestid ");
            // UPPER makes both filters match whatever letter case is stored; only request-entity
            // rows with these two codes and an entityId equal to the project id are kept.
            sql.Append("       AND UPPER(RE.RequestEntityType) = 'P' ");
            sql.Append("       AND UPPER(RE.ACTION) = 'C' ");
            // @ProjectId is bound once and used by both branches.
            sql.Append("       AND entityId = @ProjectId ");

            // UNION also drops rows that are identical in every column across the two branches.
            sql.Append("UNION  ");

            sql.Append("SELECT R.RequestNum AS RequestNum, ");
            sql.Append("       R.Requestid, ");
            sql.Append("       CAST(R.DESCRIPTION AS NVARCHAR(4000)) AS DESCRIPTION, ");
            sql.Append("       CAST(RP.DESCRIPTION AS NVARCHAR(4000)) AS requestPriority, ");
            sql.Append("       CAST(RTS.DESCRIPTION AS NVARCHAR(4000)) AS requeststatus, ");
            sql.Append("       CAST(RT.DESCRIPTION AS NVARCHAR(4000)) AS requesttype, ");
            sql.Append("       R.Createdon AS CreatedOn, ");
            // isnull gives an empty string for a missing contact name, and alternatename is a
            // constant empty string, so this branch returns the same columns as the first.
            sql.Append("       isnull(C.Name,'') AS name, ");
            sql.Append("       '' AS alternatename, ");
            sql.Append("       RE.ACTION ");
            sql.Append("FROM   request R WITH (NOLOCK), ");
            sql.Append("       requestEntity RE WITH (NOLOCK), ");
            sql.Append("       requestPriority RP WITH (NOLOCK), ");
            sql.Append("       requesttype RT WITH (NOLOCK), ");
            sql.Append("       requeststatus RTS WITH (NOLOCK), ");
            sql.Append("       contact C WITH (NOLOCK) ");
            sql.Append("WHERE  C.contactid = R.Initiator ");
            sql.Append("       AND RP.code = R.requestPriority ");
            sql.Append("       AND R.requesttype = RT.code ");
            sql.Append("       AND RTS.code = R.requeststatus ");
            sql.Append("       AND R.requestid = RE.requestid ");
            sql.Append("       AND UPPER(RE.RequestEntityType) = 'P' ");
            sql.Append("       AND UPPER(RE.ACTION) = 'C' ");
            sql.Append("       AND entityId = @ProjectId ");

            // This ORDER BY sorts the combined UNION result, not only the second branch.
            sql.Append("ORDER BY requestNum");

            #endregion

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sql.ToString()))
            {
                // The project id is passed as a typed Guid parameter rather than written into the
                // SQL text.
                database.AddInParameter(dbCommand, "@ProjectId", DbType.Guid, criteria.Value);
                // Requires GlobalContext to hold a LoggedInUser entry whose string form parses as
                // a Guid; otherwise ToString or the Guid constructor throws before the query runs.
                database.AddInParameter(dbCommand, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                // The using blocks dispose the reader and then the command when loading ends,
                // including when an exception is thrown.
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    // Same loading steps as the reader overload: events off and IsReadOnly lowered
                    // only while rows are added.
                    RaiseListChangedEvents = false;
                    IsReadOnly = false;
                    while (reader.Read())
                    {
                        Add(OriginatingRequestInfo.GetItem(reader));
                    }
                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }
        }
    }
    #endregion
}
