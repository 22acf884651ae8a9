/*
 * Loads read-only lists of contact id and display-name pairs from SQL Server, each list built by
 * one of several queries keyed by customer, project, contact, engagement, resource or request
 * template. Each public static factory wraps its arguments in a dedicated criteria object and
 * passes it to DataPortal.Fetch, which runs the DataPortal_Fetch overload whose parameter type
 * matches that criteria type. Every fetch unlocks the list and turns off change events, binds the
 * criteria values as command parameters, adds one NameValuePair per reader row, then locks the
 * list and turns events back on. The search-style queries return up to MaxRecords + 1 rows and
 * apply the caller's LIKE pattern with '|' as the escape character.
 */
using System;
using System.Data;
using System.Data.Common;
using Csla;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Text;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    ///  A list of contacts.
    /// </summary>
    [Serializable]
    public class ContactNameValueList : CPNameValueListBase<Guid, string>
    {



        #region Criteria Classes

        /// <summary>
        /// Carries the customer id for the plain per-customer contact query; its managed property
        /// is serialized with the criteria when DataPortal.Fetch sends it to the data-access side.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetContactsByCustomerId : CPCriteriaBase<CriteriaGetContactsByCustomerId>
        {
            internal CriteriaGetContactsByCustomerId()
            {
            }

            internal CriteriaGetContactsByCustomerId(Guid customerId)
            {
                CustomerId = customerId;
            }
            /// <summary>
            /// Registering the property with CSLA makes ReadProperty and LoadProperty store the
            /// value in the object's managed field data rather than in a private field.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }
        }

        /// <summary>
        /// Carries customer id, a LIKE pattern and a row limit; the matching fetch returns at most
        /// MaxRecords + 1 rows, so MaxRecords 10 yields up to 11.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetContactsByCustomerIdAndInputLetter : CPCriteriaBase<CriteriaGetContactsByCustomerIdAndInputLetter>
        {
            internal CriteriaGetContactsByCustomerIdAndInputLetter()
            {
            }

            internal CriteriaGetContactsByCustomerIdAndInputLetter(Guid customerId, string searchString, int maxRecords)
            {
                CustomerId = customerId;
                SearchString = searchString;
                MaxRecords = maxRecords;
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

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
        }

        /// <summary>
        /// Carries a customer and a resource for the visibility-filtered campaign query, in which
        /// the resource id is checked against the contact's creator and the ContactAvailableTo
        /// table.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCampaignContactsByCustomerId : CPCriteriaBase<CriteriaGetCampaignContactsByCustomerId>
        {
            internal CriteriaGetCampaignContactsByCustomerId()
            {
            }

            internal CriteriaGetCampaignContactsByCustomerId(Guid customerId, Guid resourceId)
            {
                CustomerId = customerId;
                ResourceId = resourceId;
            }
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
        }

        /// <summary>
        /// Carries a single contact id; the matching fetch yields an empty list when no undeleted
        /// contact has that id.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetContactByContactId : CPCriteriaBase<CriteriaGetContactByContactId>
        {
            internal CriteriaGetContactByContactId()
            {
            }

            internal CriteriaGetContactByContactId(Guid contactId)
            {
                ContactId = contactId;
            }
            public static readonly PropertyInfo<Guid> ContactIdProperty = RegisterProperty<Guid>(c => c.ContactId);
            internal Guid ContactId
            {
                get { return ReadProperty(ContactIdProperty); }
                set { LoadProperty(ContactIdProperty, value); }
            }
        }

        /// <summary>
        /// Carries a customer id and an optional search pattern; an empty pattern drops the name
        /// filter, and the pattern must not be null because the fetch reads its Length.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetClientPortalByCustomerId : CPCriteriaBase<CriteriaGetClientPortalByCustomerId>
        {
            internal CriteriaGetClientPortalByCustomerId()
            {
            }

            internal CriteriaGetClientPortalByCustomerId(Guid customerId, string searchstring)
            {
                CustomerId = customerId;
                SearchString = searchstring;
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
        }

        /// <summary>
        /// Carries the project id; the fetch resolves the project's customer and lists that
        /// customer's contacts.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetContactsByProjectId : CPCriteriaBase<CriteriaGetContactsByProjectId>
        {
            internal CriteriaGetContactsByProjectId()
            {
            }

            internal CriteriaGetContactsByProjectId(Guid projectId)
            {
                ProjectId = projectId;
            }
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }
        }

        /// <summary>
        /// Carries the resource and customer ids passed, in that order, to the MTS_PopulateContacts
        /// stored procedure.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetOpportunityContacts : CPCriteriaBase<CriteriaGetOpportunityContacts>
        {
            internal CriteriaGetOpportunityContacts()
            {
            }

            internal CriteriaGetOpportunityContacts(Guid resourceId, Guid customerId)
            {
                ResourceId = resourceId;
                CustomerId = customerId;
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
        }

        /// <summary>
        /// Carries resource, customer, LIKE pattern and row limit for the visibility-filtered
        /// search, where visibility is decided contact by contact through ContactAvailableTo.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetAvailableContactsByInputLetter : CPCriteriaBase<CriteriaGetAvailableContactsByInputLetter>
        {
            internal CriteriaGetAvailableContactsByInputLetter()
            {
            }

            internal CriteriaGetAvailableContactsByInputLetter(Guid resourceId, Guid customerId, string searchString, int maxRecords)
            {
                ResourceId = resourceId;
                CustomerId = customerId;
                SearchString = searchString;
                MaxRecords = maxRecords;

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

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
        }

        /// <summary>
        /// Same four values as the available-contacts criteria, but the matching fetch only returns
        /// contacts with a non-blank Email1 and shows the address in the name.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetInvoiceEmailContactsByInputLetter : CPCriteriaBase<CriteriaGetInvoiceEmailContactsByInputLetter>
        {
            internal CriteriaGetInvoiceEmailContactsByInputLetter()
            {
            }

            internal CriteriaGetInvoiceEmailContactsByInputLetter(Guid resourceId, Guid customerId, string searchString, int maxRecords)
            {
                ResourceId = resourceId;
                CustomerId = customerId;
                SearchString = searchString;
                MaxRecords = maxRecords;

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

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
        }

        /// <summary>
        /// Carries an engagement id; it has no parameterless constructor, so it can only be built
        /// with an engagement already set.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagementMainContact : CPCriteriaBase<CriteriaGetEngagementMainContact>
        {
            internal CriteriaGetEngagementMainContact(Guid engagementId)
            {
                EngagementId = engagementId;
            }
            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Returns every undeleted contact of the customer, sorted by name; an unknown customer
        /// gives an empty list.
        /// </summary>
        public static ContactNameValueList GetContactsByCustomerId(Guid customerId)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetContactsByCustomerId(customerId));
        }

        /// <summary>
        /// searchString is used verbatim as a LIKE pattern, so callers add their own wildcards:
        /// "Sm%" matches names starting with Sm, while "Sm" alone matches only the exact name; a
        /// literal % or _ is written as "|%" or "|_".
        /// </summary>
        public static ContactNameValueList GetContactsByCustomerIdAndInputLetter(Guid customerId, string searchString, int maxRecords)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetContactsByCustomerIdAndInputLetter(customerId, searchString, maxRecords));
        }

        /// <summary>
        /// Argument order here is customer then resource, and both reach the criteria in that
        /// order.
        /// </summary>
        public static ContactNameValueList GetCampaignContactsByCustomerId(Guid customerId, Guid resourceId)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetCampaignContactsByCustomerId(customerId, resourceId));
        }

        /// <summary>
        /// Wraps a single contact in the list type so it can be bound like the other lists; the
        /// result has zero rows when the contact is missing or deleted.
        /// </summary>
        public static ContactNameValueList GetContactByContactId(Guid contactId)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetContactByContactId(contactId));
        }

        /// <summary>
        /// The Guid argument is passed on as the project id, whatever its parameter name suggests.
        /// </summary>
        public static ContactNameValueList GetContactsByProjectId(Guid customerId)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetContactsByProjectId(customerId));
        }

        /// <summary>
        /// Lists contacts holding active guest access for the customer; pass an empty string, not
        /// null, to skip the name filter.
        /// </summary>
        public static ContactNameValueList GetClientPortalByCustomerId(Guid customerId, string searchString)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetClientPortalByCustomerId(customerId, searchString));
        }

        /// <summary>
        /// Uses the generic CSLA SingleCriteria keyed by ContactNameValueList and Guid, so the
        /// request template id reaches the SingleCriteria overload of DataPortal_Fetch; the
        /// resulting pairs carry assignment ids with empty names.
        /// </summary>
        public static ContactNameValueList GetRequestTemplateContactSelected(Guid requestTemplateId)
        {
            return DataPortal.Fetch<ContactNameValueList>(new SingleCriteria<ContactNameValueList,Guid>(requestTemplateId));
        }

        /// <summary>
        /// Argument order here is resource then customer, matching the criteria constructor and the
        /// stored-procedure parameters.
        /// </summary>
        public static ContactNameValueList GetOpportunityContacts(Guid resourceId, Guid customerId)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetOpportunityContacts(resourceId, customerId));
        }

        /// <summary>
        /// Returns up to maxRecords + 1 matching contacts the resource may see; for maxRecords 0
        /// the query still returns one row when any contact matches.
        /// </summary>
        public static ContactNameValueList GetAvailableContactsByInputLetter(Guid resourceId, Guid customerId, string searchString, int maxRecords)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetAvailableContactsByInputLetter(resourceId, customerId, searchString, maxRecords));
        }

        /// <summary>
        /// The names in the result are formatted as "Name (Email1)", so callers needing the bare
        /// name cannot use these values directly.
        /// </summary>
        public static ContactNameValueList GetInvoiceEmailContactsByInputLetter(Guid resourceId, Guid customerId, string searchString, int maxRecords)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetInvoiceEmailContactsByInputLetter(resourceId, customerId, searchString, maxRecords));
        }

        /// <summary>
        /// Lists the contact referenced by the engagement's MainContact column, or nothing if there
        /// is none.
        /// </summary>
        public static ContactNameValueList GetEngagementMainContact(Guid engagementId)
        {
            return DataPortal.Fetch<ContactNameValueList>(new CriteriaGetEngagementMainContact(engagementId));
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Reads ContactID and Name for the customer's undeleted contacts; NOLOCK reads can include
        /// uncommitted rows, and ORDER BY Name sets the list order because Add appends rows in
        /// reader order.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetContactsByCustomerId criteria)
        {
            //now fetch and return the list
            RaiseListChangedEvents = false;
            // The list is normally read-only and Add is refused while IsReadOnly is true, so it is
            // unlocked here and relocked after the last row; suppressing events avoids a
            // ListChanged notification per added row.
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();

            sbCommand.Append("SELECT CO.ContactID, CO.Name ");
            sbCommand.Append("FROM Contact CO  WITH (NOLOCK) WHERE CO.Deleted = 0 AND CO.CustomerId = @customerId ");
            sbCommand.Append("ORDER BY Name");



            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {

                // The value is bound as a typed Guid parameter, so the customer id never becomes
                // part of the SQL text.
                dbSql.AddInParameter(cmd, "@customerId", DbType.Guid, criteria.CustomerId);

                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ContactId"), dr.GetString("Name")));
                    }
                }
            }

            // Relocking must come after the reader loop; moving it earlier would make each later
            // Add fail.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Wraps the filtered contacts in a derived table so TOP and ORDER BY apply to the filtered
        /// set, returning the first MaxRecords + 1 names in alphabetical order.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetContactsByCustomerIdAndInputLetter criteria)
        {
            //now fetch and return the list
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();

            sbCommand.Append("SELECT TOP ( @MaxRecords + 1 ) * ");
            sbCommand.Append("FROM    ( SELECT CO.ContactID, CO.Name ");
            sbCommand.Append("          FROM Contact CO  WITH (NOLOCK) WHERE CO.Deleted = 0 AND CO.CustomerId = @customerId ");
            // ESCAPE '|' makes '|' the escape character, so the caller's pattern controls every
            // wildcard and the code adds none of its own.
            sbCommand.Append("               AND CO.Name LIKE @SearchString ESCAPE '|' ");
            sbCommand.Append("        ) T ");
            sbCommand.Append("ORDER BY Name");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {
                // The parameter is added as @CustomerId while the SQL text says @customerId; the
                // two resolve to the same parameter only because SQL Server matches names without
                // regard to case under the usual collation.
                dbSql.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
                // TOP (@MaxRecords + 1) is computed on the server, e.g. MaxRecords 25 asks for at
                // most 26 rows.
                dbSql.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                dbSql.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ContactId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// A contact is returned when it belongs to the customer, is not deleted, and was created
        /// by the resource, is marked available to all, or the resource has a ContactAvailableTo
        /// row for the same customer.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCampaignContactsByCustomerId criteria)
        {
            //now fetch and return the list
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();

            // isnull turns a null name into an empty string, so every pair gets a non-null text.
            sbCommand.Append("SELECT c.ContactId, isnull(c.Name,'') as Name ");
            sbCommand.Append("FROM Contact c WITH (NOLOCK) WHERE (c.CreatedBy = @resourceId OR c.AvailableToAll = 0x1 OR ");
            // This EXISTS compares only resource and customer, not the contact, so one
            // ContactAvailableTo row for the customer admits all of that customer's contacts; the
            // available-contacts fetch below matches contact by contact instead.
            sbCommand.Append("(EXISTS(SELECT CA.ContactId FROM ContactAvailableTo CA WITH (NOLOCK) WHERE CA.ResourceId = @resourceId AND CA.CustomerId = C.CustomerId))) ");
            sbCommand.Append("AND c.CustomerId=@customerId AND c.Deleted = 0x0 ORDER BY Name");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {
                // The same resource id parameter serves both the CreatedBy test and the EXISTS
                // subquery.
                dbSql.AddInParameter(cmd, "@resourceId", DbType.Guid, criteria.ResourceId);
                dbSql.AddInParameter(cmd, "@customerId", DbType.Guid, criteria.CustomerId);

                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ContactId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Adds a row for every undeleted contact with the id; there is no ORDER BY, since the
        /// query is aimed at a single contact.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetContactByContactId criteria)
        {
            //now fetch and return the bo
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();

            sbCommand.Append("SELECT CO.ContactId, CO.Name ");
            sbCommand.Append("FROM Contact CO  WITH (NOLOCK) WHERE CO.Deleted = 0 AND CO.ContactId = @contactId ");



            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {
                dbSql.AddInParameter(cmd, "@contactId", DbType.Guid, criteria.ContactId);

                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ContactId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Joins Project to Customer to Contact, so the list holds all undeleted contacts of the
        /// project's customer; an unknown project or a project without a customer match yields no
        /// rows.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetContactsByProjectId criteria)
        {
            //now fetch the list
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();

            // DISTINCT collapses rows repeated by the joins, leaving one pair per distinct
            // ContactId and Name.
            sbCommand.Append("SELECT DISTINCT CO.ContactId, CO.Name ");
            sbCommand.Append("FROM Project P  WITH (NOLOCK) ");
            sbCommand.Append("INNER JOIN Customer C WITH (NOLOCK) ON P.CustomerId = C.CustomerId ");
            sbCommand.Append("INNER JOIN Contact CO WITH (NOLOCK) On C.CustomerId = CO.CustomerId AND CO.Deleted = 0 ");

            sbCommand.Append("WHERE P.ProjectId = @projectId ORDER BY Name");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {

                dbSql.AddInParameter(cmd, "@projectId", DbType.Guid, criteria.ProjectId);

                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ContactId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Returns contacts of the customer that have a GuestAccess row with Status 'A', an expiry
        /// date not before today, and recent use; DISTINCT keeps one row per contact when several
        /// access rows qualify.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetClientPortalByCustomerId criteria)
        {
            //now fetch the list
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();

            sbCommand.Append("SELECT DISTINCT con.contactid, con.Name ");
            sbCommand.Append("FROM Customer cu WITH (NOLOCK)  ");
            sbCommand.Append("	inner join GuestAccess gu WITH (NOLOCK) on cu.customerid = gu.customerid  ");
            sbCommand.Append("	inner join contact con WITH (NOLOCK) on con.contactid = gu.contactid ");
            sbCommand.Append("WHERE cu.customerid = @customerId ");
            sbCommand.Append("AND gu.Status = 'A'  ");
            // DateDiff(Day, ExpiryDate, getdate()) <= 0 keeps access that expires today or later;
            // access that expired yesterday gives 1 and is dropped.
            sbCommand.Append("AND (DateDiff(Day,gu.ExpiryDate ,getdate())<=0  ");
            // Days since LastAccess, or since ActivationDate when LastAccess is null, must not
            // exceed InactiveDays: with InactiveDays 30, a last access 30 days ago passes and 31
            // days ago fails; the subquery must yield one row, since a null result fails every
            // comparison.
            sbCommand.Append("AND DateDiff(Day, ISNULL(gu.LastAccess, gu.ActivationDate), getdate() ) <=  (select InactiveDays from guestAccessSettings  WITH (NOLOCK)))  ");
            // The LIKE clause and its parameter are added under the same test, so the SQL never
            // refers to @SearchString unless the parameter is also bound.
            if (criteria.SearchString.Length > 0)
            {
                sbCommand.Append("AND con.Name LIKE @SearchString ESCAPE '|' ");
            }
            sbCommand.Append("ORDER BY con.Name ");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {

                dbSql.AddInParameter(cmd, "@customerId", DbType.Guid, criteria.CustomerId);
                if (criteria.SearchString.Length > 0)
                {
                    dbSql.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                }
                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("contactid"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Reads assignment ids of type 'CON' for a request template and stores each with an empty
        /// name, so callers can use only the keys; rows come back without ORDER BY.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<ContactNameValueList, Guid> criteria)
        {
            //now fetch and return the list
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();

            sbCommand.Append("SELECT  AssignmentId ");
            sbCommand.Append("FROM    RequestTemplateAssignments WITH (NOLOCK) ");
            sbCommand.Append("WHERE   RequestTemplateId = @RequestTemplateId ");
            sbCommand.Append("        AND AssignmentType = 'CON'");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {

                dbSql.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, criteria.Value);

                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("AssignmentId"), string.Empty));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Filtering and order of rows come from the MTS_PopulateContacts stored procedure, whose
        /// result set must include ContactId and Name columns for the reader calls below.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetOpportunityContacts criteria)
        {
            //now fetch and return the list
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(dbSql, "MTS_PopulateContacts"))
            {

                dbSql.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                dbSql.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);

                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ContactId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Unlike the campaign query, the EXISTS here ties the ContactAvailableTo row to this
        /// contact, so a contact is visible only when it is available to all, created by the
        /// resource, or explicitly shared with the resource.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetAvailableContactsByInputLetter criteria)
        {
            //now fetch and return the list
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder();

            // TOP and ORDER BY sit in the same SELECT, so the server sorts the matches by name
            // before taking the first MaxRecords + 1 of them.
            sbCommand.Append("SELECT TOP ( @MaxRecords + 1 ) C.ContactId, C.Name ");
            sbCommand.Append("          FROM Contact C WITH (NOLOCK) ");
            sbCommand.Append("          WHERE C.Deleted = 0 AND C.CustomerId = @CustomerId ");
            sbCommand.Append("               AND C.Name LIKE @SearchString ESCAPE '|' ");

            sbCommand.Append("               AND (C.AvailableToAll = 1 ");
            sbCommand.Append("                    OR C.CreatedBy = @ResourceId ");
            sbCommand.Append("                    OR Exists(SELECT CA.ContactId FROM ContactAvailableTo CA WITH (NOLOCK) ");
            sbCommand.Append("                              WHERE CA.Contactid = C.ContactId AND ResourceId = @ResourceId) ) ");

            sbCommand.Append("ORDER BY C.Name ");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {
                dbSql.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                dbSql.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
                dbSql.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                dbSql.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ContactId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Builds a display text of name and e-mail for contacts with a usable Email1 whose
        /// customer is also not deleted, limited to MaxRecords + 1 rows.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetInvoiceEmailContactsByInputLetter criteria)
        {
            //now fetch and return the list
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder(512);

            // Email1 is filtered to non-null below, so the concatenation cannot become null: Name
            // "Lee" with Email1 "L1" gives "Lee (L1)", and a null name gives " (L1)".
            sbCommand.Append("SELECT TOP ( @MaxRecords + 1 ) co.ContactId, ISNULL(co.Name,'') + ' (' + co.Email1 + ')' AS Name ");
            sbCommand.Append("FROM Contact co WITH (NOLOCK) INNER JOIN Customer cu WITH (NOLOCK) ON co.CustomerId=cu.CustomerId AND cu.Deleted=0x0 ");
            sbCommand.Append("WHERE co.Deleted=0x0 AND cu.CustomerId=@CustomerId ");
            // LTRIM inside LEN excludes addresses made only of spaces, since LEN of the trimmed
            // value is then 0.
            sbCommand.Append("      AND co.Email1 IS NOT NULL AND LEN(LTRIM(co.Email1)) > 0 ");

            sbCommand.Append("      AND co.Name LIKE @SearchString ESCAPE '|' ");

            sbCommand.Append(
                "      AND ( " +
                "             EXISTS(SELECT TOP 1 1 FROM ContactAvailableTo coa WITH (NOLOCK) WHERE coa.ContactId=co.ContactId AND coa.ResourceId=@ResourceId) " +
                "             OR " +
                "             co.CreatedBy=@CreatedBy " +
                "             OR " +
                "             co.AvailableToAll=0x1" +
                "          ) ");

            // ORDER BY Name resolves to the composed alias in the select list, so rows sort by the
            // "Name (Email1)" text.
            sbCommand.Append("ORDER BY Name ");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {
                dbSql.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                dbSql.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
                dbSql.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // @ResourceId and @CreatedBy receive the same resource id, one for the sharing
                // table and one for the creator test.
                dbSql.AddInParameter(cmd, "@CreatedBy", DbType.Guid, criteria.ResourceId);
                dbSql.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (var dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ContactId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Joins Contact to Engagement on MainContact, so the list holds the engagement's main
        /// contact and is empty when the engagement is unknown or has no matching contact.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetEngagementMainContact criteria)
        {
            //now fetch and return the list
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase dbSql = CPUtilities.CreateDatabase();
            StringBuilder sbCommand = new StringBuilder(512);

            sbCommand.Append("SELECT C.ContactID, C.Name ");
            sbCommand.Append("FROM Contact C WITH (NOLOCK) ");
            sbCommand.Append("INNER JOIN Engagement E WITH (NOLOCK) ON C.ContactID = E.MainContact ");
            sbCommand.Append("WHERE E.EngagementId = @EngagementId");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(dbSql, sbCommand.ToString()))
            {
                dbSql.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader dr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    while(dr.Read())
                    {
                        // The reader is asked for "ContactId" while the query selects ContactID;
                        // this works because SQL Server data readers fall back to a
                        // case-insensitive column match.
                        Add(new NameValuePair(dr.GetGuid("ContactId"), dr.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion
    }
}
