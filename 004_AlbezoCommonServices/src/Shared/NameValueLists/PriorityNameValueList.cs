/*
 * Builds a lookup list of request priorities keyed by their Guid code, where each value is a
 * PriorityResult holding the code, the description and an integer NoSla. Three static factories
 * call the CSLA DataPortal.Fetch, and the portal runs the DataPortal_Fetch overload whose
 * parameter matches the criteria object, or the parameterless one when none is given. Two
 * overloads call stored procedures with engagement, product, resource, request type and SLA flag
 * parameters. The third runs an inline query over RequestPriority and sets NoSla to 0. Every fetch
 * makes the list writable and silences list events, adds one pair per row, then locks the list
 * again and turns events back on.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using CPBO = Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Key and value both carry the Code column, so a consumer that holds only the value still has
    /// the key along with the description and NoSla.
    /// </summary>
    [Serializable]
    public class PriorityNameValueList : CPNameValueListBase<Guid, PriorityNameValueList.PriorityResult>
    {
        /// <summary>
        /// Packs the arguments into CriteriaGetPriority; because of that criteria type, the
        /// DataPortal dispatches to the stored-procedure fetch that takes a customer id.
        /// </summary>
        public static PriorityNameValueList GetPriority(Guid customerId, Guid engagementId, Guid productId,
            Guid resourceId, string requestType, byte trackSLA, byte SLARequired)
        {
            var criteria = new CriteriaGetPriority(customerId, engagementId, productId, resourceId, requestType, trackSLA, SLARequired);
            return DataPortal.Fetch<PriorityNameValueList>(criteria);
        }

        /// <summary>
        /// Passes no criteria, so the parameterless fetch runs: no customer, engagement or SLA
        /// filtering applies, and every result carries NoSla 0.
        /// </summary>
        public static PriorityNameValueList GetPriorities()
        {
            return DataPortal.Fetch<PriorityNameValueList>();
        }

        /// <summary>
        /// Unlike GetPriority, this takes no customer id but adds a search string and a row cap.
        /// Both go to the stored procedure unchanged, so matching and limiting happen in the
        /// database, not here.
        /// </summary>
        public static PriorityNameValueList GetPriorityByInputLetter(Guid engagementId, Guid productId,
            Guid resourceId, string requestType, byte trackSLA, byte SLARequired, string searchString, int maxRecords)
        {
            var criteria = new CriteriaGetPriorityByInputLetter(engagementId, productId, resourceId, requestType, trackSLA, SLARequired, searchString, maxRecords);
            return DataPortal.Fetch<PriorityNameValueList>(criteria);
        }

        #region Data Portal Methods

        protected void DataPortal_Fetch(CriteriaGetPriority criteria)
        {
            // The list is switched to writable so that Add works, and events are silenced so no
            // change notification fires per row; both are restored once the rows are in.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            // A fresh database object is created on each fetch; nothing is cached on the list
            // between calls.
            SqlDatabase cpDB = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(cpDB, "GetPriority"))
            {
                // Parameter names must match the GetPriority procedure's declared parameters
                // exactly. Guids go in typed as Guid and the request type as a string.
                cpDB.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
                cpDB.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                cpDB.AddInParameter(cmd, "@ProductId", DbType.Guid, criteria.ProductId);
                cpDB.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                cpDB.AddInParameter(cmd, "@RequestType", DbType.String, criteria.RequestType);
                cpDB.AddInParameter(cmd, "@TrackSLA", DbType.Byte, criteria.TrackSLA);
                cpDB.AddInParameter(cmd, "@SLARequired", DbType.Byte, criteria.SLARequired);

                // Column names read below (Code, Description, Nosla) must match what the procedure
                // returns; note the lowercase "sla" in Nosla, unlike the NoSla property.
                using (CPBO.Data.CPSafeDataReader dataReader = new CPBO.Data.CPSafeDataReader(cpDB.ExecuteReader(cmd)))
                {
                    while (dataReader.Read())
                    {
                        // Code is read twice: once as the list key and once inside the
                        // PriorityResult value, so both stay identical for each row.
                        Add(new NameValuePair(
                            dataReader.GetGuid("Code"),
                            new PriorityResult(dataReader.GetGuid("Code"),dataReader.GetString("Description"), dataReader.GetInt32("Nosla"))));
                    }
                }
            }
            // Reversed from the start of the method: the list is locked first, then events resume,
            // so listeners only see the finished, read-only list.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Fetches the full priority table with no filter parameters; used by GetPriorities.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpDB = CPUtilities.CreateDatabase();

            StringBuilder sbQuery = new StringBuilder();
            // The SQL is a fixed literal with no caller input, so it needs no parameters.
            // Deleted=0 drops soft-deleted rows, and ORDER BY Description sets the order in which
            // pairs are added.
            sbQuery.Append("SELECT Code, Description FROM RequestPriority WHERE Deleted=0 ORDER BY Description ");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cpDB, sbQuery.ToString()))
            {
                using (var dataReader = new CPBO.Data.CPSafeDataReader(cpDB.ExecuteReader(cmd)))
                {
                    while (dataReader.Read())
                    {
                        Add(new NameValuePair(
                            dataReader.GetGuid("Code"),
                            new PriorityResult(dataReader.GetGuid("Code"), dataReader.GetString("Description"), 0)));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Runs the GetPriorityByInputLetter procedure; row mapping is the same as in the criteria
        /// fetch above, including the Nosla column.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetPriorityByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpDB = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(cpDB, "GetPriorityByInputLetter"))
            {
                cpDB.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                cpDB.AddInParameter(cmd, "@ProductId", DbType.Guid, criteria.ProductId);
                cpDB.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                cpDB.AddInParameter(cmd, "@RequestType", DbType.String, criteria.RequestType);
                cpDB.AddInParameter(cmd, "@TrackSLA", DbType.Byte, criteria.TrackSLA);
                cpDB.AddInParameter(cmd, "@SLARequired", DbType.Byte, criteria.SLARequired);
                // SearchString is passed as given; trimming, null handling and wildcard matching,
                // if any, are left to the procedure.
                cpDB.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                // MaxRecords is sent as Int32; any cap on rows is applied by the procedure, and
                // this loop adds however many rows come back.
                cpDB.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using (CPBO.Data.CPSafeDataReader dataReader = new CPBO.Data.CPSafeDataReader(cpDB.ExecuteReader(cmd)))
                {
                    while (dataReader.Read())
                    {
                        Add(new NameValuePair(
                            dataReader.GetGuid("Code"),
                            new PriorityResult(dataReader.GetGuid("Code"),dataReader.GetString("Description"), dataReader.GetInt32("Nosla"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        #region Criteria

        /// <summary>
        /// Holds the GetPriority arguments as registered CSLA properties, read and written through
        /// ReadProperty and LoadProperty, so the portal can carry them to the fetch.
        /// </summary>
        [Serializable]
        internal protected class CriteriaGetPriority : CPCriteriaBase<CriteriaGetPriority>
        {
            #region Properties

            /// <summary>
            /// The lambda registers the property under the CustomerId name. Each PropertyInfo is
            /// static readonly so that registration happens once per type.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(c => c.ProductId);

            internal Guid ProductId
            {
                get { return ReadProperty(ProductIdProperty); }
                set { LoadProperty(ProductIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);

            internal string RequestType
            {
                get { return ReadProperty(RequestTypeProperty); }
                set { LoadProperty(RequestTypeProperty, value); }
            }

            public static readonly PropertyInfo<byte> TrackSLAProperty = RegisterProperty<byte>(c => c.TrackSLA);

            internal byte TrackSLA
            {
                get { return ReadProperty(TrackSLAProperty); }
                set { LoadProperty(TrackSLAProperty, value); }
            }
            public static readonly PropertyInfo<byte> SLARequiredProperty = RegisterProperty<byte>(c => c.SLARequired);

            internal byte SLARequired
            {
                get { return ReadProperty(SLARequiredProperty); }
                set { LoadProperty(SLARequiredProperty, value); }
            }

            #endregion

            #region Constructors

            internal CriteriaGetPriority()
            {
            }

            /// <summary>
            /// Copies each argument into its registered property; the fetch later reads them back
            /// through the internal getters.
            /// </summary>
            internal CriteriaGetPriority(Guid customerId, Guid engagementId, Guid productId, Guid resourceId,
                string requestType, byte trackSLA, byte SLARequired)
            {
                CustomerId = customerId;
                EngagementId = engagementId;
                ProductId = productId;
                ResourceId = resourceId;
                RequestType = requestType;
                TrackSLA = trackSLA;
                // "this." is needed because the parameter has the same name as the property;
                // without it the parameter would be assigned to itself and the property would keep
                // its default.
                this.SLARequired = SLARequired;
            }
            #endregion
        }

        /// <summary>
        /// Same pattern as CriteriaGetPriority, but with no CustomerId, and with SearchString and
        /// MaxRecords added for the input-letter procedure.
        /// </summary>
        [Serializable]
        internal protected class CriteriaGetPriorityByInputLetter : CPCriteriaBase<CriteriaGetPriorityByInputLetter>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(c => c.ProductId);

            internal Guid ProductId
            {
                get { return ReadProperty(ProductIdProperty); }
                set { LoadProperty(ProductIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);

            internal string RequestType
            {
                get { return ReadProperty(RequestTypeProperty); }
                set { LoadProperty(RequestTypeProperty, value); }
            }

            public static readonly PropertyInfo<byte> TrackSLAProperty = RegisterProperty<byte>(c => c.TrackSLA);

            internal byte TrackSLA
            {
                get { return ReadProperty(TrackSLAProperty); }
                set { LoadProperty(TrackSLAProperty, value); }
            }

            public static readonly PropertyInfo<byte> SLARequiredProperty = RegisterProperty<byte>(c => c.SLARequired);

            internal byte SLARequired
            {
                get { return ReadProperty(SLARequiredProperty); }
                set { LoadProperty(SLARequiredProperty, value); }
            }

            /// <summary>
            /// The search text typed by the user, kept as a registered string property next to the
            /// filter ids.
            /// </summary>
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);

            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Row cap for the procedure, stored as int to match the Int32 parameter type.
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);

            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion

            #region Constructors

            internal CriteriaGetPriorityByInputLetter()
            {
            }

            internal CriteriaGetPriorityByInputLetter(Guid engagementId, Guid productId, Guid resourceId,
                string requestType, byte trackSLA, byte SLARequired, string searchString, int maxRecords)
            {
                EngagementId = engagementId;
                ProductId = productId;
                ResourceId = resourceId;
                RequestType = requestType;
                TrackSLA = trackSLA;
                // Again, "this." separates the SLARequired property from the same-named parameter.
                this.SLARequired = SLARequired;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }

            #endregion
        }

        #endregion

        #region Object used by this type

        /// <summary>
        /// Value object stored in each list entry. NoSla comes from the procedures' Nosla column,
        /// or is 0 when filled by the parameterless fetch.
        /// </summary>
        [Serializable]
        public class PriorityResult
        {
            public Guid Code { get; set; }
            public string Description { get; set; }
            /// <summary>
            /// Stays 0 for entries from GetPriorities, so a 0 there does not mean the procedure
            /// returned 0.
            /// </summary>
            public int NoSla { get; set; }

            /// <summary>
            /// Sets all three properties in one call; every fetch builds its values through this
            /// constructor.
            /// </summary>
            public PriorityResult(Guid code, string description, int noSla)
            {
                Code = code;
                Description = description;
                NoSla = noSla;
            }
        }

        #endregion
    }
}
