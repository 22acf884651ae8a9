// ReSharper disable InconsistentNaming

using System;
using System.Data;
using System.Data.Common;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Represents a list of request Id's and list of opportunities that a request is available for
    /// </summary>
    /// <remarks>
    /// This class is used to retrieve a list of opportunities
    /// </remarks>
    [Serializable]
    public class RequestOpportunitiesNameValueList : CPNameValueListBase<string, RequestOpportunitiesNameValueList.RequestOpportunitiesResult>
    {
        #region Factory Methods

        /// <summary>
        /// Get a list of opportunities that are available to a request.
        /// </summary>
        /// <param name="resourceId">Logged in resourceId.</param>
        /// <param name="requestId">Request id.</param>
        /// <returns>List of opportunities for the input criteria.</returns>
        public static RequestOpportunitiesNameValueList GetRequestOpportunities(Guid resourceId, Guid requestId)
        {
            return DataPortal.Fetch<RequestOpportunitiesNameValueList>(new CriteriaGetRequestOpportunities(resourceId, requestId));
        }
        #endregion Factory Methods

        #region Data Access & Retrieval

        /// <summary>
        /// Load list with view data.
        /// </summary>
        /// <param name="criteria">Search criteria.</param>
        protected void DataPortal_Fetch(CriteriaGetRequestOpportunities criteria)
        {
            // Events are muted and the list unlocked so Add can run during the load; both are
            // restored after the reader is done. An exception while reading leaves them in the
            // loading state.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            // The stored procedure decides which opportunities are returned and how the two
            // availability flags are worked out; this method only maps its columns.
            using (DbCommand cw = CPUtilities.GetStoredProcCommand(db, "GetOpportunityInfoByRequest"))
            {
                db.AddInParameter(cw, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cw, "@RequestId", DbType.Guid, criteria.RequestId);

                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(cw)))
                {
                    while (dataReader.Read())
                    {
                        // The key is the opportunity id as a string, so callers look entries up by
                        // the text form of the Guid. The same id is also stored as a Guid in the
                        // result object.
                        Add(new NameValuePair(dataReader.GetGuid("OpportunityId").ToString(), new RequestOpportunitiesResult(
                            dataReader.GetBoolean("availableToMe"),
                            dataReader.GetBoolean("availableToAll"),
                            dataReader.GetString("Name"),
                            dataReader.GetString("AlternateName"),
                            dataReader.GetGuid("SalesRepId"),
                            dataReader.GetGuid("OpportunityId"),
                            dataReader.GetString("cName"),
                            dataReader.GetString("cAltName"),
                            dataReader.GetString("Description"),
                            dataReader.GetGuid("StatusCode"),
                            dataReader.GetString("StatusDescription"),
                            dataReader.GetGuid("cId"),
                            dataReader.GetString("SalesRepName"),
                            dataReader.GetString("SalesRepAlternateName"),
                            dataReader.GetString("SalesRepTypeCode"),
                            dataReader.GetString("SalesRepTypeDescription"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion Data Access & Retrieval

        #region CriteriaBase
        /// <summary>
        /// Represents the criteria used to fetch a list of opportunities associated to a request.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRequestOpportunities : CPCriteriaBase<CriteriaGetRequestOpportunities>
        {
            #region Properties

            /// <summary>
            /// ResourceId of the logged in user.
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// RequestId on which we want to list opportunities.
            /// </summary>
            internal Guid RequestId
            {
                get { return ReadProperty(RequestIdProperty); }
                set { LoadProperty(RequestIdProperty, value); }
            }

            #endregion Properties

            #region Property Externals
            /// <summary>
            /// Defines the ResourceId property.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            /// <summary>
            /// Defines the RequestId property.
            /// </summary>
            public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);

            #endregion Property Externals

            #region Clone/Constructors

            /// <summary>
            /// Internal constructor, needed for serialization/deserialization.
            /// </summary>
            internal CriteriaGetRequestOpportunities()
            { /* Require use of factory method */ }

            /// <summary>
            /// Indicates  if new criteria class is being initialized.
            /// </summary>
            /// <param name="resourceId">Logged in resource id.</param>
            /// <param name="requestId">Request id to retrieve opportunities for.</param>
            internal CriteriaGetRequestOpportunities(Guid resourceId, Guid requestId)
            {
                ResourceId = resourceId;
                RequestId = requestId;
            }

            #endregion Clone/Constructors
        }
        #endregion CriteriaBase

        #region Result Class

        /// <summary>
        /// Result class for get request opportunities name value list.
        /// </summary>
        [Serializable]
        public class RequestOpportunitiesResult
        {

            /// <summary>
            /// Flag indicating whether the opportunity is available to me (based on security).
            /// </summary>
            public bool AvailableToMe { get; set; }
            /// <summary>
            /// Flag indicating whether the request is available to everyone (based on helpdesk setting).
            /// </summary>
            public bool AvailableToAll { get; set; }
            /// <summary>
            /// Opportunity name.
            /// </summary>
            public string Name { get; set; }
            /// <summary>
            /// Opportunity alternate name.
            /// </summary>
            public string AlternateName { get; set; }
            /// <summary>
            /// Sales rep for the opportunity.
            /// </summary>
            public Guid SalesRepId { get; set; }
            /// <summary>
            /// Opportunity id.
            /// </summary>
            public Guid OpportunityId { get; set; }
            /// <summary>
            /// Customer name.
            /// </summary>
            public string CustomerName { get; set; }
            /// <summary>
            /// Customer alternate name.
            /// </summary>
            public string CustomerAlternateName { get; set; }
            /// <summary>
            /// Opportunity description.
            /// </summary>
            public string Description { get; set; }
            /// <summary>
            /// Status code.
            /// </summary>
            public Guid StatusCode { get; set; }
            /// <summary>
            /// Status description.
            /// </summary>
            public string StatusDescription { get; set; }
            /// <summary>
            /// Customer id.
            /// </summary>
            public Guid CustomerId { get; set; }
            /// <summary>
            /// Sales rep name.
            /// </summary>
            public string SalesRepName { get; set; }
            /// <summary>
            /// Sales rep alternate name.
            /// </summary>
            public string SalesRepAlternateName { get; set; }
            /// <summary>
            /// Sales rep type code.
            /// </summary>
            public string SalesRepTypeCode { get; set; }
            /// <summary>
            /// Sales rep type description.
            /// </summary>
            public string SalesRepTypeDescription { get; set; }

            /// <summary>
            /// Constructor of the RequestOpportunitiesResult.
            /// </summary>
            /// <param name="availableToMe">Available to me flag.</param>
            /// <param name="availableToAll">Available to all flag.</param>
            /// <param name="name">Name.</param>
            /// <param name="alternateName">Alternate name.</param>
            /// <param name="salesRepId">Sales rep id.</param>
            /// <param name="opportunityId">Opportunity id.</param>
            /// <param name="customerName">Customer name.</param>
            /// <param name="customerAlternateName">Customer alternate name.</param>
            /// <param name="description">Description.</param>
            /// <param name="statusCode">Status code.</param>
            /// <param name="statusDescription">Status description.</param>
            /// <param name="customerId">Customer id.</param>
            /// <param name="salesRepName">Sales rep name.</param>
            /// <param name="salesRepAlternateName">Sales rep alternate name.</param>
            /// <param name="salesRepTypeCode">Sales rep type code.</param>
            /// <param name="salesRepTypeDescription">Sales rep type description.</param>
            public RequestOpportunitiesResult(bool availableToMe, bool availableToAll, string name, string alternateName, Guid salesRepId, Guid opportunityId, string customerName, string customerAlternateName, string description,
                Guid statusCode, string statusDescription, Guid customerId, string salesRepName, string salesRepAlternateName, string salesRepTypeCode, string salesRepTypeDescription)
            {
                AvailableToMe = availableToMe;
                AvailableToAll = availableToAll;
                Name = name;
                AlternateName = alternateName;
                SalesRepId = salesRepId;
                OpportunityId = opportunityId;
                CustomerName = customerName;
                CustomerAlternateName = customerAlternateName;
                Description = description;
                StatusCode = statusCode;
                StatusDescription = statusDescription;
                CustomerId = customerId;
                SalesRepName = salesRepName;
                SalesRepAlternateName = salesRepAlternateName;
                SalesRepTypeCode = salesRepTypeCode;
                SalesRepTypeDescription = salesRepTypeDescription;
            }

        }
        #endregion Result Class
    }
}
