/*
 * Loads read-only lists that pair each engagement's EngagementId with an EngagementResult, for
 * many different engagement lookups. Each static Get method wraps its arguments in one of the
 * nested criteria classes and calls the CSLA DataPortal.Fetch. DataPortal.Fetch creates the list
 * and runs the DataPortal_Fetch overload whose parameter type matches that criteria class. Every
 * fetch lifts the read-only lock and mutes change events, runs SQL text, a table function or a
 * stored procedure through the Enterprise Library SqlDatabase, adds one pair per row, then
 * restores both flags. Many fetches read ServerSettingsInfo, and the invoice fetch reads
 * LoggedInUser, from the CSLA GlobalContext, so those entries must be set before the call.
 * EngagementResult sets only the fields its chosen constructor takes, so which fields carry data
 * depends on the Get method used.
 */
using System;
using System.Data;
using System.ComponentModel;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Csla;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{    
    /// <summary>
    /// Collection of Engagements.
    /// </summary>
    [Serializable()]
    public class EngagementNameValueList : CPNameValueListBase<Guid, EngagementNameValueList.EngagementResult>
    {
        #region Criteria

        /// <summary>
        /// Criteria for a single engagement looked up by id. DataPortal.Fetch routes it to the
        /// fetch that also returns customer, billing office, billing type, currency, cost center
        /// and overtime columns.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagement : CPCriteriaBase<CriteriaGetEngagement>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            #region  Constructor

            /// <summary>
            /// Leaves EngagementId at its default, Guid.Empty, until a value is loaded.
            /// </summary>
            internal CriteriaGetEngagement()
            {

            }

            internal CriteriaGetEngagement(Guid engagementId)
            {
                EngagementId = engagementId;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for the resource-and-customer engagement list. HasVPJFeature selects which
        /// project-based query the fetch appends. SearchString and MaxRecords switch the fetch to
        /// its paged, filtered form.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetByResource : CPCriteriaBase<CriteriaGetByResource>
        {
            #region Properties
            /// <summary>
            /// Read in C# only and never sent to the database as a parameter. When true, the fetch
            /// appends the query whose project test also accepts membership through workgroups
            /// linked to the engagement's billing office.
            /// </summary>
            public static readonly PropertyInfo<bool> HasVPJFeatureProperty = RegisterProperty<bool>(c => c.HasVPJFeature);
            internal bool HasVPJFeature
            {
                get { return ReadProperty(HasVPJFeatureProperty); }
                set { LoadProperty(HasVPJFeatureProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            /// <summary>
            /// The fetch reads its Length, so it decides the query shape together with MaxRecords.
            /// An empty string with MaxRecords 0 gives the plain sorted list; any other pair gives
            /// the TOP/LIKE wrapper.
            /// </summary>
            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            internal static PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);
            internal short MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            #endregion
            #region  Constructor

            internal CriteriaGetByResource()
            {

            }

            /// <summary>
            /// Leaves SearchString and MaxRecords unset. The fetch still reads both of them to
            /// choose between its unpaged and paged query.
            /// </summary>
            internal CriteriaGetByResource(bool hasVPJFeature, Guid resourceId, Guid customerId)
            {
                HasVPJFeature = hasVPJFeature;
                ResourceId = resourceId;
                CustomerId = customerId;
            }

            /// <summary>
            /// Feeds the paged query. For example, maxRecords 25 with searchString "ab" returns at
            /// most 25 rows whose composed Name contains "ab", ordered by type and then by name.
            /// </summary>
            internal CriteriaGetByResource(bool hasVPJFeature, Guid resourceId, Guid customerId, string searchString, short maxRecords)
            {
                HasVPJFeature = hasVPJFeature;
                ResourceId = resourceId;
                CustomerId = customerId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for the SLA-or-contact engagement list of one customer. Its own type, not its
        /// values, sends DataPortal.Fetch to that query, which binds ResourceId and CustomerId.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetByContact : CPCriteriaBase<CriteriaGetByContact>
        {
            #region Properties
            public static readonly PropertyInfo<bool> HasVPJFeatureProperty = RegisterProperty<bool>(c => c.HasVPJFeature);
            internal bool HasVPJFeature
            {
                get { return ReadProperty(HasVPJFeatureProperty); }
                set { LoadProperty(HasVPJFeatureProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }
            #endregion
            #region  Constructor

            internal CriteriaGetByContact()
            {

            }

            internal CriteriaGetByContact(bool hasVPJFeature, Guid resourceId, Guid customerId)
            {
                HasVPJFeature = hasVPJFeature;
                ResourceId = resourceId;
                CustomerId = customerId;
            }

            #endregion  Constructor

        }


        /// <summary>
        /// Criteria for the engagement that owns one project; the fetch matches it through
        /// Project.EngagementId.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementByProject : CPCriteriaBase<CriteriaGetEngagementByProject>
        {
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetEngagementByProject()
            {

            }

            internal CriteriaGetEngagementByProject(Guid projectId)
            {
                ProjectId = projectId;
            }

            #endregion  Constructor

        }

        [Serializable]
        protected internal class CriteriaGetEngagementForClientPortal : CPCriteriaBase<CriteriaGetEngagementForClientPortal>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            #region  Constructor

            internal CriteriaGetEngagementForClientPortal()
            {

            }

            internal CriteriaGetEngagementForClientPortal(Guid resourceId)
            {
                ResourceId = resourceId;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for either one engagement or all of a customer's engagements that a resource
        /// may reach, returned with work defaults and customer details.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementByCustomer : CPCriteriaBase<CriteriaGetEngagementByCustomer>
        {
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
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            public static readonly PropertyInfo<bool> EngagementProperty = RegisterProperty<bool>(c => c.Engagement);
            internal bool Engagement
            {
                get { return ReadProperty(EngagementProperty); }
                set { LoadProperty(EngagementProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetEngagementByCustomer()
            {

            }

            internal CriteriaGetEngagementByCustomer(Guid customerId, Guid engagementId, Guid resourceId, bool engagement)
            {
                CustomerId = customerId;
                EngagementId = engagementId;
                ResourceId = resourceId;
                Engagement = engagement;

            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for the expense lookup: a resource, a customer, a name fragment, a row limit,
        /// and the NewExpense switch.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseEngagement : CPCriteriaBase<CriteriaGetExpenseEngagement>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            /// <summary>
            /// Stored as int although the constructor takes a short. The fetch adds 1 to this value
            /// before binding it.
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            /// <summary>
            /// When true, the fetch appends a condition that requires exProj.enableProject to be
            /// set on the expenseable-project row.
            /// </summary>
            public static readonly PropertyInfo<bool> NewExpenseProperty = RegisterProperty<bool>(c => c.NewExpense);
            internal bool NewExpense
            {
                get { return ReadProperty(NewExpenseProperty); }
                set { LoadProperty(NewExpenseProperty, value); }
            }


            #region  Constructor

            internal CriteriaGetExpenseEngagement()
            {

            }

            /// <summary>
            /// The short maxRecords widens to int without loss, so every short value, including a
            /// negative one, is kept as given.
            /// </summary>
            internal CriteriaGetExpenseEngagement(Guid resourceId, Guid customerId, string searchString, short maxRecords, bool newExpense)
            {
                ResourceId = resourceId;
                CustomerId = customerId;
                SearchString = searchString;
                MaxRecords = maxRecords;
                NewExpense = newExpense;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria carrying only a row limit, for the list of top-level engagements that have no
        /// 'ENI' RecordLock row.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementList : CPCriteriaBase<CriteriaGetEngagementList>
        {
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            #region  Constructor

            internal CriteriaGetEngagementList()
            {

            }

            internal CriteriaGetEngagementList(short maxRecords)
            {
                MaxRecords = maxRecords;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for the billable, non-deleted engagements of one customer.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementByCustomerId : CPCriteriaBase<CriteriaGetEngagementByCustomerId>
        {
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetEngagementByCustomerId()
            {

            }

            internal CriteriaGetEngagementByCustomerId(Guid customerId)
            {
                CustomerId = customerId;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for an exact-match lookup. Type decides which column the Name value is compared
        /// with.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementByName : CPCriteriaBase<CriteriaGetEngagementByName>
        {
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            internal string Name
            {
                get { return ReadProperty(NameProperty); }
                set { LoadProperty(NameProperty, value); }
            }
            /// <summary>
            /// Compared case-insensitively in the fetch. "c" matches the customer name, "e" the
            /// engagement name, and any other text the user-defined engagement id. It must not be
            /// null, because the fetch calls ToLower on it.
            /// </summary>
            public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
            internal string Type
            {
                get { return ReadProperty(TypeProperty); }
                set { LoadProperty(TypeProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetEngagementByName()
            {

            }

            /// <summary>
            /// The parameters share the property names, so the this. prefix is needed to assign the
            /// properties rather than assigning the parameters to themselves.
            /// </summary>
            internal CriteriaGetEngagementByName(string Name, string Type)
            {
                this.Name = Name;
                this.Type = Type;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for the billing-rate settings of one non-deleted engagement.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementForBillingRate : CPCriteriaBase<CriteriaGetEngagementForBillingRate>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetEngagementForBillingRate()
            {

            }

            internal CriteriaGetEngagementForBillingRate(Guid engagementId)
            {
                EngagementId = engagementId;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for the billing, currency and cost settings of one non-deleted engagement.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetBudgetEngagement : CPCriteriaBase<CriteriaGetBudgetEngagement>
        {
            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetBudgetEngagement()
            {

            }

            internal CriteriaGetBudgetEngagement(Guid engagementId)
            {
                EngagementId = engagementId;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for the material lookup: a resource, a customer, a name fragment, and a row
        /// limit that the fetch raises by one.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetMaterialEngagement : CPCriteriaBase<CriteriaGetMaterialEngagement>
        {
            internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal static PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            internal static PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetMaterialEngagement()
            {

            }

            internal CriteriaGetMaterialEngagement(Guid resourceId, Guid customerId, string searchString, int maxRecords)
            {
                ResourceId = resourceId;
                CustomerId = customerId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for engagements offered for invoicing to one customer. The resource passed to
        /// the stored procedure comes from the logged-in user in GlobalContext, not from this
        /// object.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementsForInvoice : CPCriteriaBase<CriteriaGetEngagementsForInvoice>
        {
            internal static PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            internal static PropertyInfo<bool> FilterHasValuesProperty = RegisterProperty<bool>(c => c.FilterHasValues);
            internal bool FilterHasValues
            {
                get { return ReadProperty(FilterHasValuesProperty); }
                set { LoadProperty(FilterHasValuesProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetEngagementsForInvoice()
            {

            }

            internal CriteriaGetEngagementsForInvoice(Guid customerId, bool filterHasValues)
            {
                CustomerId = customerId;
                FilterHasValues = filterHasValues;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for one engagement's full name and the id of its main engagement. It has only
        /// the one-argument constructor.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementForInvoiceByEngagementId : CPCriteriaBase<CriteriaGetEngagementForInvoiceByEngagementId>
        {
            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetEngagementForInvoiceByEngagementId(Guid engagementId)
            {
                EngagementId = engagementId;
            }

            #endregion  Constructor

        }

        /// <summary>
        /// Criteria for the resource-request engagement search. Its four values become arguments of
        /// a table-valued function.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetResourceRequestEngagementsByInputLetter : CPCriteriaBase<CriteriaGetResourceRequestEngagementsByInputLetter>
        {
            internal static PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Stored as short. The fetch adds 1 and binds the sum as Int32, so 32767 becomes 32768
            /// without overflowing.
            /// </summary>
            internal static PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);
            internal short MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #region  Constructor

            internal CriteriaGetResourceRequestEngagementsByInputLetter() { }

            internal CriteriaGetResourceRequestEngagementsByInputLetter(Guid resourceId, Guid customerId, string searchString, short maxRecords)
            {
                CustomerId = customerId;
                ResourceId = resourceId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }

            #endregion  Constructor

        }


        #endregion

        #region Data Access

        /// <summary>
        /// Returns the list for one engagement id. With no matching row, the list is empty rather
        /// than null.
        /// </summary>
        public static EngagementNameValueList GetEngagement(Guid engagementId)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagement(engagementId));
        }

        /// <summary>
        /// Three-value overload: SearchString and MaxRecords stay unset on the criteria, and the
        /// fetch decides from them whether to page.
        /// </summary>
        public static EngagementNameValueList GetByResource(bool hasVPJFeature, Guid resourceId, Guid customerId)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetByResource(hasVPJFeature, resourceId, customerId));
        }

        /// <summary>
        /// Paged form: searchString and maxRecords go into the TOP/LIKE wrapper around the resource
        /// query.
        /// </summary>
        public static EngagementNameValueList GetByResource(bool hasVPJFeature, Guid resourceId, Guid customerId, string searchString, short maxRecords)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetByResource(hasVPJFeature, resourceId, customerId, searchString, maxRecords));
        }

        /// <summary>
        /// Routes through CriteriaGetByContact to the query that lists SLA engagements first and
        /// the customer's other engagements after them.
        /// </summary>
        public static EngagementNameValueList GetByContact(bool hasVPJFeature, Guid resourceId, Guid customerId)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetByContact(hasVPJFeature, resourceId, customerId));
        }

        public static EngagementNameValueList GetEngagementByProject(Guid projectId)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagementByProject(projectId));
        }

        /// <summary>
        /// The fetch matches resourceId against contact ids, not against resource ids.
        /// </summary>
        public static EngagementNameValueList GetEngagementForClientPortal(Guid resourceId)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagementForClientPortal(resourceId));
        }

        /// <summary>
        /// With bEngagement true, only engagementId is looked up; with false, the engagements of
        /// customerId are listed. The resource id drives the access checks either way.
        /// </summary>
        public static EngagementNameValueList GetEngagementByCustomer(Guid customerId, Guid engagementId, Guid resourceId, bool bEngagement)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagementByCustomer(customerId, engagementId, resourceId, bEngagement));
        }

        /// <summary>
        /// The returned list can hold one row more than maxRecords, because the fetch asks the
        /// database for maxRecords + 1.
        /// </summary>
        public static EngagementNameValueList GetExpenseEngagement(Guid resourceId, Guid customerId, string searchString, short maxRecords, bool newExpense)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetExpenseEngagement(resourceId, customerId, searchString, maxRecords, newExpense));
        }

        /// <summary>
        /// A maxRecords of zero or less returns every top-level engagement that passes the fetch's
        /// filters.
        /// </summary>
        public static EngagementNameValueList GetEngagementList(short maxRecords)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagementList(maxRecords));
        }

        public static EngagementNameValueList GetEngagementByCustomerId(Guid customerId)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagementByCustomerId(customerId));
        }

        /// <summary>
        /// Name is matched with equality, not with LIKE. Type chooses the compared column.
        /// </summary>
        public static EngagementNameValueList GetEngagementByName(string Name, string Type)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagementByName(Name, Type));
        }

        public static EngagementNameValueList GetEngagementForBillingRate(Guid engagementId)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagementForBillingRate(engagementId));
        }
        
        public static EngagementNameValueList GetBudgetEngagement(Guid engagementId)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetBudgetEngagement(engagementId));
        }

        /// <summary>
        /// As with the expense lookup, up to maxRecords + 1 pairs can come back.
        /// </summary>
        public static EngagementNameValueList GetMaterialEngagement(Guid resourceId, Guid customerId, string searchString, int maxRecords)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetMaterialEngagement(resourceId, customerId, searchString, maxRecords));
        }

        /// <summary>
        /// The logged-in user in GlobalContext, not an argument, decides which engagements the
        /// stored procedure may return.
        /// </summary>
        public static EngagementNameValueList GetEngagementsForInvoice(Guid customerId, bool filterHasValues)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagementsForInvoice(customerId, filterHasValues));
        }

        public static EngagementNameValueList GetEngagementForInvoiceByEngagementId(Guid engagementId)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetEngagementForInvoiceByEngagementId(engagementId));
        }

        /// <summary>
        /// Up to maxRecords + 1 pairs can come back, since the fetch raises the limit by one.
        /// </summary>
        public static EngagementNameValueList GetResourceRequestEngagements(Guid resourceId, Guid customerId, string searchString, short maxRecords)
        {
            return DataPortal.Fetch<EngagementNameValueList>(new CriteriaGetResourceRequestEngagementsByInputLetter(resourceId, customerId, searchString, maxRecords));
        }

        #region Data Portal Operations

        #region Common

        protected internal void DataPortal_Fetch(CriteriaGetEngagement criteria)
        {
            // The cast needs a ServerSettingsInfo under this GlobalContext key. If the entry is
            // missing, the cast yields null and reading AlternateNameSeparator below throws.
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            // The list is read-only after loading, so the lock is lifted to allow Add, and
            // list-changed events are muted so the bulk load raises none. Both are set back after
            // the reader finishes.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();
            // Composes the display name. With Name "Alpha", AlternateName "  Beta" and separator "
            // / ", Ltrim gives "Alpha / Beta". A blank AlternateName or an empty separator leaves
            // "Alpha". A NULL separator also falls to ELSE, because the comparison is then
            // unknown.
            cmdText.Append("SELECT EngagementId, ");
            cmdText.Append("       CASE  ");
            cmdText.Append("         WHEN Len(Ltrim(Isnull(AlternateName,''))) > 0 ");
            cmdText.Append("              AND @NameSep <> '' THEN Name ");
            cmdText.Append("                                        + @NameSep ");
            cmdText.Append("                                        + Ltrim(AlternateName) ");
            cmdText.Append("         ELSE Name ");
            cmdText.Append("       END Name, ");
            // This query always reports type '1', unlike the resource and contact lists, which
            // compute it.
            cmdText.Append("       '1' AS EngagementType, ");
            cmdText.Append("       AllowHDOverride, ");
            cmdText.Append("       HelpdeskId AS DefaultHelpdeskId, ");
            cmdText.Append("       CustomerId, ");
            cmdText.Append("       Engagement.billingOfficeId, ");
            cmdText.Append("       BillingType, ");
            cmdText.Append("       BillingCurrency, ");
            cmdText.Append("       CostCenterId, ");
            cmdText.Append("       OverTime, ");
            cmdText.Append("       OverTimePercentage, ");
            cmdText.Append("       ISNULL(BillingOffice.Description, '') as BillingOfficeDescription  ");
            // NOLOCK reads without taking shared locks, so rows that other transactions have not
            // committed can appear. The left join keeps engagements that have no BillingOffice
            // row, and those get a BillingOfficeDescription of ''.
            cmdText.Append("FROM   Engagement WITH (NOLOCK) ");
            cmdText.Append("Left join   BillingOffice WITH (NOLOCK) on Engagement.BillingOfficeId = BillingOffice.BillingOfficeId ");
            // Deleted engagements are not excluded by this query.
            cmdText.Append("WHERE  EngagementId = @EngagementId");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, criteria.EngagementId);
                cpdb.AddInParameter(dbCommand, "@NameSep", DbType.String, settingsInfo.AlternateNameSeparator);

                // Each row becomes a pair keyed by EngagementId; the id is read twice, once for
                // the key and once for the result.
                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // Uses the thirteen-argument EngagementResult, the only constructor that
                        // carries overtime settings together with the billing office description.
                        this.Add(
                          new NameValuePair(
                            reader.GetGuid("EngagementId"),
                            new EngagementResult(
                              reader.GetGuid("EngagementId"),
                              reader.GetString("Name"),
                              reader.GetString("EngagementType"),
                              reader.GetGuid("DefaultHelpdeskId"),
                              reader.GetBoolean("AllowHDOverride"),
                              reader.GetGuid("CustomerId"),
                              reader.GetGuid("billingOfficeId"),
                              reader.GetString("billingOfficeDescription"),
                              reader.GetString("BillingType"),
                              reader.GetString("BillingCurrency"),
                              reader.GetGuid("CostCenterId"),
                              reader.GetBoolean("OverTime"),
                              reader.GetDecimal("OverTimePercentage")
                              )));
                    }
                }
            }

            // Relocking after the loop means callers receive a list that rejects further Add
            // calls.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion


        protected void DataPortal_Fetch(CriteriaGetByResource criteria)
        {
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();

            // First half: engagements of the customer that the resource reaches directly.
            // EngagementType is '1' when an active SLA joins and '2' otherwise. DISTINCT collapses
            // the duplicates that several SLA rows would produce.
            cmdText.Append("SELECT DISTINCT en.EngagementId, ");
            cmdText.Append("                CASE  ");
            cmdText.Append("                  WHEN Len(Ltrim(Isnull(AlternateName,''))) > 0 AND @NameSep <> '' ");
            cmdText.Append("                  THEN Name + @NameSep + Ltrim(AlternateName) ");
            cmdText.Append("                  ELSE Name ");
            cmdText.Append("                END AS Name, ");
            cmdText.Append("                CASE ");
            cmdText.Append("                  WHEN es.EngagementId IS NOT NULL ");
            cmdText.Append("                  THEN '1' ");
            cmdText.Append("                  ELSE '2' ");
            cmdText.Append("                END AS EngagementType, ");
            cmdText.Append("                en.AllowHDOverride, ");
            cmdText.Append("                en.HelpdeskId AS DefaultHelpdeskId ");
            // The SLA join keeps only non-deleted SLAs whose ExpiryDate is NULL or not yet past.
            // An expired SLA therefore turns the engagement's type into '2' rather than dropping
            // the engagement.
            cmdText.Append("FROM   Engagement en WITH (NOLOCK) ");
            cmdText.Append("       LEFT OUTER JOIN EngagementSLA es WITH (NOLOCK) ");
            cmdText.Append("         ON es.EngagementId = en.EngagementId ");
            cmdText.Append("            AND es.deleted = 0x0 ");
            cmdText.Append("            AND ISNULL(es.ExpiryDate, Getdate()) >= Getdate() ");
            cmdText.Append("WHERE  en.CustomerId = @CustomerId ");
            // The billing-office access function must return 1 for this resource, and the
            // engagement must be live and pass F_IsEngAvailOnRequest. MainEngagementId must be
            // NULL or the empty GUID.
            cmdText.Append("       AND dbo.F_accesscheckbillingoffice(@ResourceId,en.BillingOfficeId,0) = Cast(1 AS BIT) ");
            cmdText.Append("       AND en.Deleted = 0x0 ");
            cmdText.Append("       AND dbo.F_IsEngAvailOnRequest(en.EngagementId,0) = 1 ");
            cmdText.Append("       AND ISNULL(en.mainEngagementId, '00000000-0000-0000-0000-000000000000') = '00000000-0000-0000-0000-000000000000' ");
            // The resource reaches the engagement in one of three ways: through an
            // EngagementAvailableTo row, through the AvailableToAll flag, or by having created it.
            cmdText.Append("       AND (EXISTS(SELECT ea.EngagementId ");
            cmdText.Append("                   FROM   EngagementAvailableTo ea ");
            cmdText.Append("                   WHERE  en.EngagementId = ea.EngagementId ");
            cmdText.Append("                          AND ea.ResourceId = @ResourceId) ");
            cmdText.Append("             OR en.AvailableToAll = 0x1 ");
            cmdText.Append("             OR en.CreatedBy = @ResourceId) ");
            // An engagement without AllowHDOverride qualifies only if it has a HelpdeskId for
            // which F_isreqavail returns 2 for this resource.
            cmdText.Append("       AND (en.AllowHDOverride = 0x1 ");
            cmdText.Append("             OR (en.AllowHDOverride = 0x0 ");
            cmdText.Append("                 AND en.HelpdeskId IS NOT NULL ");
            cmdText.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) = 2)) ");
            // UNION, unlike UNION ALL, removes rows that are identical in every column. An
            // engagement found by both halves therefore appears once, because both halves compute
            // the same name and type for it.
            cmdText.Append("UNION ");
            // Both branches reach engagements through active, non-deleted projects of the
            // customer, and need a non-deleted EngRequestBillingRule with AvailToEnterprise set.
            // They differ only in the membership test, where this branch adds two workgroup arms.
            if (criteria.HasVPJFeature)
            {
                cmdText.Append("SELECT DISTINCT en.EngagementId, ");
                cmdText.Append("                CASE  ");
                cmdText.Append("                  WHEN Len(Ltrim(Isnull(en.AlternateName,''))) > 0 AND @NameSep <> '' ");
                cmdText.Append("                  THEN en.Name + @NameSep + Ltrim(en.AlternateName) ");
                cmdText.Append("                  ELSE en.Name ");
                cmdText.Append("                END AS Name, ");
                cmdText.Append("                CASE ");
                cmdText.Append("                  WHEN es.EngagementId IS NOT NULL ");
                cmdText.Append("                  THEN '1' ");
                cmdText.Append("                  ELSE '2' ");
                cmdText.Append("                END AS EngagementType, ");
                cmdText.Append("                en.AllowHDOverride, ");
                cmdText.Append("                en.HelpdeskId AS DefaultHelpdeskId ");
                cmdText.Append("      FROM   Engagement en WITH (NOLOCK) ");
                cmdText.Append("             LEFT OUTER JOIN EngagementSLA es WITH (NOLOCK) ");
                cmdText.Append("                ON es.EngagementId = en.EngagementId ");
                cmdText.Append("                    AND es.deleted = 0x0 ");
                cmdText.Append("                    AND ISNULL(es.ExpiryDate, Getdate()) >= Getdate() ");
                cmdText.Append("             INNER JOIN Project p WITH (NOLOCK) ");
                cmdText.Append("                ON p.EngagementId = en.EngagementId ");
                cmdText.Append("      WHERE  en.CustomerId = @CustomerId ");
                cmdText.Append("             AND p.CustomerId = @CustomerId ");
                cmdText.Append("             AND en.deleted = 0 ");
                cmdText.Append("             AND (en.AllowHDOverride = 1 ");
                cmdText.Append("                  OR (en.AllowHDOverride = 0 ");
                cmdText.Append("                     AND en.HelpdeskId IS NOT NULL ");
                // In this half, F_isreqavail only has to return more than 0, which is looser than
                // the = 2 required by the first half.
                cmdText.Append("                     AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) > 0)) ");
                cmdText.Append("             AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
                cmdText.Append("             AND p.ProjectStatus = 'A' ");
                cmdText.Append("             AND p.Deleted = 0x0 ");
                // The resource must be linked to the project as manager, as co-manager, through
                // ProjectAvailableTo, or through an unlocked, non-deleted assignment on an
                // unlocked, non-deleted task.
                cmdText.Append("             AND EXISTS (SELECT mm.projectid ");
                cmdText.Append("                         FROM   managemember mm WITH (NOLOCK) ");
                cmdText.Append("                         WHERE  mm.ProjectId = p.ProjectId ");
                cmdText.Append("                                AND mm.resourceid = @ResourceId ");
                cmdText.Append("                         UNION  ");
                cmdText.Append("                         SELECT cmm.projectid ");
                cmdText.Append("                         FROM   comanagemember cmm WITH (NOLOCK) ");
                cmdText.Append("                         WHERE  cmm.ProjectId = P.ProjectId ");
                cmdText.Append("                                AND cmm.resourceid = @ResourceId ");
                cmdText.Append("                         UNION  ");
                cmdText.Append("                         SELECT pat.projectid ");
                cmdText.Append("                         FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                cmdText.Append("                         WHERE  pat.ProjectId = P.ProjectId ");
                cmdText.Append("                                AND pat.resourceid = @ResourceId ");
                // These two arms are tied to the engagement's billing office rather than the
                // project. A non-historical workgroup membership on that office, reached through
                // BoComanageres or BoComanagewkgrp, admits every qualifying project of the
                // engagement.
                cmdText.Append("                         UNION  ");
                cmdText.Append("                         SELECT p.projectid ");
                cmdText.Append("                         FROM   BoComanageres bo WITH (NOLOCK) ");
                cmdText.Append("                                INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                cmdText.Append("                                  ON wm.Resourceid = bo.Resourceid ");
                cmdText.Append("                                     AND wm.Historical = 0x0 ");
                cmdText.Append("                         WHERE  bo.BillingofficeId = en.BillingofficeId ");
                cmdText.Append("                                AND wm.ResourceId = @ResourceId ");
                cmdText.Append("                         UNION  ");
                cmdText.Append("                         SELECT p.projectid ");
                cmdText.Append("                         FROM   BoComanagewkgrp bow WITH (NOLOCK) ");
                cmdText.Append("                                INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                cmdText.Append("                                  ON wm.WorkgroupId = bow.WorkgroupId ");
                cmdText.Append("                                     AND wm.Historical = 0x0 ");
                cmdText.Append("                         WHERE  bow.BillingofficeId = en.BillingofficeId ");
                cmdText.Append("                                AND wm.Resourceid = @ResourceId ");
                cmdText.Append("                         UNION  ");
                cmdText.Append("                         SELECT ta.projectid ");
                cmdText.Append("                         FROM   taskassignment ta WITH (NOLOCK), ");
                cmdText.Append("                                tasks t WITH (NOLOCK) ");
                cmdText.Append("                         WHERE  ta.ProjectId = P.ProjectId ");
                cmdText.Append("                                AND ta.resourceid = @ResourceId ");
                cmdText.Append("                                AND ta.taskid = t.taskid ");
                cmdText.Append("                                AND t.deleted = 0x0 ");
                cmdText.Append("                                AND t.locked = 0x0 ");
                cmdText.Append("                                AND ta.Deleted = 0x0 ");
                cmdText.Append("                                AND ta.locked = 0x0) ");
            }
            else
            {
                // Same project half as the branch above, without the two billing-office workgroup
                // arms.
                cmdText.Append("SELECT DISTINCT en.EngagementId, ");
                cmdText.Append("                CASE  ");
                cmdText.Append("                  WHEN Len(Ltrim(Isnull(en.AlternateName,''))) > 0 AND @NameSep <> '' ");
                cmdText.Append("                  THEN en.Name + @NameSep + Ltrim(en.AlternateName) ");
                cmdText.Append("                  ELSE en.Name ");
                cmdText.Append("                END AS Name, ");
                cmdText.Append("                CASE ");
                cmdText.Append("                  WHEN es.EngagementId IS NOT NULL ");
                cmdText.Append("                  THEN '1' ");
                cmdText.Append("                  ELSE '2' ");
                cmdText.Append("                END AS EngagementType, ");
                cmdText.Append("                en.AllowHDOverride, ");
                cmdText.Append("                en.HelpdeskId AS DefaultHelpdeskId ");
                cmdText.Append("      FROM   Engagement en WITH (NOLOCK) ");
                cmdText.Append("             LEFT OUTER JOIN EngagementSLA es WITH (NOLOCK) ");
                cmdText.Append("                ON es.EngagementId = en.EngagementId ");
                cmdText.Append("                    AND es.deleted = 0x0 ");
                cmdText.Append("                    AND ISNULL(es.ExpiryDate, Getdate()) >= Getdate() ");
                cmdText.Append("             INNER JOIN Project p WITH (NOLOCK) ");
                cmdText.Append("                ON p.EngagementId = en.EngagementId ");
                cmdText.Append("      WHERE  en.CustomerId = @CustomerId ");
                cmdText.Append("             AND p.CustomerId = @CustomerId ");
                cmdText.Append("             AND en.deleted = 0 ");
                cmdText.Append("             AND (en.AllowHDOverride = 1 ");
                cmdText.Append("                  OR (en.AllowHDOverride = 0 ");
                cmdText.Append("                     AND en.HelpdeskId IS NOT NULL ");
                cmdText.Append("                     AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) > 0)) ");
                cmdText.Append("             AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
                cmdText.Append("             AND p.ProjectStatus = 'A' ");
                cmdText.Append("             AND p.Deleted = 0x0 ");
                cmdText.Append("             AND EXISTS (SELECT mm.projectid ");
                cmdText.Append("                         FROM   managemember mm WITH (NOLOCK) ");
                cmdText.Append("                         WHERE  mm.ProjectId = p.ProjectId ");
                cmdText.Append("                                AND mm.resourceid = @ResourceId ");
                cmdText.Append("                         UNION  ");
                cmdText.Append("                         SELECT cmm.projectid ");
                cmdText.Append("                         FROM   comanagemember cmm WITH (NOLOCK) ");
                cmdText.Append("                         WHERE  cmm.ProjectId = P.ProjectId ");
                cmdText.Append("                                AND cmm.resourceid = @ResourceId ");
                cmdText.Append("                         UNION  ");
                cmdText.Append("                         SELECT pat.projectid ");
                cmdText.Append("                         FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                cmdText.Append("                         WHERE  pat.ProjectId = P.ProjectId ");
                cmdText.Append("                                AND pat.resourceid = @ResourceId ");
                cmdText.Append("                         UNION  ");
                cmdText.Append("                         SELECT ta.projectid ");
                cmdText.Append("                         FROM   taskassignment ta WITH (NOLOCK), ");
                cmdText.Append("                                tasks t WITH (NOLOCK) ");
                cmdText.Append("                         WHERE  ta.ProjectId = P.ProjectId ");
                cmdText.Append("                                AND ta.resourceid = @ResourceId ");
                cmdText.Append("                                AND ta.taskid = t.taskid ");
                cmdText.Append("                                AND t.deleted = 0x0 ");
                cmdText.Append("                                AND t.locked = 0x0 ");
                cmdText.Append("                                AND ta.Deleted = 0x0 ");
                cmdText.Append("                                AND ta.locked = 0x0) ");
            }

            // MaxRecords 0 with an empty SearchString appends the ORDER BY directly. Any other
            // pair needs the wrapper, because once the UNION becomes a derived table, its ORDER BY
            // must sit on the outer query.
            if (criteria.MaxRecords == 0 && criteria.SearchString.Length == 0)
            {
                cmdText.Append("ORDER BY EngagementType, ");
                cmdText.Append("         Name");
            }
            else
            {
                // Prepends the outer SELECT so the whole UNION becomes the derived table dt. For
                // example, MaxRecords 10 with "ab" returns the first 10 rows whose Name contains
                // "ab", sorted by type and then by name.
                cmdText.Insert(0, "SELECT   top (@MaxRecords) * FROM (");
                // With ESCAPE '|', a search string can match a literal % or _ by placing | before
                // it. The fragment reaches the query through @SearchString and is not concatenated
                // into the text.
                cmdText.Append(")dt WHERE dt.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                cmdText.Append("ORDER BY dt.EngagementType, ");
                cmdText.Append("         dt.Name");
            }

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                // The parameter sets match the two query shapes. @MaxRecords and @SearchString
                // appear only in the wrapped text, so they are added only in that case.
                if (criteria.MaxRecords == 0 && criteria.SearchString.Length == 0)
                {
                    cpdb.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                    cpdb.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                    cpdb.AddInParameter(dbCommand, "@NameSep", DbType.String, settingsInfo.AlternateNameSeparator);
                }
                else
                {
                    cpdb.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                    cpdb.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                    cpdb.AddInParameter(dbCommand, "@NameSep", DbType.String, settingsInfo.AlternateNameSeparator);
                    // MaxRecords is a short here; it is widened to the Int32 that the TOP
                    // expression receives.
                    cpdb.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                    cpdb.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.SearchString);
                }

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The five-argument EngagementResult fills the id, name, type, default
                        // help desk and override flag. Customer and billing fields keep their
                        // defaults.
                        this.Add(new NameValuePair(reader.GetGuid("EngagementId"),
                          new EngagementResult(
                            reader.GetGuid("EngagementId"),
                            reader.GetString("Name"),
                            reader.GetString("EngagementType"),
                            reader.GetGuid("DefaultHelpdeskId"),
                            reader.GetBoolean("AllowHDOverride"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Builds two halves. The first returns '1' for engagements with a live SLA for the
        /// customer, and the second returns '2' for the customer's other engagements. The ORDER BY
        /// lists every '1' row before the '2' rows.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetByContact criteria)
        {
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();

            cmdText.Append("SELECT DISTINCT en.EngagementId, ");
            cmdText.Append("                CASE  ");
            cmdText.Append("                  WHEN Len(Ltrim(Isnull(en.AlternateName,''))) > 0 ");
            cmdText.Append("                       AND @NameSep <> '' THEN en.Name ");
            cmdText.Append("                                                 + @NameSep ");
            cmdText.Append("                                                 + Ltrim(en.AlternateName) ");
            cmdText.Append("                  ELSE en.Name ");
            cmdText.Append("                END Name, ");
            cmdText.Append("                '1' AS EngagementType, ");
            cmdText.Append("                en.AllowHDOverride, ");
            cmdText.Append("                en.HelpdeskId AS DefaultHelpdeskId ");
            // The SLA drives this half: the SLA row must carry the customer id, be non-deleted,
            // and have no expiry or one not yet past. The billing-office access check sits in the
            // inner join condition.
            cmdText.Append("FROM   engagementSLA es WITH (NOLOCK) ");
            cmdText.Append("       INNER JOIN Engagement en WITH (NOLOCK) ");
            cmdText.Append("         ON es.EngagementId = en.EngagementId ");
            cmdText.Append("            AND dbo.F_accesscheckbillingoffice(@ResourceId,en.BillingOfficeId,0) = Cast(1 AS BIT) ");
            cmdText.Append("WHERE  es.CustomerId = @CustomerId ");
            cmdText.Append("       AND es.deleted = 0 ");
            cmdText.Append("       AND (es.ExpiryDate IS NULL  ");
            cmdText.Append("             OR es.expiryDate >= Getdate()) ");
            cmdText.Append("       AND en.deleted = 0 ");
            cmdText.Append("       AND (en.mainEngagementId = '00000000-0000-0000-0000-000000000000' ");
            cmdText.Append("             OR en.mainEngagementId IS NULL) ");
            cmdText.Append("       AND dbo.F_isengavailonrequest(en.EngagementId,0) = 1 ");
            cmdText.Append("       AND (en.AllowHDOverride = 1 ");
            cmdText.Append("             OR (en.AllowHDOverride = 0 ");
            cmdText.Append("                 AND en.HelpdeskId IS NOT NULL ");
            cmdText.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) = 2)) ");
            cmdText.Append("UNION  ");
            cmdText.Append("SELECT DISTINCT en.EngagementId, ");
            cmdText.Append("                CASE  ");
            cmdText.Append("                  WHEN Len(Ltrim(Isnull(en.AlternateName,''))) > 0 ");
            cmdText.Append("                       AND @NameSep <> '' THEN en.Name ");
            cmdText.Append("                                                 + @NameSep ");
            cmdText.Append("                                                 + Ltrim(en.AlternateName) ");
            cmdText.Append("                  ELSE en.Name ");
            cmdText.Append("                END Name, ");
            cmdText.Append("                '2' AS EngagementType, ");
            cmdText.Append("                en.AllowHDOverride, ");
            cmdText.Append("                en.HelpdeskId AS DefaultHelpdeskId ");
            // The comma join with Contact keeps only engagements whose customer has at least one
            // Contact row. It yields one row per contact, which DISTINCT collapses.
            cmdText.Append("FROM   Contact co WITH (NOLOCK), ");
            cmdText.Append("       Engagement en WITH (NOLOCK) ");
            cmdText.Append("WHERE  co.CustomerId = en.CustomerId ");
            cmdText.Append("       AND en.CustomerId = @CustomerId ");
            cmdText.Append("       AND en.deleted = 0 ");
            cmdText.Append("       AND dbo.F_accesscheckbillingoffice(@ResourceId,en.BillingOfficeId,0) = Cast(1 AS BIT) ");
            cmdText.Append("       AND (en.mainEngagementId = '00000000-0000-0000-0000-000000000000' ");
            cmdText.Append("             OR en.mainEngagementId IS NULL) ");
            cmdText.Append("       AND dbo.F_isengavailonrequest(en.EngagementId,0) = 1 ");
            cmdText.Append("       AND (en.AllowHDOverride = 1 ");
            cmdText.Append("             OR (en.AllowHDOverride = 0 ");
            cmdText.Append("                 AND en.HelpdeskId IS NOT NULL ");
            cmdText.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) = 2)) ");
            // Excludes every engagement that has a live SLA for the customer, so no engagement
            // receives both types. The subquery does not repeat the access and F_isreqavail
            // checks, so such an engagement stays out of this half even when it fails those checks
            // in the first half.
            cmdText.Append("       AND en.EngagementId NOT IN (SELECT DISTINCT en.EngagementId ");
            cmdText.Append("                                   FROM   engagementSLA es WITH (NOLOCK) ");
            cmdText.Append("                                          INNER JOIN Engagement en WITH (NOLOCK) ");
            cmdText.Append("                                            ON es.EngagementId = en.EngagementId ");
            cmdText.Append("                                   WHERE  es.CustomerId = @CustomerId ");
            cmdText.Append("                                          AND es.deleted = 0 ");
            cmdText.Append("                                          AND (es.ExpiryDate IS NULL  ");
            cmdText.Append("                                                OR es.expiryDate >= Getdate()) ");
            cmdText.Append("                                          AND en.deleted = 0 ");
            cmdText.Append("                                          AND (en.mainEngagementId = '00000000-0000-0000-0000-000000000000' ");
            cmdText.Append("                                                OR en.mainEngagementId IS NULL) ");
            cmdText.Append("                                          AND dbo.F_isengavailonrequest(en.EngagementId,0) = 1) ");
            // EngagementType is a string column, so '1' sorts before '2', and names are sorted
            // within each type.
            cmdText.Append("ORDER BY EngagementType, ");
            cmdText.Append("         Name");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                cpdb.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                cpdb.AddInParameter(dbCommand, "@NameSep", DbType.String, settingsInfo.AlternateNameSeparator);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("EngagementId"), new EngagementResult(
                          reader.GetGuid("EngagementId"),
                          reader.GetString("Name"),
                          reader.GetString("EngagementType"),
                          reader.GetGuid("DefaultHelpdeskId"),
                          reader.GetBoolean("AllowHDOverride"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// The inner join to Project means an unknown ProjectId returns an empty list.
        /// EngagementType is the constant '1', and the engagement's deleted flag is not tested.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetEngagementByProject criteria)
        {
            // This lookup needs ServerSettingsInfo in GlobalContext, because the separator feeds
            // the composed name.
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();
            cmdText.Append("SELECT DISTINCT en.EngagementId, ");
            cmdText.Append("                CASE  ");
            cmdText.Append("                  WHEN Len(Ltrim(Isnull(en.AlternateName,''))) > 0 ");
            cmdText.Append("                       AND @NameSep <> '' THEN en.Name ");
            cmdText.Append("                                                 + @NameSep ");
            cmdText.Append("                                                 + Ltrim(en.AlternateName) ");
            cmdText.Append("                  ELSE en.Name ");
            cmdText.Append("                END Name, ");
            cmdText.Append("                '1' AS EngagementType, ");
            cmdText.Append("                en.AllowHDOverride, ");
            cmdText.Append("                en.HelpdeskId AS DefaultHelpdeskId ");
            cmdText.Append("FROM   engagement en WITH (NOLOCK) ");
            cmdText.Append("       INNER JOIN Project p WITH (NOLOCK) ON en.EngagementId = p.EngagementId ");
            cmdText.Append("WHERE  p.ProjectId = @ProjectId ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@ProjectId", DbType.Guid, criteria.ProjectId);
                cpdb.AddInParameter(dbCommand, "@NameSep", DbType.String, settingsInfo.AlternateNameSeparator);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("EngagementId"), new EngagementResult(
                          reader.GetGuid("EngagementId"),
                          reader.GetString("Name"),
                          reader.GetString("EngagementType"),
                          reader.GetGuid("DefaultHelpdeskId"),
                          reader.GetBoolean("AllowHDOverride"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Ties engagements to a contact through the contact's customer. It needs no server
        /// settings, because Name is returned without the alternate name.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetEngagementForClientPortal criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();
            cmdText.Append(" select\tDISTINCT ");
            cmdText.Append("\t\te.EngagementId ");
            cmdText.Append("\t\t, e.Name ");
            // Any joined EngagementSLA row gives '1', whatever its deleted or expiry state; an
            // engagement with none gives '0'. The descending sort puts the '1' rows first.
            cmdText.Append("\t\t, CASE WHEN es.EngagementId is null THEN '0' ELSE '1' END 'EngagementType' ");
            cmdText.Append("        , e.HelpDeskId 'DefaultHelpdeskId' ");
            cmdText.Append("        , e.AllowHDOverride ");
            cmdText.Append(" FROM\tContact con  WITH (NOLOCK) ");
            cmdText.Append("\t\tINNER JOIN Engagement e  WITH (NOLOCK) ON con.CustomerId=e.CustomerId AND e.Deleted = 0x0 ");
            // F_IsEngAvailOnRequest receives 1 as its second argument here, whereas the resource
            // and contact lists pass 0.
            cmdText.Append("\t\tAND dbo.F_IsEngAvailOnRequest(e.EngagementId, 1) = 1 ");
            cmdText.Append("\t\tLEFT OUTER JOIN EngagementSLA es  WITH (NOLOCK) on e.EngagementId = es.EngagementId ");
            cmdText.Append(" WHERE con.ContactId = @ContactID ");
            cmdText.Append(" ORDER BY EngagementType desc, e.Name ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                // The contact id travels in the criteria's ResourceId property.
                cpdb.AddInParameter(dbCommand, "@ContactID", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("EngagementId"), new EngagementResult(
                          reader.GetGuid("EngagementId"),
                          reader.GetString("Name"),
                          reader.GetString("EngagementType"),
                          reader.GetGuid("DefaultHelpdeskId"),
                          reader.GetBoolean("AllowHDOverride"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;

        }

        protected void DataPortal_Fetch(CriteriaGetEngagementByCustomer criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();

            // The two texts return the same columns. The first picks one engagement by @engId. The
            // second lists the customer's engagements whose MainEngagementID is the empty GUID,
            // leaving out EngagementStatus 'F' and 'I'.
            if (criteria.Engagement)
            {
                cmdText.Append("SELECT Distinct E.EngagementID, E.Name AS EName, ISNULL(E.AlternateName, '') AS EAltName, ");
                // ISNULL replaces missing alternate names, customer names, the user-defined
                // customer id and the currency with ''.
                cmdText.Append("ISNULL(C.UserDefinedCustomerId, '') AS UserDefinedCustomerId, ISNULL(E.BillingCurrency, '') AS BillingCurrency, ");
                cmdText.Append("E.Billable, E.AllowProjectOveride, E.EnableProjectTimeApproval, E.AllowPrjMgrBillCont, ISNULL(E.WorkPerformedFor, '') AS WorkPerformedFor, ");
                cmdText.Append("B.ForceProjectStatus, ISNULL(C.Name, '') AS CName, ISNULL(C.AlternateName, '') CAltName, ");
                cmdText.Append("ISNULL(C2.Name, '') AS CName2, ISNULL(C2.AlternateName, '') AS  CAltName2, ");
                cmdText.Append("WG.Name AS WorkLocGroups, WG.WorkLocationGroupId,  WL.Name AS WorkLoc, WL.WorkLocationId, ");
                cmdText.Append("0 AS AllExOver, 0 AS AllNonProjLoc, WCC.Name AS WorkCodeCat, WCC.WorkCodecategoryId, ");
                // restricttaskassignments is 1 only when the billing office restricts task
                // assignments and the engagement allows project resource requests; office 1 with
                // engagement 0 gives 0. The office flag alone is returned as
                // BORestrictTaskAssignments.
                cmdText.Append("WC.Name AS WorkCode, WC.Workcodeid, C2.CustomerId, case when B.restricttaskassignments = 0x1 and E.AllowPrjResourceRequest = 0x1 then cast(1 as bit) else cast(0 as bit) end restricttaskassignments, ");
                cmdText.Append(" E.EngagementStatus, E.AllLocations, E.AllWorkCodes, B.RestrictTaskAssignments BORestrictTaskAssignments ");
                cmdText.Append("FROM Engagement E  WITH (NOLOCK) LEFT OUTER JOIN Customer C  WITH (NOLOCK) ON  E.WorkPerformedFor = C.CustomerId  ");
                // The inner joins drop an engagement whose customer row or billing-office
                // invoice-defaults row is missing. The work-default joins are outer, so absent
                // defaults leave those ids and names NULL.
                cmdText.Append("INNER JOIN Customer C2  WITH (NOLOCK) ON E.CustomerId = C2.CustomerID ");
                cmdText.Append("INNER JOIN BillingOfficeInvoiceDefaults B  WITH (NOLOCK) ON E.BillingOfficeID = B.BillingOfficeID ");
                // If one engagement has several EngagementWorkdefaults rows that differ, DISTINCT
                // keeps each of them, and the list then holds several pairs with the same key.
                cmdText.Append("LEFT OUTER JOIN EngagementWorkdefaults EW  WITH (NOLOCK) ON E.EngagementId = EW.EngagementId ");
                cmdText.Append("LEFT OUTER JOIN WorkLocationGroups WG  WITH (NOLOCK) ON EW.WorkLocationGroupId = WG.WorkLocationGroupId AND WG.Deleted = 0 ");
                cmdText.Append("LEFT OUTER JOIN WorkLocations WL  WITH (NOLOCK) ON EW.WorkLocationid = WL.WorkLocationid AND WL.Deleted = 0 ");
                cmdText.Append("LEFT OUTER JOIN WorkCodeCategories WCC  WITH (NOLOCK) ON EW.WorkCodeCategoryid = WCC.WorkCodeCategoryid  AND WCC.Deleted = 0 ");
                cmdText.Append("LEFT OUTER JOIN WorkCodes WC  WITH (NOLOCK) ON EW.WorkCodeid = WC.WorkCodeid AND WC.Deleted = 0 ");
                cmdText.Append("WHERE E.EngagementID = @engId ");

                // Applies the access function to @engId inside an EXISTS that also requires the
                // engagement not to be deleted, so a deleted or inaccessible engagement yields an
                // empty list.
                cmdText.Append(" AND EXISTS(SELECT TOP 1 1 FROM Engagement WITH (NOLOCK) ");
                cmdText.Append(" CROSS APPLY FT_AccessCheckResourceToEngagement(@resId,@engId) f ");
                cmdText.Append(" WHERE EngagementId = @engId  AND Deleted = CAST(0 AS BIT) ");
                cmdText.Append(" AND f.Accessible = CAST(1 AS BIT)) ");

                // Beyond access, the resource needs a direct EngagementAllowEditTo or
                // EngagementAvailableTo row, or one of the flag-and-feature combinations below,
                // which are checked through F_FindResourceFeature.
                cmdText.Append("AND (EXISTS (SELECT EA.EngagementId FROM EngagementAllowEditTo EA  WITH (NOLOCK) ");
                cmdText.Append("WHERE\tEA.ResourceId = @resId and  EA.EngagementId = E.EngagementId  ");
                cmdText.Append("UNION ");
                cmdText.Append("SELECT\tEA.EngagementId FROM EngagementAvailableTo EA  WITH (NOLOCK) ");
                cmdText.Append("WHERE\tEA.ResourceId = @resId and  EA.EngagementId = E.EngagementId) ");
                cmdText.Append("OR  (E.AllowEditToAll = 1 AND E.AvailableToAll = 1 AND E.CreatedBy = @resId) ");
                cmdText.Append("OR  (E.AllowEditToAll = 1 AND E.AvailableToAll = 1 AND E.Template = 1 AND dbo.F_FindResourceFeature(@resId, 'CE') = 1) ");
                cmdText.Append("OR  (E.AvailableToAll = 1 AND dbo.F_FindResourceFeature(@resId, 'VE') = 1) ");
                cmdText.Append("OR  (E.AvailableToAll = 1 AND dbo.F_FindResourceFeature(@resId, 'ME') = 1) ");
                cmdText.Append("OR  (E.AvailableToAll = 1 AND (dbo.F_FindResourceFeature(@resId, 'CPJ') = 1 OR dbo.F_FindResourceFeature(@resId, 'SP') = 1)) ");
                cmdText.Append(") ");
                cmdText.Append(" ORDER BY E.Name");
            }
            else
            {
                cmdText.Append("SELECT Distinct E.EngagementID, E.Name AS EName, ISNULL(E.AlternateName, '') AS EAltName, ");
                cmdText.Append("ISNULL(C.UserDefinedCustomerId, '') AS UserDefinedCustomerId, ISNULL(E.BillingCurrency, '') AS BillingCurrency,");
                cmdText.Append("E.Billable, E.AllowProjectOveride, E.EnableProjectTimeApproval, E.AllowPrjMgrBillCont, ISNULL(E.WorkPerformedFor, '') AS WorkPerformedFor, ");
                cmdText.Append("B.ForceProjectStatus, ISNULL(C.Name, '') AS CName, ISNULL(C.AlternateName, '') AS  CAltName, ");
                cmdText.Append("ISNULL(C2.Name, '') AS CName2, ISNULL(C2.AlternateName, '') AS  CAltName2, ");
                cmdText.Append("WG.Name AS WorkLocGroups, WG.WorkLocationGroupId,  WL.Name AS WorkLoc, WL.WorkLocationId, ");
                cmdText.Append("0 AS AllExOver, 0 AS AllNonProjLoc, WCC.Name AS WorkCodeCat, WCC.WorkCodecategoryId, ");
                cmdText.Append("WC.Name AS WorkCode, WC.Workcodeid, C2.CustomerId, case when B.restricttaskassignments = 0x1 and E.AllowPrjResourceRequest = 0x1 then cast(1 as bit) else cast(0 as bit) end restricttaskassignments, ");
                cmdText.Append("E.EngagementStatus, E.AllLocations, E.AllWorkCodes, B.RestrictTaskAssignments BORestrictTaskAssignments ");
                cmdText.Append("FROM Engagement E  WITH (NOLOCK) ");
                cmdText.Append("INNER JOIN Customer C2  WITH (NOLOCK) ON E.CustomerId = C2.CustomerID ");
                cmdText.Append("INNER JOIN BillingOfficeInvoiceDefaults B  WITH (NOLOCK) ON E.BillingOfficeID = B.BillingOfficeID ");
                // CROSS APPLY runs the access function once per engagement and drops engagements
                // for which it returns no row. The WHERE clause then requires Accessible to be 1.
                cmdText.Append("CROSS APPLY FT_AccessCheckResourceToEngagement(@resId,E.EngagementId) f ");
                cmdText.Append("LEFT OUTER JOIN Customer C  WITH (NOLOCK) ON  E.WorkPerformedFor = C.CustomerId  ");
                cmdText.Append("LEFT OUTER JOIN EngagementWorkdefaults EW  WITH (NOLOCK) ON E.EngagementId = EW.EngagementId ");
                cmdText.Append("LEFT OUTER JOIN WorkLocationGroups WG  WITH (NOLOCK) ON EW.WorkLocationGroupId = WG.WorkLocationGroupId AND WG.Deleted = 0 ");
                cmdText.Append("LEFT OUTER JOIN WorkLocations WL  WITH (NOLOCK) ON EW.WorkLocationid = WL.WorkLocationid AND WL.Deleted = 0 ");
                cmdText.Append("LEFT OUTER JOIN WorkCodeCategories WCC  WITH (NOLOCK) ON EW.WorkCodeCategoryid = WCC.WorkCodeCategoryid  AND WCC.Deleted = 0 ");
                cmdText.Append("LEFT OUTER JOIN WorkCodes WC  WITH (NOLOCK) ON EW.WorkCodeid = WC.WorkCodeid AND WC.Deleted = 0 ");
                cmdText.Append("WHERE E.Deleted = 0 AND E.CustomerId = @custId ");
                cmdText.Append("AND f.Accessible = 0x1 ");

                // A NULL MainEngagementID fails this equality, so only engagements storing the
                // empty GUID there remain.
                cmdText.Append("AND E.MainEngagementID='{00000000-0000-0000-0000-000000000000}' AND E.EngagementStatus <> 'F' AND E.EngagementStatus <> 'I' ");
                cmdText.Append(" AND (EXISTS (SELECT EA.EngagementId FROM EngagementAllowEditTo EA  WITH (NOLOCK)  ");
                cmdText.Append(" WHERE\tEA.ResourceId = @resId and  EA.EngagementId = E.EngagementId ");
                cmdText.Append("    UNION ");
                cmdText.Append(" SELECT\tEA.EngagementId FROM EngagementAvailableTo EA  WITH (NOLOCK) ");
                cmdText.Append(" WHERE\tEA.ResourceId = @resId and  EA.EngagementId = E.EngagementId)  ");
                cmdText.Append(" OR  (E.AllowEditToAll = 1 AND E.AvailableToAll = 1 AND E.CreatedBy = @resId) ");
                cmdText.Append(" OR  (E.AllowEditToAll = 1 AND E.AvailableToAll = 1 AND E.Template = 1 AND dbo.F_FindResourceFeature(@resId, 'CE') = 1) ");
                cmdText.Append(" OR  (E.AvailableToAll = 1 AND dbo.F_FindResourceFeature(@resId, 'VE') = 1) ");
                cmdText.Append(" OR  (E.AvailableToAll = 1 AND dbo.F_FindResourceFeature(@resId, 'ME') = 1) ");
                cmdText.Append(" OR  (E.AvailableToAll = 1 AND (dbo.F_FindResourceFeature(@resId, 'CPJ') = 1 OR dbo.F_FindResourceFeature(@resId, 'SP')=1)) ");
                cmdText.Append(" ) ");
                cmdText.Append(" ORDER BY E.Name");
            }

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                // Only the id that the chosen text refers to is bound. The other criteria id is
                // ignored.
                if (criteria.Engagement)
                {
                    cpdb.AddInParameter(dbCommand, "@engId", DbType.Guid, criteria.EngagementId);
                }
                else
                {
                    cpdb.AddInParameter(dbCommand, "@custId", DbType.Guid, criteria.CustomerId);
                }

                cpdb.AddInParameter(dbCommand, "@resid", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The 29-argument EngagementResult takes CName and CAltName, from the
                        // customer the work is performed for, as its WorkPerformedFor names. It
                        // takes CName2, CAltName2 and C2.CustomerId, from the engagement's own
                        // customer, as CustName, CustAltName and CustId.
                        this.Add(new NameValuePair(reader.GetGuid("EngagementId"), new EngagementResult(
                          reader.GetGuid("EngagementId"),
                          reader.GetString("EName"),
                          reader.GetString("EAltName"),
                          reader.GetString("UserDefinedCustomerId"),
                          reader.GetString("BillingCurrency"),
                          reader.GetBoolean("Billable"),
                          reader.GetBoolean("AllowProjectOveride"),
                          reader.GetBoolean("EnableProjectTimeApproval"),
                          reader.GetBoolean("AllowPrjMgrBillCont"),
                          reader.GetGuid("WorkPerformedFor"),
                          reader.GetBoolean("ForceProjectStatus"),
                          reader.GetString("CName"),
                          reader.GetString("CAltName"),
                          reader.GetGuid("CustomerId"),
                          reader.GetString("CName2"),
                          reader.GetString("CAltName2"),
                          reader.GetGuid("WorkLocationGroupId"),
                          reader.GetString("WorkLocGroups"),
                          reader.GetGuid("WorkLocationId"),
                          reader.GetString("WorkLoc"),
                          reader.GetGuid("WorkCodecategoryId"),
                          reader.GetString("WorkCodeCat"),
                          reader.GetGuid("Workcodeid"),
                          reader.GetString("WorkCode"),
                          reader.GetBoolean("restricttaskassignments"),
                          reader.GetString("EngagementStatus"),
                          reader.GetBoolean("AllLocations"),
                          reader.GetBoolean("AllWorkCodes"),
                          reader.GetBoolean("BORestrictTaskAssignments"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetExpenseEngagement criteria)
        {
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();
            // DISTINCT with TOP returns at most @MaxRecords engagements, sorted by FullName.
            // Without DISTINCT, the project join would repeat an engagement once per project.
            cmdText.Append("SELECT DISTINCT top (@MaxRecords) Enga.EngagementId, Enga.FullName as EngagementName, ");
            cmdText.Append("Enga.FedAudit, Enga.BillingOfficeId ");
            cmdText.Append("FROM \tProject Proj  WITH (NOLOCK)  ");
            cmdText.Append("    INNER JOIN Engagement Enga  WITH (NOLOCK)  ON Enga.EngagementId = Proj.EngagementId AND Enga.Deleted = 0 ");
            // The table function, called with the resource, supplies the projects considered. Only
            // projects with status 'A' whose engagement is live and belongs to the customer
            // remain.
            cmdText.Append("    INNER JOIN dbo.FT_GetExpenseableProjects(@ResourceId)  exProj  on  Proj.ProjectId = exProj.ProjectId ");
            cmdText.Append("WHERE Enga.CustomerId=@CustomerId ");
            // The fragment is matched anywhere in FullName; "ab" matches "Lab Audit", for example.
            cmdText.Append("AND Enga.FullName LIKE '%' + @SearchString + '%' ESCAPE '|' ");
            cmdText.Append("AND Proj.ProjectStatus='A' ");

            if (criteria.NewExpense)
            {
                cmdText.Append("AND exProj.enableProject=0x1");
            }

            cmdText.Append("ORDER BY Enga.FullName");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                cpdb.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                cpdb.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.SearchString);
                // Asks for one row more than requested: MaxRecords 10 binds 11, so a list of 11
                // pairs shows that more than 10 engagements matched.
                cpdb.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The four-argument EngagementResult carries FedAudit and BillingOfficeId.
                        // Name holds FullName here, not the composed name that other lists use.
                        this.Add(
                          new NameValuePair(
                            reader.GetGuid("EngagementId"),
                            new EngagementResult(
                              reader.GetGuid("EngagementId"),
                              reader.GetString("EngagementName"),
                              reader.GetBoolean("FedAudit"),
                              reader.GetGuid("BillingOfficeId")
                              )));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetEngagementList criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();

            // The limit is written into the text only when positive, so zero or a negative value
            // leaves the query unbounded.
            if (criteria.MaxRecords > 0)
            {
                cmdText.Append("SELECT top (@MaxRecords) e.EngagementId, ");
            }
            else
            {
                cmdText.Append("SELECT   e.EngagementId, ");
            }

            cmdText.Append("         e.Name, ");
            cmdText.Append("         e.AlternateName, ");
            cmdText.Append("         e.UserdefinedEngagementId, ");
            cmdText.Append("         e.CustomerId, ");
            cmdText.Append("         c.Name AS customername, ");
            cmdText.Append("         e.Billingofficeid, ");
            cmdText.Append("         bo.Description AS billingofficename ");
            // The inner joins keep only engagements whose customer and billing office both exist
            // and are not deleted; the engagement's own Deleted test is also part of the first
            // join.
            cmdText.Append("FROM     Engagement e ");
            cmdText.Append("         INNER JOIN Customer c ");
            cmdText.Append("           ON c.CustomerId = e.CustomerId ");
            cmdText.Append("              AND c.Deleted = 0 ");
            cmdText.Append("              AND e.Deleted = 0 ");
            cmdText.Append("         INNER JOIN BillingOffice bo ");
            cmdText.Append("           ON bo.BillingOfficeId = e.BillingOfficeId ");
            cmdText.Append("              AND bo.Deleted = 0 ");
            // A NULL MainEngagementId fails this comparison. Engagements with a RecordLock row of
            // type 'ENI' are left out.
            cmdText.Append("WHERE    e.MainEngagementId = '{00000000-0000-0000-0000-000000000000}' ");
            cmdText.Append("         AND e.EngagementId NOT IN (SELECT RecordId ");
            cmdText.Append("                                    FROM   RecordLock ");
            cmdText.Append("                                    WHERE  RecordType = 'ENI') ");
            cmdText.Append("ORDER BY e.Name");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                // @MaxRecords is added only when the text contains TOP (@MaxRecords).
                if (criteria.MaxRecords > 0)
                {
                    cpdb.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                }

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The eight-argument EngagementResult stores AlternateName as AltName and
                        // the billing office description as BillingOfficeDescription.
                        this.Add(
                          new NameValuePair(
                            reader.GetGuid("EngagementId"),
                            new EngagementResult(
                              reader.GetGuid("EngagementId"),
                              reader.GetString("Name"),
                              reader.GetString("AlternateName"),
                              reader.GetString("UserdefinedEngagementId"),
                              reader.GetGuid("CustomerId"),
                              reader.GetString("customername"),
                              reader.GetGuid("Billingofficeid"),
                              reader.GetString("billingofficename")
                              )));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetEngagementByCustomerId criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();

            // Returns billable, non-deleted engagements of one customer sorted by name.
            // Description is stored in EngagementDescription.
            cmdText.Append("SELECT   EngagementId, ");
            cmdText.Append("         Name, ");
            cmdText.Append("         Description, ");
            cmdText.Append("         CustomerId, ");
            cmdText.Append("         BillingofficeId ");
            cmdText.Append("FROM     Engagement ");
            cmdText.Append("WHERE    Billable = CAST(1 AS BIT) ");
            cmdText.Append("         AND Deleted = CAST(0 AS BIT) ");
            cmdText.Append("         AND Customerid = @custId ");
            cmdText.Append("ORDER BY name");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@custId", DbType.Guid, criteria.CustomerId);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(
                          new NameValuePair(
                            reader.GetGuid("EngagementId"),
                            new EngagementResult(
                              reader.GetGuid("EngagementId"),
                              reader.GetString("Name"),
                              reader.GetString("Description"),
                              reader.GetGuid("CustomerId"),
                              reader.GetGuid("BillingofficeId")
                              )));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetEngagementByName criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();

            // Shares its joins and its top-level and RecordLock filters with the plain list, then
            // adds one equality test chosen by Type.
            cmdText.Append("SELECT   e.EngagementId, ");
            cmdText.Append("         e.Name, ");
            cmdText.Append("         e.AlternateName, ");
            cmdText.Append("         e.UserdefinedEngagementId, ");
            cmdText.Append("         e.CustomerId, ");
            cmdText.Append("         c.Name AS customername, ");
            cmdText.Append("         e.BillingofficeId, ");
            cmdText.Append("         bo.Description AS billingofficename ");
            cmdText.Append("FROM     Engagement e ");
            cmdText.Append("         INNER JOIN Customer c ");
            cmdText.Append("           ON c.Customerid = e.Customerid ");
            cmdText.Append("              AND c.Deleted = CAST(0 AS BIT) ");
            cmdText.Append("              AND e.Deleted = CAST(0 AS BIT) ");
            cmdText.Append("         INNER JOIN BillingOffice bo ");
            cmdText.Append("           ON bo.BillingofficeId = e.BillingofficeId ");
            cmdText.Append("              AND bo.Deleted = CAST(0 AS BIT) ");
            cmdText.Append("WHERE    e.MainengagementId = '{00000000-0000-0000-0000-000000000000}' ");
            cmdText.Append("         AND e.Engagementid NOT IN (SELECT RecordId ");
            cmdText.Append("                                    FROM   RecordLock ");
            cmdText.Append("                                    WHERE  RecordType = 'ENI') ");

            // The extra condition is appended after the RecordLock subquery closes, so it joins
            // the outer WHERE clause. ToLower makes "C" and "c" equivalent.
            if (criteria.Type.ToLower() == "c")
            {
                cmdText.Append("              AND c.Name = @Name ");
            }
            else if (criteria.Type.ToLower() == "e")
            {
                cmdText.Append("              AND e.Name = @Name ");
            }
            else
            {
                // Any Type other than "c" or "e", including "", compares Name with
                // UserDefinedEngagementId.
                cmdText.Append("              AND e.UserDefinedEngagementId = @Name ");
            }

            cmdText.Append("ORDER BY e.Name");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@Name", DbType.String, criteria.Name);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("EngagementId"), new EngagementResult(
                          reader.GetGuid("EngagementId"),
                          reader.GetString("Name"),
                          reader.GetString("AlternateName"),
                          reader.GetString("UserdefinedEngagementId"),
                          reader.GetGuid("CustomerId"),
                          reader.GetString("customername"),
                          reader.GetGuid("BillingOfficeId"),
                          reader.GetString("billingofficename"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected internal void DataPortal_Fetch(CriteriaGetEngagementForBillingRate criteria)
        {
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();

            // Returns the billing, cost and overtime settings of one non-deleted engagement.
            cmdText.Append("SELECT e.EngagementId, e.billingcurrency, e.billingtype, e.customerid, e.fedaudit, e.costcenterid, e.defaultbillingrole, ");
            cmdText.Append("       e.enableautoupdatecost, e.enableautoupdaterate, e.expenseminimum,  e.overtime, e.overtimepercentage, ");
            // ISNULL gives '' for a missing billing role or cost center, since both joins are
            // outer.
            cmdText.Append("       isnull(br.Description, '') DefaultBillingRoleName, isnull(cc.Name, '') CostCenterName ");
            cmdText.Append("FROM   engagement e WITH (NOLOCK) ");
            cmdText.Append("       LEFT OUTER JOIN BillingRole br WITH (NOLOCK) ");
            cmdText.Append("         ON e.DefaultBillingRole = br.BillingRoleId ");
            cmdText.Append("       LEFT OUTER JOIN CostCenters cc WITH (NOLOCK) ");
            // Cost centers are matched on the CostCenters.CostCenter column.
            cmdText.Append("         ON e.CostCenterId = cc.CostCenter ");
            cmdText.Append("WHERE  e.deleted = 0 ");
            cmdText.Append("       AND e.engagementid = @EngagementId ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The fourteen-argument EngagementResult has no name parameter, so Name
                        // stays null on these results. defaultbillingrole is stored as
                        // DefaultBillingRoleId.
                        this.Add(
                          new NameValuePair(reader.GetGuid("EngagementId"),
                            new EngagementResult(
                              reader.GetGuid("EngagementId"),
                              reader.GetString("billingcurrency"),
                              reader.GetString("billingtype"),
                              reader.GetGuid("customerid"),
                              reader.GetBoolean("fedaudit"),
                              reader.GetGuid("costcenterid"),
                              reader.GetGuid("defaultbillingrole"),
                              reader.GetBoolean("enableautoupdatecost"),
                              reader.GetBoolean("enableautoupdaterate"),
                              reader.GetDecimal("expenseminimum"),
                              reader.GetBoolean("OverTime"),
                              reader.GetDecimal("OverTimePercentage"),
                              reader.GetString("DefaultBillingRoleName"),
                              reader.GetString("CostCenterName")
                              )));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected internal void DataPortal_Fetch(CriteriaGetBudgetEngagement criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();

            // ISNULL maps a missing PreventRateChanges or CostRateToUse to 0, which the reader
            // then reads as false.
            cmdText.Append("SELECT EngagementId, BillingType, BillingCurrency, Engagement.BillingOfficeId as BillingOfficeId, ISNULL(d.PreventRateChanges, 0) as PreventRateChanges, ");
            cmdText.Append("ISNULL(bo.Description,'') as BOName, ExpenseBillingPercentage, ISNULL(CostRateToUse, 0) as CostRateToUse, AssociatedWorkgroup ");
            cmdText.Append("FROM Engagement WITH (NOLOCK) ");
            cmdText.Append("LEFT OUTER JOIN BillingOffice bo WITH (NOLOCK) on Engagement.BillingOfficeId = bo.BillingOfficeId AND bo.Deleted=0x0 ");
            // The invoice-defaults join goes through bo, so when the office row is missing or
            // deleted, PreventRateChanges also falls back to 0.
            cmdText.Append("LEFT OUTER JOIN BillingOfficeInvoiceDefaults d WITH (NOLOCK) on d.BillingOfficeId = bo.BillingOfficeId ");
            cmdText.Append("WHERE  Engagement.Deleted = 0x0 AND EngagementId = @EngagementId ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // AssociatedWorkgroup is stored as StaffingWg, and BOName as
                        // BillingOfficeDescription.
                        Add(
                            new NameValuePair(
                              reader.GetGuid("EngagementId"),
                              new EngagementResult(reader.GetGuid("EngagementId"), reader.GetString("BillingCurrency"), reader.GetString("BillingType"),
                                                   reader.GetGuid("BillingOfficeId"), reader.GetString("BOName"), reader.GetDecimal("ExpenseBillingPercentage"), reader.GetBoolean("CostRateToUse"), reader.GetBoolean("PreventRateChanges"),
                                                   reader.GetGuid("AssociatedWorkgroup"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetMaterialEngagement criteria)
        {
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();

            StringBuilder cmdText = new StringBuilder();

            // Name is composed with the alternate name and used for sorting, but the search below
            // tests FullName, so a match can rest on text that Name does not show.
            cmdText.Append("SELECT DISTINCT top (@MaxRecords) E.EngagementId, ");
            cmdText.Append("                CASE  ");
            cmdText.Append("                  WHEN Len(Ltrim(Isnull(E.AlternateName,''))) > 0 AND @NameSep <> '' ");
            cmdText.Append("                  THEN E.Name + @NameSep + Ltrim(E.AlternateName) ");
            cmdText.Append("                  ELSE E.Name ");
            cmdText.Append("                END AS Name, ");
            cmdText.Append("                BO.AllowNonEngProductOnMaterial, E.BillingCurrency, E.BillingOfficeID ");
            cmdText.Append("FROM Engagement E  WITH (NOLOCK) ");
            // The inner joins drop engagements with no invoice-defaults row for their billing
            // office, or with no non-deleted project. DISTINCT collapses the repeats that the
            // project join produces.
            cmdText.Append("INNER JOIN BillingOfficeInvoiceDefaults BO WITH (NOLOCK) ON E.BillingOfficeID = BO.BillingOfficeID ");
            cmdText.Append("INNER JOIN Project P WITH (NOLOCK) ON P.EngagementId = E.EngagementId AND P.Deleted = 0x0 ");
            cmdText.Append("WHERE E.CustomerId = @CustomerId AND E.Deleted = 0x0 ");
            cmdText.Append("AND dbo.F_AccessCheckBillingOffice(@ResourceId, E.BillingOfficeId, 0) = 0x1 ");
            // The ProjectAvailableTo arm also requires the resource to have the 'VPJ' feature,
            // while the manager and co-manager links count without it.
            cmdText.Append("AND EXISTS (SELECT MM.ProjectId ");
            cmdText.Append("            FROM   ManageMember MM  WITH (NOLOCK) ");
            cmdText.Append("            WHERE  MM.ProjectId = P.ProjectId ");
            cmdText.Append("            AND MM.ResourceId = @ResourceId ");
            cmdText.Append("            UNION  ");
            cmdText.Append("            SELECT CM.ProjectId ");
            cmdText.Append("            FROM   CoManageMember CM WITH (NOLOCK) ");
            cmdText.Append("            WHERE  CM.ProjectId = P.ProjectId ");
            cmdText.Append("            AND CM.ResourceId  = @ResourceId ");
            cmdText.Append("            UNION  ");
            cmdText.Append("            SELECT PA.ProjectId ");
            cmdText.Append("            FROM   ProjectAvailableTo PA WITH (NOLOCK) ");
            cmdText.Append("            WHERE  PA.ProjectId = P.ProjectId ");
            cmdText.Append("            AND PA.ResourceId = @ResourceId ");
            cmdText.Append("            AND dbo.F_FindResourceFeature(@ResourceId,'VPJ')=1 ) ");
            cmdText.Append("AND E.FullName LIKE '%' + @SearchString + '%' ESCAPE '|' ");
            cmdText.Append("ORDER BY Name ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                cpdb.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                cpdb.AddInParameter(dbCommand, "@NameSep", DbType.String, settingsInfo.AlternateNameSeparator);
                cpdb.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.SearchString);
                // Follows the same one-extra-row rule as the expense lookup: MaxRecords 20 binds
                // 21.
                cpdb.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(
                          new NameValuePair(reader.GetGuid("EngagementId"), new EngagementResult(
                            reader.GetGuid("EngagementId"),
                            reader.GetString("Name"),
                            reader.GetBoolean("AllowNonEngProductOnMaterial"),
                            reader.GetString("BillingCurrency"),
                            reader.GetGuid("BillingOfficeID"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetEngagementsForInvoice criteria)
        {
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();

            // Filtering is done inside the stored procedure; this code binds three inputs and maps
            // the Name and MainEngagementId columns.
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(cpdb, "daInvoicedEngagement_GetAvailableForInvoice"))
            {
                // The resource is the logged-in user. GlobalContext must hold a value under
                // "LoggedInUser" whose text parses as a GUID, otherwise new Guid throws.
                cpdb.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                cpdb.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                cpdb.AddInParameter(dbCommand, "@FilterHasValues", DbType.Boolean, criteria.FilterHasValues);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The three-argument EngagementResult keeps MainEngagementId as the
                        // procedure returns it.
                        this.Add(new NameValuePair(reader.GetGuid("EngagementId"), new EngagementResult(
                          reader.GetGuid("EngagementId"),
                          reader.GetString("Name"),
                          reader.GetGuid("MainEngagementId"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetEngagementForInvoiceByEngagementId criteria)
        {
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();

            cmdText.Append("SELECT EngagementId, ");
            cmdText.Append("       FullName, ");
            // A top-level engagement reports its own id as MainEngagementId: for id X with the
            // empty GUID stored, the column returns X. A sub-engagement returns its stored main
            // id.
            cmdText.Append("       CASE WHEN MainEngagementId = '00000000-0000-0000-0000-000000000000' ");
            cmdText.Append("       \t\tTHEN EngagementId ");
            cmdText.Append("        \tELSE MainEngagementId ");
            cmdText.Append("       END AS MainEngagementId ");
            cmdText.Append("FROM   Engagement WITH (NOLOCK) ");
            // The deleted flag is not tested, so a deleted engagement is still returned by id.
            cmdText.Append("WHERE  EngagementId = @EngagementId");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, cmdText.ToString()))
            {
                cpdb.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("EngagementId"), new EngagementResult(
                          reader.GetGuid("EngagementId"),
                          reader.GetString("FullName"),
                          reader.GetGuid("MainEngagementId"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetResourceRequestEngagementsByInputLetter criteria)
        {
            ServerSettingsInfo settingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase cpdb;
            cpdb = CPUtilities.CreateDatabase();

            // All filtering, naming and limiting happen inside FT_GetResourceRequestEngagements.
            // This code only binds the five arguments and maps the returned columns.
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(cpdb, "SELECT * FROM [dbo].[FT_GetResourceRequestEngagements](@ResourceId, @CustomerId, @Name, @NameSep, @MaxRecords)"))
            {
                cpdb.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                cpdb.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                // The criteria's SearchString is passed as the function's @Name argument.
                cpdb.AddInParameter(dbCommand, "@Name", DbType.String, criteria.SearchString);
                cpdb.AddInParameter(dbCommand, "@NameSep", DbType.String, settingsInfo.AlternateNameSeparator);
                // short + 1 is computed as int, so MaxRecords 32767 binds 32768.
                cpdb.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);

                using (CPSafeDataReader reader = new CPSafeDataReader(cpdb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The nine-argument EngagementResult stores AssociatedWorkgroup and
                        // WorkgroupName as StaffingWg and StaffingWorkgroupName.
                        Add(new NameValuePair(reader.GetGuid("EngagementId"), new EngagementResult(
                          reader.GetGuid("EngagementId"),
                          reader.GetString("Name"),
                          reader.GetGuid("CustomerId"),
                          reader.GetString("CustomerName"),
                          reader.GetGuid("BillingOfficeId"),
                          reader.GetString("BillingOfficeDescription"),
                          reader.GetGuid("AssociatedWorkgroup"),
                          reader.GetString("WorkgroupName"),
                          reader.GetString("ResourceRequestLevel"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        #region Objects

        /// <summary>
        /// Value stored against each key. Each constructor fills the fields that one fetch returns,
        /// and the rest keep the C# defaults: null strings, Guid.Empty, false and 0. The setters
        /// are public, so an item's fields stay writable even after the list itself is locked.
        /// </summary>
        [Serializable]
        public class EngagementResult
        {
            public Guid EngagementId { get; set; }
            /// <summary>
            /// Holds a composed name, a plain Name or FullName, depending on the fetch. The
            /// resource list, for example, shows "Name / AltName", while the expense list shows
            /// FullName.
            /// </summary>
            public string Name { get; set; }
            /// <summary>
            /// Set by the expense and billing-rate fetches only.
            /// </summary>
            public bool FedAudit { get; set; }
            public Guid BillingOfficeId { get; set; }
            public string BillingOfficeDescription { get; set; }
            /// <summary>
            /// '1' or '2' from the resource and contact lists, '0' or '1' from the client-portal
            /// list, and always '1' from the single-engagement and project lists.
            /// </summary>
            public string EngagementType { get; set; }
            /// <summary>
            /// Filled from Engagement.HelpdeskId.
            /// </summary>
            public Guid DefaultHelpdeskId { get; set; }
            public bool AllowHDOverride { get; set; }
            public string AltName { get; set; }
            public string UserDefinedCustomerId { get; set; }
            public string BillingCurrency { get; set; }
            public bool Billable { get; set; }
            public bool AllowProjectOveride { get; set; }
            public bool EnableProjectTimeApproval { get; set; }
            public bool AllowPrjMgrBillCont { get; set; }
            /// <summary>
            /// Id of the customer the work is performed for. That customer's names go to
            /// WorkPerformedForCustName and WorkPerformedForCustAltName.
            /// </summary>
            public Guid WorkPerformedFor { get; set; }
            public bool ForceProjectStatus { get; set; }
            public string WorkPerformedForCustName { get; set; }
            public string WorkPerformedForCustAltName { get; set; }
            /// <summary>
            /// The engagement's own customer id, in every constructor that takes a customer.
            /// </summary>
            public Guid CustId { get; set; }
            public string CustName { get; set; }
            public string CustAltName { get; set; }
            public Guid WorkLocationGroupId { get; set; }
            public string WorkLocationGroupName { get; set; }
            public Guid WorkLocationId { get; set; }
            public string WorkLocationName { get; set; }
            public Guid WorkCodeCategoryId { get; set; }
            public string WorkCodeCategoryName { get; set; }
            public Guid WorkcodeId { get; set; }
            public string WorkCodeName { get; set; }
            /// <summary>
            /// The combined flag from restricttaskassignments. BORestrictTaskAssignments holds the
            /// billing office's flag alone.
            /// </summary>
            public bool Restrict { get; set; }
            public string EngagementStatus { get; set; }
            public bool AllLocations { get; set; }
            public bool AllWorkCodes { get; set; }
            public string BillingType { get; set; }
            public Guid CostCenterId { get; set; }
            public bool OverTime { get; set; }
            public decimal OverTimePercentage { get; set; }
            public string UserDefinedEngagementId { get; set; }
            public string EngagementDescription { get; set; }
            public decimal ExpenseMinimum { get; set; }
            public bool EnableAutoUpdateCost { get; set; }
            public bool EnableAutoUpdateRate { get; set; }
            public string DefaultBillingRoleName { get; set; }
            public string CostCenterName { get; set; }
            /// <summary>
            /// Set from Engagement.DefaultBillingRole by the billing-rate fetch.
            /// </summary>
            public Guid DefaultBillingRoleId { get; set; }
            public decimal ExpenseBillingPercentage { get; set; }
            /// <summary>
            /// Read as a boolean from CostRateToUse, with NULL mapped to 0 by the query.
            /// </summary>
            public bool CostRateToUse { get; set; }
            public bool AllowNonEngProductOnMaterial { get; set; }
            /// <summary>
            /// Set from AssociatedWorkgroup by the budget and resource-request fetches.
            /// </summary>
            public Guid StaffingWg { get; set; }
            public string StaffingWorkgroupName { get; set; }
            public bool PreventRateChanges { get; set; }
            /// <summary>
            /// Set by the two invoice fetches. The by-id fetch substitutes the engagement's own id
            /// for a top-level engagement.
            /// </summary>
            public Guid MainEngagementId { get; set; }
            public string ResourceRequestLevel { get; set; }
            public bool BORestrictTaskAssignments { get; set; }

            #region constructors

            /// <summary>
            /// Used by the material fetch. The last parameter shares the property name, which is
            /// why this.BillingOfficeId is needed.
            /// </summary>
            public EngagementResult(Guid engagementId, string name, bool allowNonEngProductOnMaterial,
              string billingCurrency, Guid BillingOfficeId)
            {
                EngagementId = engagementId;
                Name = name;
                AllowNonEngProductOnMaterial = allowNonEngProductOnMaterial;
                BillingCurrency = billingCurrency;
                this.BillingOfficeId = BillingOfficeId;
            }

            /// <summary>
            /// Used by the expense fetch, where name receives FullName. The FedAudit parameter
            /// shadows the property, hence the this. prefix.
            /// </summary>
            public EngagementResult(Guid engagementId, string name, bool FedAudit, Guid BillingOfficeId)
            {
                EngagementId = engagementId;
                Name = name;
                this.FedAudit = FedAudit;
                this.BillingOfficeId = BillingOfficeId;
            }

            /// <summary>
            /// Used by the resource, contact, project and client-portal lists.
            /// </summary>
            public EngagementResult(Guid engagementId, string name, string engagementType, Guid defaultHelpdeskId,
              bool allowHDOverride)
            {
                EngagementId = engagementId;
                Name = name;
                EngagementType = engagementType;
                DefaultHelpdeskId = defaultHelpdeskId;
                AllowHDOverride = allowHDOverride;
            }

            /// <summary>
            /// Used by the single-engagement fetch; customerId is stored in CustId.
            /// </summary>
            public EngagementResult(Guid engagementId, string name, string engagementType, Guid defaultHelpdeskId,
              bool allowHDOverride, Guid customerId, Guid billingOfficeId,
              string billingOfficeDescription, string billingType, string billingCurrency, Guid costCenterId,
              bool overTime, decimal overTimePercentage)
            {
                EngagementId = engagementId;
                Name = name;
                EngagementType = engagementType;
                DefaultHelpdeskId = defaultHelpdeskId;
                AllowHDOverride = allowHDOverride;
                CustId = customerId;
                BillingOfficeId = billingOfficeId;
                BillingOfficeDescription = billingOfficeDescription;
                BillingType = billingType;
                BillingCurrency = billingCurrency;
                CostCenterId = costCenterId;
                OverTime = overTime;
                OverTimePercentage = overTimePercentage;
            }

            /// <summary>
            /// Used by the customer/engagement fetch in both its single and list forms.
            /// </summary>
            public EngagementResult(Guid engagementId, string name, string altName, string userDefinedCustomerId,
                  string billingCurrency, bool billable, bool allowProjectOveride, bool enableProjectTimeApproval,
                  bool allowPrjMgrBillCont, Guid workPerformedFor, bool forceProjectStatus,
                  string workPerformedForCustName,
                  string workPerformedForCustAltName, Guid custId, string custName, string custAltName,
                  Guid workLocationGroupId,
                  string workLocationGroupName, Guid workLocationId, string workLocationName,
                  Guid workCodeCategoryId, string workCodeCategoryName, Guid workcodeId, string workCodeName,
                  bool restrict, string engagementStatus, bool allLocations, bool allWorkCodes,
                  bool boRestrictTaskAssignments)
            {
                EngagementId = engagementId;
                Name = name;
                AltName = altName;
                UserDefinedCustomerId = userDefinedCustomerId;
                BillingCurrency = billingCurrency;
                Billable = billable;
                AllowProjectOveride = allowProjectOveride;
                EnableProjectTimeApproval = enableProjectTimeApproval;
                AllowPrjMgrBillCont = allowPrjMgrBillCont;
                WorkPerformedFor = workPerformedFor;
                ForceProjectStatus = forceProjectStatus;
                WorkPerformedForCustName = workPerformedForCustName;
                WorkPerformedForCustAltName = workPerformedForCustAltName;
                CustId = custId;
                CustName = custName;
                CustAltName = custAltName;
                WorkLocationGroupId = workLocationGroupId;
                WorkLocationGroupName = workLocationGroupName;
                WorkLocationId = workLocationId;
                WorkLocationName = workLocationName;
                WorkCodeCategoryId = workCodeCategoryId;
                WorkCodeCategoryName = workCodeCategoryName;
                WorkcodeId = workcodeId;
                WorkCodeName = workCodeName;
                Restrict = restrict;
                EngagementStatus = engagementStatus;
                AllLocations = allLocations;
                AllWorkCodes = allWorkCodes;
                BORestrictTaskAssignments = boRestrictTaskAssignments;
            }

            /// <summary>
            /// Used by the plain list and name lookups. alternatename goes to AltName, and
            /// billingofficename to BillingOfficeDescription.
            /// </summary>
            public EngagementResult(Guid engagementId, string name, string alternatename, string userdefinedengagementid,
              Guid customerId, string customername, Guid billingOfficeId, string billingofficename)
            {
                EngagementId = engagementId;
                Name = name;
                AltName = alternatename;
                UserDefinedEngagementId = userdefinedengagementid;
                CustId = customerId;
                CustName = customername;
                BillingOfficeId = billingOfficeId;
                BillingOfficeDescription = billingofficename;
            }

            /// <summary>
            /// Used by the billable-by-customer fetch; Description goes to EngagementDescription.
            /// </summary>
            public EngagementResult(Guid engagementId, string name, string Description, Guid customerId,
              Guid billingOfficeId)
            {
                EngagementId = engagementId;
                Name = name;
                EngagementDescription = Description;
                CustId = customerId;
                BillingOfficeId = billingOfficeId;
            }

            /// <summary>
            /// Used by the billing-rate fetch. It sets no Name, and defaultBillingRole goes to
            /// DefaultBillingRoleId.
            /// </summary>
            public EngagementResult(Guid engagementId, string billingCurrency, string billingType, Guid customerId,
              bool fedAudit, Guid costCenterId,
              Guid defaultBillingRole, bool enableAutoUpdateCost, bool enableAutoUpdateRate, decimal expenseMinimum,
              bool overTime, decimal overTimePercentage, string defaultbillingrolename, string costcentername)
            {
                EngagementId = engagementId;
                BillingCurrency = billingCurrency;
                BillingType = billingType;
                CustId = customerId;
                FedAudit = fedAudit;
                CostCenterId = costCenterId;
                DefaultBillingRoleId = defaultBillingRole;
                EnableAutoUpdateCost = enableAutoUpdateCost;
                EnableAutoUpdateRate = enableAutoUpdateRate;
                ExpenseMinimum = expenseMinimum;
                OverTime = overTime;
                OverTimePercentage = overTimePercentage;
                DefaultBillingRoleName = defaultbillingrolename;
                CostCenterName = costcentername;
            }

            /// <summary>
            /// Used by the budget fetch. associatedworkgroup goes to StaffingWg, and
            /// billingofficename to BillingOfficeDescription.
            /// </summary>
            public EngagementResult(Guid engagementId, string billingCurrency, string billingType,
              Guid billingofficeId, string billingofficename,
              decimal expenseBillingPercentage, bool costRateToUse, bool preventRateChanges, Guid associatedworkgroup)
            {
                EngagementId = engagementId;
                BillingCurrency = billingCurrency;
                BillingType = billingType;
                BillingOfficeId = billingofficeId;
                BillingOfficeDescription = billingofficename;
                ExpenseBillingPercentage = expenseBillingPercentage;
                CostRateToUse = costRateToUse;
                PreventRateChanges = preventRateChanges;
                StaffingWg = associatedworkgroup;
            }

            /// <summary>
            /// Used by both invoice fetches.
            /// </summary>
            public EngagementResult(Guid engagementId, string name, Guid mainEngagementId)
            {
                EngagementId = engagementId;
                Name = name;
                MainEngagementId = mainEngagementId;
            }

            /// <summary>
            /// Used by the resource-request fetch. workgroupId and workgroupName go to the Staffing
            /// fields.
            /// </summary>
            public EngagementResult(Guid engagementId, string name, Guid customerId, string customerName, Guid billingOfficeId, string billingOfficeName, Guid workgroupId, string workgroupName, string resourceRequestLevel)
            {
                EngagementId = engagementId;
                Name = name;
                CustId = customerId;
                CustName = customerName;
                ResourceRequestLevel = resourceRequestLevel;
                BillingOfficeId = billingOfficeId;
                BillingOfficeDescription = billingOfficeName;
                StaffingWg = workgroupId;
                StaffingWorkgroupName = workgroupName;
            }

            #endregion
        }

        #endregion
        #endregion
    }
}
