using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
using System;
using System.Data;
using System.Data.SqlClient;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// ProjectBudgetCustomerNameValueList object.
    /// </summary>
    [Serializable()]
    public class ProjectBudgetCustomerNameValueList : CPNameValueListBase<Guid, ProjectBudgetCustomerNameValueList.Result>
    {
        /// <summary>
        /// Retrieves a list of all customers
        /// </summary>
        public static ProjectBudgetCustomerNameValueList GetList()
        {
            return DataPortal.Fetch<ProjectBudgetCustomerNameValueList>();
        }

        /// <summary>
        /// Retrieves a list of customers for a resource, filtered by a search string.
        /// </summary>
        /// <param name="resourceId">Active user's ResourceId.  Used to retrieve associated accounts</param>
        /// <param name="searchString">user supplied string; wildcard</param>
        /// <param name="maxRecords">maximum number of records to return</param>
        public static ProjectBudgetCustomerNameValueList GetProjectBudgetCustomersByInputLetter(Guid resourceId, string searchString, Int16 maxRecords)
        {
            // The caller's cap goes into the criteria as given. The extra row is added only when
            // the procedure is called, so callers compare the result count against their own
            // maxRecords.
            return DataPortal.Fetch<ProjectBudgetCustomerNameValueList>(new CriteriaGetProjectBudgetCustomersByInputLetter(resourceId, searchString, maxRecords));
        }

        #region Data Access

        /// <summary>
        /// A Customers DataPortal_Fetch disguised to perform ProjectBudget Customer retrieval
        /// </summary>
        /// <param name="criteria">Prepared criteria object</param>
        protected void DataPortal_Fetch(CriteriaGetProjectBudgetCustomersByInputLetter criteria)
        {

            ServerSettingsInfo serverSettings = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
            // List-changed events stay off while rows are added, so listeners don't get a
            // notification for each row. They are turned back on only after IsReadOnly is
            // restored.
            this.RaiseListChangedEvents = false;
            // The list is unlocked only for loading. Without this, Add would be refused on a
            // read-only list.
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetCustomersForProjectBudget"))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // The search text is passed through unchanged. Any wildcard handling belongs to
                // the stored procedure.
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                // The procedure is asked for one row more than the caller's cap. If the list comes
                // back with more than maxRecords entries, the search was cut off. For example,
                // maxRecords 50 sends 51; 51 rows back means more matches exist, and 50 or fewer
                // means the list is complete. The Int16 is widened to int before the addition, so
                // 32767 becomes 32768 rather than wrapping.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // CustomerId is both the pair's key and the first field of its Result, so
                        // lookups by key and the item's own id always agree. Rows are added in the
                        // order the reader returns them.
                        Add(new NameValuePair(
                            dr.GetGuid("CustomerId"),
                            new Result(
                                    dr.GetGuid("CustomerId"),
                                    dr.GetString("Name"),
                                    dr.GetString("UserDefinedCustomerId")
                                )
                            ));
                    }
                }
            }
            // Relock before re-enabling events, so listeners never see an editable list.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #region Criteria

        /// <summary>
        /// Criteria object used in the ProjectBudgetCustomer search retrieval.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProjectBudgetCustomersByInputLetter : CPCriteriaBase<CriteriaGetProjectBudgetCustomersByInputLetter>
        {
            /// <summary>
            /// Resource making the call
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// search string used for filtering customers, supports wildcards.
            /// </summary>
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Restrict results to a maximum of records, includes one more than max to indicated search restrictted 
            /// when greater then max returned.
            /// </summary>
            internal Int16 MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            /// <summary>
            /// Backs the serializable framework with blank data.
            /// </summary>
            internal CriteriaGetProjectBudgetCustomersByInputLetter() { }

            /// <summary>
            /// The Data Portal will be passed the criteria specified here when retrieving the customers
            /// </summary>
            /// <param name="resourceId">Resource making the call</param>
            /// <param name="searchString">Search string used for filtering customers</param>
            /// <param name="maxRecords">Maximum number of records to return</param>
            internal CriteriaGetProjectBudgetCustomersByInputLetter(Guid resourceId, string searchString, Int16 maxRecords)
            {
                // The values are set through LoadProperty-backed setters, which store them without
                // running business or authorization rules. The criteria is a plain carrier of
                // values.
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }

            #region Business Rules

            /// <summary>
            /// These registrations must be static fields so each property is registered once per
            /// type, before any instance reads or loads it.
            /// </summary>
            internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal static PropertyInfo<Int16> MaxRecordsProperty = RegisterProperty<Int16>(c => c.MaxRecords);

            #endregion
        }

        #endregion

        /// <summary>
        /// Result item type. Represents the data in a single name-value pair.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            /// <summary>
            /// Gets the customer ID.
            /// </summary>
            public Guid CustomerId
            {
                get
                {
                    return GetProperty(CustomerIdProperty);
                }
                // The setter is private and uses LoadProperty, so a Result can only be populated
                // by its constructor or by deserialization. Consumers see it as read-only.
                private set
                {
                    LoadProperty(CustomerIdProperty, value);
                }
            }

            /// <summary>
            /// Name the customer.
            /// </summary>
            public string Name
            {
                get
                {
                    return GetProperty(NameProperty);
                }
                private set
                {
                    LoadProperty(NameProperty, value);
                }
            }

            /// <summary>
            /// UserDefinedcustomerID of the customer.
            /// </summary>
            public string UserDefinedCustomerId
            {
                get
                {
                    return GetProperty(UserDefinedCustomerIdProperty);
                }
                private set
                {
                    LoadProperty(UserDefinedCustomerIdProperty, value);
                }
            }

            #endregion

            #region Properties

            /// <summary>Property declaration.</summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            /// <summary>Property declaration.</summary>
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
            /// <summary>Property declaration.</summary>
            public static readonly PropertyInfo<string> UserDefinedCustomerIdProperty = RegisterProperty<string>(p => p.UserDefinedCustomerId);

            #endregion

            /// <summary> Required for serialization. </summary>
            public Result()
            { }

            /// <summary>
            /// Initializes a new instance of the <see cref="ProjectBudgetCustomerNameValueList.Result" /> class. Populates with specified data.
            /// </summary>
            /// <param name="CustomerId">Value for CustomerId.</param>
            /// <param name="Name">Value for Name.</param>
            /// <param name="UserDefinedCustomerId">Value for UserDefinedCustomerId.</param>
            public Result(Guid CustomerId, string Name, string UserDefinedCustomerId)
            {
                // Each parameter has the same name as its property. The this. prefix is what makes
                // these assignments set the properties rather than the parameters.
                this.CustomerId = CustomerId;
                this.Name = Name;
                this.UserDefinedCustomerId =UserDefinedCustomerId;
            }
        }
    }
}
