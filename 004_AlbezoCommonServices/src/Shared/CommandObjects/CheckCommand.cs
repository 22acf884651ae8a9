/*
 * Runs one of many small, fixed database checks and hands back one result object. Each public
 * static factory creates a fresh CheckCommand, copies any arguments into shared input slots (the
 * _code strings, the m_ Guid, date and int fields, _entity and similar), sets _type to a case key,
 * and calls DataPortal_Execute directly. DataPortal_Execute switches on that key, builds a
 * parameterised SQL text or stored-procedure command through CPUtilities, runs it, and writes the
 * outcome into _found, _returnValue, _returnGuidValue, _returnAmount or _returnString. Callers
 * read those through the read-only properties. OnGetState and OnSetState carry the inputs and part
 * of the results across CSLA mobile serialization.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.CommandObjects
{
    /// <summary>
    /// Command Class for CommandObject
    /// </summary>
    [Serializable()]
    public class CheckCommand : CPCommandBase<CheckCommand>
    {
        #region declarations
        /// <summary>
        /// Main boolean answer shared by every case. It starts false and stays false unless a case
        /// reads a qualifying row, gets a true scalar or output value, or sets it explicitly.
        /// </summary>
        private bool _found;
        /// <summary>
        /// Guid input read only by the cases keyed on the m_ fields. It holds a resource id for
        /// most of them, but IsExpenseReportCutOffDate stores an expense report id here and
        /// IsSalesRep stores the sales rep id.
        /// </summary>
        private Guid m_resourceId;
        /// <summary>
        /// Currency codes for GETEXCHANGERATE only. They are bound as text to the stored procedure
        /// exactly as the caller passed them.
        /// </summary>
        private string m_fromCurrency;
        private string m_toCurrency;
        /// <summary>
        /// Expense date for GETEXCHANGERATE. It is bound as DbType.Date, so any time-of-day part is
        /// not part of the value sent.
        /// </summary>
        private DateTime m_expensedate;
        private DateTime m_date1;
        private DateTime m_date2;
        /// <summary>
        /// General-purpose Guid inputs whose meaning depends on _type. For example, m_GuidParam1 is
        /// a request id for Get_REQUESTNUMBER, an opportunity id for
        /// OPPORTUNITYDEFAULTBILLINGOFFICEID and a project id for COMPLETETASK.
        /// </summary>
        private Guid m_GuidParam1;
        private Guid m_GuidParam2;
        private Guid m_GuidParam3;
        /// <summary>
        /// Integer inputs used by COMPLETETASK, which passes both to its stored procedure, and by
        /// Project_FiscalPeriods_Have_Gaps, which uses m_IntParam1 to choose between two query
        /// texts.
        /// </summary>
        private int m_IntParam1;
        private int m_IntParam2;
        #endregion

        #region Factory Methods

        /// <summary>
        /// Get the request number of the provided request id
        /// </summary>
        /// <param name="requestId">The request id</param>
        /// <returns>A CPCommandObject proprty [ReturnString] containing the request number </returns>
        public static CheckCommand GetRequestNumber(Guid requestId)
        {
            // Every factory follows the same three steps: build a blank command, copy the
            // arguments into the slots the matching case reads, then run that case. Here the
            // request id goes into m_GuidParam1 as a Guid, so no string parsing happens. The
            // answer lands in ReturnString, and the Get_REQUESTNUMBER case never sets Found, even
            // when it reads a row.
            CheckCommand cmd = new CheckCommand();
            // The key mixes upper and lower case. The switch compares strings exactly, so changing
            // this literal or the case label on its own leaves the command matching nothing, and
            // ReturnString comes back empty.
            cmd._type = "Get_REQUESTNUMBER";
            cmd.m_GuidParam1 = requestId;
            // DataPortal_Execute is called directly on the new object, so the query runs
            // synchronously on the calling thread. Its results are written into this same instance
            // before it is returned.
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Get the request template name of the provided request template id
        /// </summary>
        /// <param name="requestTemplateId">The request template id</param>
        /// <returns>A CPCommandObject proprty [ReturnString] containing the request template name </returns>
        public static CheckCommand GetRequestTemplateName(Guid requestTemplateId)
        {
            // Same shape as GetRequestNumber: the template id is passed as a Guid in m_GuidParam1,
            // and only ReturnString is set. A missing template row and a NULL TemplateName both
            // leave it as the empty string.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "GET_REQUESTTEMPLATENAME";
            cmd.m_GuidParam1 = requestTemplateId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Get the Customer ID for a given engagement
        /// </summary>
        /// <param name="engagementId">field EngagementID</param>
        /// <returns>A CPCommandObject proprty [ReturnString] containing the Customer ID</returns>
        public static CheckCommand GetCustomerId(Guid engagementId)
        {
            // The engagement id goes in m_GuidParam1. The GET_CUSTOMERID case turns the Guid
            // column into text with Guid.ToString(), so ReturnString holds the customer id in the
            // default hyphenated format. It is empty when the engagement row is missing or its
            // CustomerId is NULL, and callers parse it back themselves.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "GET_CUSTOMERID";
            cmd.m_GuidParam1 = engagementId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to verfiy if a product is visible for the synchronous gateway
        /// </summary>
        /// <param name="productId">field productId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsProductAvailToGuest(Guid productId)
        {
            // Guid-keyed checks from here on pass their ids through _code as strings, and
            // DataPortal_Execute parses them back with new Guid. Because the text comes from
            // Guid.ToString(), the parse cannot fail. Found becomes true only when the product is
            // flagged available to guests and is not deleted.
            CheckCommand cmd = new CheckCommand();
            cmd._type="IS_PRODUCTAVAILTOGUEST";
            cmd._code = productId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the user with Id a helpdesk manager
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsHelpdeskManager(Guid resourceId)
        {
            // The resource id travels in _code. Found is true when at least one non-deleted
            // helpdesk names this resource as its manager; managing several helpdesks still gives
            // just true.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_HELPDESKMANAGER";
            cmd._code = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the user has access to the resource
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="customerId">field CustomerId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand AccessCheckForResource(Guid resourceId, Guid customerId)
        {
            // The resource id goes to _code and the customer id to _code2, the order in which
            // ACCESS_CHECK_FOR_RESOURCE binds @ResourceId and @CustomerId. Swapping the arguments
            // raises no error; it silently tests the wrong pair.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ACCESS_CHECK_FOR_RESOURCE";
            cmd._code = resourceId.ToString();
            cmd._code2 = customerId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the user have access to the customer. 
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="customerId">field CustomerId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand AccessCheckForCustomer(Guid resourceId, Guid customerId)
        {
            // Same argument layout as AccessCheckForResource, but the case calls the customer
            // access function with its third argument fixed at 0. Found is the scalar result
            // converted with Convert.ToBoolean.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ACCESS_CHECK_FOR_CUSTOMER";
            cmd._code = resourceId.ToString();
            cmd._code2 = customerId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }


        /// <summary>
        /// Factory Method to check if the user have access to the request. 
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="requestId">field RequestId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand AccessCheckForRequest(Guid resourceId, Guid requestId)
        {
            // Resource in _code, request in _code2. Here Found only says the request row exists.
            // The verdict of the availability function is the integer stored in ReturnValue, and
            // IS_VIEWREQUEST_AVAILABLE treats the same function's result as visible only when it
            // is greater than 0. Callers therefore have to look at ReturnValue as well as Found.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ACCESS_CHECK_FOR_REQUEST";
            cmd._code = resourceId.ToString();
            cmd._code2 = requestId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the contact is visible to the given user
        /// based on the access level assigned for the user
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="contactId">field ContactId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsContactAvailable(Guid resourceId, Guid contactId)
        {
            // Resource in _code, contact in _code2. Found is the contact access function's scalar
            // converted with Convert.ToBoolean, so any nonzero number reads as true.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_CONTACT_AVAILABLE";
            cmd._code = resourceId.ToString();
            cmd._code2 = contactId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the unit is visible to the given user
        /// based on the access level assigned for the user
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="entityId">field EntityId or UnitID</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsResourceAvailable(Guid resourceId, Guid entityId)
        {
            // The entity id goes into _code2 and is tested with the resource edit-access function
            // together with the resource in _code. Found is its scalar converted to bool.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_RESOURCE_AVAILABLE";
            cmd._code = resourceId.ToString();
            cmd._code2 = entityId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the request is visible to the given user
        /// based on the access level assigned for the user
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="customerId">field CustomerId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsRequestAvailable(Guid resourceId, Guid customerId)
        {
            // The IS_REQUEST_AVAILABLE case runs the same customer access function with the same
            // arguments as ACCESS_CHECK_FOR_CUSTOMER. Both factories therefore return the same
            // Found for the same resource and customer pair.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_REQUEST_AVAILABLE";
            cmd._code = resourceId.ToString();
            cmd._code2 = customerId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the UDF history is visible to the given user
        /// based on the access level assigned for the user
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="entity">entity</param>
        /// <param name="entityid">field EntityId</param>
        ///   <param name="lang">language</param>
        ///   <param name="itd">ITD</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsUDFHistoryAvailable(Guid resourceId, string entity, Guid entityid, string lang, bool itd)
        {
            // Besides the two ids, this factory fills _entity, _lang and _itd, replacing their
            // defaults of "product", "E" and true. All five values feed the item-list table
            // function, and Found is true when it returns at least one item.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_UDFHISTORY_AVAILABLE";
            cmd._code = resourceId.ToString();
            cmd._code2 = entityid.ToString();
            cmd._entity = entity;
            cmd._lang = lang;
            cmd._itd = itd;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the customer is deleted
        /// </summary>
        /// <param name="customerId">field CustomerId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsCustomerDeleted(Guid customerId)
        {
            // Found is true only when the customer row exists and is flagged deleted. An id with
            // no row at all gives false, the same as a live customer.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_CUSTOMERDELETED";
            cmd._code = customerId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the helpdesk is deleted
        /// </summary>
        /// <param name="helpdeskId">field HelpdeskId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsHelpdeskDeleted(Guid helpdeskId)
        {
            // As with IsCustomerDeleted, an unknown helpdesk id and a live helpdesk both give
            // Found false. Only a row with Deleted set gives true.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_HELPDESK_DELETED";
            cmd._code = helpdeskId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the any engagement exist for the given customer
        /// </summary>
        /// <param name="customerId">field CustomerId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand CheckEngagementExists(Guid customerId)
        {
            // Found is true when the customer has at least one engagement that is not flagged
            // deleted. The query stops at the first match.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_CUSTOMERENGAGEMENT_EXISTS";
            cmd._code = customerId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if any request of the customer can be viewed by the resource
        /// </summary>
        /// <param name="customerId">field CustomerId</param>
        /// <param name="resourceId">field ResourceId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsRequestCanBeViewedByRes(Guid customerId, Guid resourceId)
        {
            // The argument order differs from the access checks above: the customer id goes in
            // _code and the resource id in _code2. That is how IS_VIEWREQUEST_AVAILABLE binds
            // @Customerid and @ResourceId.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_VIEWREQUEST_AVAILABLE";
            cmd._code = customerId.ToString();
            cmd._code2 = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the request resource demand details are mandatory, based on request type code
        /// </summary>
        /// <param name="requestType">Request type code</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsResourceDemandMandatory(string requestType)
        {
            // The request type is a code string, not a Guid, so _code is bound as text and never
            // parsed. Found mirrors the ResDemandInfoMandatory flag of the matching row. It does
            // not check whether that type is deleted or has demand info enabled.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_RESOURCE_DEMAND_MANDATORY";
            cmd._code = requestType;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the enable resource demand settings is enabled or not
        /// </summary>
        /// <param name="requestType">Request type code</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsResourceDemandEnabled(string requestType)
        {
            // Unlike IsResourceDemandMandatory, the ENABLED case filters out deleted request
            // types. A deleted type therefore reports false here even when its EnableResDemandInfo
            // flag is set.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_RESOURCE_DEMAND_ENABLED";
            cmd._code = requestType;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to get the auto numbering option set for the entity
        /// </summary>
        /// <param name="entity">Entity</param>
        /// <returns>A CPCommandObject proprty [Found][ReturnValue]</returns>
        public static CheckCommand GetAutoNumberingOption(string entity)
        {
            // The entity code is bound as text, and both outputs come from the one
            // AutoNumberingOption column. ReturnValue holds the number and Found is true when it
            // is nonzero. With no setup row, Found is false and ReturnValue stays at int.MinValue.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "AUTO_NUMBERING_OPTION";
            cmd._code = entity;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the entity has any requests
        /// </summary>
        /// <param name="resourceId">ResourceId</param>
        /// <param name="entityId">EntityId</param>
        /// <param name="entity">Entity</param>
        /// <param name="OpenRequest">OpenRequest</param>
        /// <returns></returns>
        public static CheckCommand HasRelatedRequests(string resourceId,string entityId, string entity, bool OpenRequest) 
        {
            // Both ids arrive as strings, so a resourceId or entityId that is not valid Guid text
            // throws FormatException inside DataPortal_Execute. The entity code picks the filter:
            // PROD, CUST, CONT or PROJ, matched after upper-casing.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "HAS_REQUESTS";
            cmd._code = resourceId;
            cmd._code2 = entityId;
            cmd._entity = entity;
            cmd._include = OpenRequest;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the resource or customer has any SLA products
        /// </summary>
        /// <param name="ResOrCusId">ResOrCusId</param>
        /// <param name="UserId">UserId</param>
        /// <returns></returns>
        public static CheckCommand HasRelatedSLAProducts(string ResOrCusId, string UserId)
        {
            // Both ids are strings that the HAS_SLAPRODUCTS case parses with new Guid, so
            // malformed text throws FormatException. Found is true when the profile stored
            // procedure returns at least one row.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "HAS_SLAPRODUCTS";
            cmd._code = ResOrCusId;
            cmd._code2 = UserId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the contact exists
        /// </summary>
        /// <param name="contactId">Contact Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsContact(Guid contactId)
        {
            // Found is true when a Contact row with this id exists. This check applies no Deleted
            // filter, so a deleted contact still counts.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_CONTACT";
            cmd._code = contactId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the given user have access to the provided entity
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="entityId">field EntityId or UnitID</param>
        /// <param name="entityType">field EntityType or UnitType</param>
        /// <param name="workgroupCheck">workgroupCheck</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand AccessCheck(Guid resourceId, Guid entityId, string entityType, bool workgroupCheck)
        {
            // The bool travels as the string "true" or "false" in _code3 because the input slots
            // are strings. The ACCESS_CHECK case turns it back by comparing with "true".
            // entityType is passed through _entityType unchanged.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ACCESS_CHECK";
            cmd._code = resourceId.ToString();
            cmd._code2 = entityId.ToString();
            cmd._code3 = workgroupCheck ? "true" : "false";
            cmd._entityType = entityType;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the given user is a manager of any project/co/project(s)
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsProjectManagerOrCanCreateTasks(Guid resourceId)
        {
            // This overload leaves _code2 empty, which sends the case down its project-independent
            // branch. Found is true if the resource manages any non-deleted project, or co-manages
            // one whose CoMgrAddNewTask flag is set.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_PROJECT_MANAGER_OR_CAN_CREATE_TASKS";
            cmd._code = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the given user is a manager of this project/co project
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="projectId">field ProjectId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsProjectManagerOrCanCreateTasks(Guid resourceId, Guid projectId)
        {
            // Putting the project id in _code2 switches the case to its project-specific branch.
            // Both overloads share one key and differ only in whether _code2 has any characters.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_PROJECT_MANAGER_OR_CAN_CREATE_TASKS";
            cmd._code = resourceId.ToString();
            cmd._code2 = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the UDF can be displayed or not
        /// </summary>
        /// <param name="resourceId">field ResourceId</param>
        /// <param name="type">Entity</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand DisplayUDF(Guid resourceId,string type)
        {
            // The second argument is an entity name carried as text in _code2. Found is the stored
            // procedure's return value converted to bool, so any nonzero return reads as true.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "DISPLAY_UDF";
            cmd._code = resourceId.ToString();
            cmd._code2 = type;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the procject is allowed to be overrider
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsAllowProjectOveride(Guid projectId)
        {
            // The key and the column both keep the "Overide" spelling. Found is the
            // AllowProjectOveride flag of the project's engagement, and false when the project is
            // not found.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_Allow_ProjectOveride";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if project resource requests are allowed for the engagement
        /// </summary>
        /// <param name="engagementId">EngagementId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsAllowPrjResourceRequest(Guid engagementId)
        {
            // Found takes the engagement's AllowPrjResourceRequest flag only when its billing
            // office restricts task assignments and the engagement is not deleted. In every other
            // case no row comes back and Found stays false.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_Allow_PrjResourceRequest";
            cmd._code = engagementId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the resource can create resource requests for given project.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="resourceId">resource Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand CanCreateResourceRequest(Guid projectId, Guid resourceId)
        {
            // The project goes into _code and the resource into _code2. The
            // Can_Create_ResourceRequest case binds _code2 as @ResourceId and _code as @ProjectId,
            // so the pair reaches the table function in the right places. Found is true when the
            // function yields any row.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Can_Create_ResourceRequest";
            cmd._code = projectId.ToString();
            cmd._code2 = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the procject is a sub project or not
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsSubProject(Guid projectId)
        {
            // Found is true when this id appears as a SubProjectId, meaning the project is itself
            // a child. HasSubProject tests the opposite direction.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_SubProject";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the resource have edit access or not
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="resourceId">ResourceId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasPrjComanageMemberEditAccess(Guid projectId, Guid resourceId)
        {
            // Found is the EditAccess flag of the co-manage row for this project and resource.
            // With no such row it stays false.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_ProjectComanageMember_EditAccess";
            cmd._code = projectId.ToString();
            cmd._code2 = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the project have view access or not
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="resourceId">ResourceId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasProjectViewAccess(Guid projectId, Guid resourceId)
        {
            // The project goes in _code and the resource in _code2, bound in that order to the
            // project access function with its last argument fixed at 0.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_Project_ViewAccess";
            cmd._code = projectId.ToString();
            cmd._code2 = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the user has Access to view Reports
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="resourceId">ResourceId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand CanViewBudgetReports(Guid projectId, Guid resourceId)
        {
            // Found is true when any of four union branches returns a row. The first two cover
            // role-based or direct grants to one fixed report, and only when the project has a
            // non-deleted budget. The other two cover two further fixed report identifiers without
            // any budget condition.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Can_View_BudgetReports";
            cmd._code = projectId.ToString();
            cmd._code2 = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Factory Method to check if the project has a fiscal rollup
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasProjectFiscalRollup(Guid projectId)
        {
            // Found is true when at least one ProjectFiscalOffice row exists for the project.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_Project_FiscalRollup";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        ///  Factory Method to check if the entity exists
        /// </summary>
        /// <param name="entity">Entity</param>
        /// <param name="strId">Entity Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsEntityExist(string entity, Guid strId)
        {
            // Only "Competitors" and "portfolioitems" are recognised entity names, matched
            // case-sensitively. The id is looked up among the non-deleted rows of that table.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_Entity_Exist";
            cmd._entity = entity;
            cmd._code = strId.ToString();
            cmd.DataPortal_Execute();
            return cmd;

        }
        /// <summary>
        /// Factory Method to check if the resource have edit access for a Budget
        /// </summary>
        /// <param name="resourceId">ResourceId</param>
        /// <param name="budgetId">Budget Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand AllowEditBudget(Guid resourceId, Guid budgetId)
        {
            // Found is the AllowEditTo flag of this resource's availability row for the budget. No
            // row gives false.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Allow_Edit_Budget";
            cmd._code = resourceId.ToString();
            cmd._code2 = budgetId.ToString();
            cmd.DataPortal_Execute();
            return cmd;

        }
        /// <summary>
        /// Factory Method to check if the resource have view access for a Budget
        /// </summary>
        /// <param name="resourceId">ResourceId</param>
        /// <param name="budgetId">Budget Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand AllowViewBudget(Guid resourceId, Guid budgetId)
        {
            // Mirrors AllowEditBudget but reads AllowViewTo. The two flags are separate columns of
            // the same row, so view and edit access are answered independently.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Allow_View_Budget";
            cmd._code = resourceId.ToString();
            cmd._code2 = budgetId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the project has any tasks
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand ProjectHasTasks(Guid projectId)
        {
            // Found is true when the project has at least one task with Deleted = 0.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Project_Has_Tasks";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project has any assignments.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand ProjectHasAssignments(Guid projectId)
        {
            // Found is true when some assignment on the project belongs to a task whose Draft
            // flag, Deleted flag and assignment Deleted flag all hold the same value, as the join
            // in the case requires.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Project_Has_Assignments";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project has any opened tasks.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand ProjectHasOpenTask(Guid projectId)
        {
            // Found is true when the project has a task with OpenTask set whose Deleted flag
            // equals its Draft flag.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Project_Has_OpenTask";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project has any task dependency.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand ProjectHasDependency(Guid projectId)
        {
            // The project counts when it appears on either side of a dependency row, as the
            // dependent project or as the parent.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Project_Has_Dependency";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project has has MSP.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand ProjectIsLinkedToMSP(Guid projectId)
        {
            // Found is true when the project row is not deleted and has a non-NULL MSP_ProjectID.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Project_Is_Linked_To_MSP";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project has has Resource Restriction.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand ProjectHasResourceRestriction(Guid projectId)
        {
            // Found is true when the project is not deleted and its engagement's billing office
            // has RestrictTaskAssignments set.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Project_Has_ResourceRestriction";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if Billing Office has Resource Restriction.
        /// </summary>
        /// <param name="engagementId">engagement Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand BillingOfficeResourceRestriction(Guid engagementId)
        {
            // Runs the same restriction test as ProjectHasResourceRestriction, but starts from an
            // engagement id and applies no Deleted filter to the engagement.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Billing_Office_ResourceRestriction";
            cmd._code = engagementId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project has bill time expense.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasBillTimeExpense(Guid projectId)
        {
            // The project id is carried as text in _code and parsed back with new Guid by the
            // Has_BillTime_Expense case.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_BillTime_Expense";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project has locked materials.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasLockedMaterials(Guid projectId)
        {
            // Found is true when the project has a non-deleted material with Exported = 1.
            // HasMaterials drops the Exported condition.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_Locked_Materials";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project has materials.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasMaterials(Guid projectId)
        {
            // Found is true when the project has any non-deleted material, exported or not.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_Materials";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project has time or expense.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasTimeExpense(Guid projectId)
        {
            // Found is the @flag output of the CheckProjForDeletion stored procedure, converted to
            // bool.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_TimeExpense";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if task resource request is allowed.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsAllowTaskResourceRequest(Guid projectId)
        {
            // Found is the AllowTaskResourceRequest flag of the engagement that owns the project,
            // reached through a subquery on Project. It is false when the project or its
            // engagement row is missing.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_Allow_TaskResourceRequest";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if task has valid level.
        /// </summary>
        /// <param name="taskId">Task Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsValidTaskLevel(Guid taskId)
        {
            // Found is true only when the task exists, is not deleted, and the length of its OBS
            // value plus 38 is no more than 900. The case shows the numbers.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_Valid_TaskLevel";
            cmd._code = taskId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check for cost rate to use.
        /// </summary>
        /// <param name="engagementId">Engagement Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand GetCostRateToUse(Guid engagementId)
        {
            // Despite the Get prefix, the answer is a boolean: Found is the billing office's
            // costRateToUse column for the engagement, read with GetBoolean.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Get_CostRateToUse";
            cmd._code = engagementId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check resource access to engagement .
        /// </summary>
        /// <param name="resourceId">Resource Id</param>
        /// <param name="engagementId">Engagement Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasEngagementAccess(Guid resourceId, Guid engagementId)
        {
            // Resource in _code, engagement in _code2. Found is the engagement access function's
            // scalar converted to bool.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_Engagement_Access";
            cmd._code = resourceId.ToString();
            cmd._code2 = engagementId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Indicates whether the opportunity/engagement has a non-committed invoice.
        /// </summary>
        /// <param name="itemId">Engagement Id or Opportunity Id</param>
        /// <param name="type">Type "E"/"O"</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasNonCommittedInvoice(Guid itemId, string type)
        {
            // The type letter travels through _code2 as text and is handed unchanged to the
            // invoice function together with the id. The parameter doc lists "E" and "O" as the
            // values.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_NonCommitted_Invoice";
            cmd._code = itemId.ToString();
            cmd._code2 = type;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check for project dependency.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsProjectDependent(Guid projectId)
        {
            // Found is the project dependency function's result for this project, converted to
            // bool.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_Project_Dependent";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if resource is a co manager.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="resourceId">Resource Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsCoManager(Guid projectId, Guid resourceId)
        {
            // Found is the @IsCoManager output of the IsCoManager stored procedure, converted to
            // bool.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_CoManager";
            cmd._code = projectId.ToString();
            cmd._code2 = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check for sub project existence
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasSubProject(Guid projectId)
        {
            // Opposite direction to IsSubProject: Found is true when this project is the parent of
            // at least one SubProject row.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_SubProject";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if the project dependency is being updated
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsUpdatingProjectDependency(Guid projectId)
        {
            // Found is the @UpdatingProjectDependency output of the stored procedure of the same
            // name.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_Updating_ProjectDependency";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if project resource is on load allocation sheet.
        /// Returns true if in use; otherwise false. 
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="resourceId">Resource Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand CheckLoadAllocationSheet(Guid projectId,Guid resourceId)
        {
            // Found is the load allocation sheet function's result for the project and resource
            // pair, converted to bool.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Check_Load_AllocationSheet";
            cmd._code = projectId.ToString();
            cmd._code2 = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check is project available or not.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="resourceId">Resource Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsProjectAvailable(Guid projectId, Guid resourceId)
        {
            // Found is the project availability function's result for the project and resource
            // pair, converted to bool.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_Project_Available";
            cmd._code = projectId.ToString();
            cmd._code2 = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if a resource is assigned a task in a given project.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="resourceId">Resource Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand IsTaskAssigned(Guid projectId, Guid resourceId)
        {
            // Found is true when the resource has one or more TaskAssignment rows on the project.
            // The count is converted to bool, so 1 assignment and 3 assignments give the same
            // answer.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Is_Task_Assigned";
            cmd._code = projectId.ToString();
            cmd._code2 = resourceId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Check if a resource has access to Portfolio.
        /// </summary>
        /// <param name="resourceId">Resource Id</param>
        /// <param name="portfolioId">Portfolio Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand CanViewPortfolio(Guid resourceId, Guid portfolioId)
        {
            // Unlike the other two-id factories, this one puts the portfolio id in _code3 rather
            // than _code2, and the Can_View_Portfolio case reads it from there as @entityid.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Can_View_Portfolio";
            cmd._code = resourceId.ToString();
            cmd._code3 = portfolioId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        ///  Check if soft book, task resource request is allowed.
        /// </summary>
        /// <param name="entityId">entity Id</param>
        /// <param name="level">level</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand AllowSoftBooking(Guid entityId, string level)
        {
            // The level string goes through _code2 as text to the soft booking function, together
            // with the entity id.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Allow_SoftBooking";
            cmd._code = entityId.ToString();
            cmd._code2 = level;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Factory Method to check if the given project has project team or not
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasProjectTeam(Guid projectId)
        {
            // Found needs two things: the project's engagement allows project resource requests,
            // and the project has at least one non-deleted ProjectTeam row.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Has_ProjectTeam";
            cmd._code = projectId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Check if udf unassigned in layout
        /// </summary>
        /// <param name="entity">entity</param>
        /// <param name="uiFormatName">uiFormatName</param>
        /// <param name="BillingOfficeId">Billing Office Id</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand HasUnassignedUdfs(string entity, string uiFormatName, Guid? BillingOfficeId = null)
        {
            // A null BillingOfficeId becomes an empty _code3. The HasUnassignedUdfs case parses
            // _code3 only when the entity is "Engagement", compared without regard to case.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "HasUnassignedUdfs";
            cmd._code = entity;
            cmd._code2 = uiFormatName;
            cmd._code3 = BillingOfficeId != null ? BillingOfficeId.Value.ToString() : string.Empty;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// CommandObject for IsUIAdditionalFields set.
        /// </summary>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand AreUIAdditionalFieldsSet()
        {
            // Takes no inputs. Found is true when the UIAdditionalEntityFields table holds any row
            // at all.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Are_UIAdditionalFields_Set";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// CommandObject for checking if a resource can be unassigned
        /// </summary>
        /// <param name="resourceId">ResourceId</param>
        /// <param name="effectiveDate">Date Effective until which to check.</param>
        /// <returns>A CPCommandObject proprty [Found][ReturnValue]</returns>
        public static CheckCommand CheckIfCanUnassign(string resourceId, string effectiveDate)
        {
            // Both arguments are strings. resourceId is parsed with new Guid, and effectiveDate
            // with Convert.ToDateTime, which follows the current culture's date format. Found
            // together with ReturnValue, a CheckIfCanUnassignResult cast to int, reports which of
            // three outcomes the case reached. Found false means none of them was reached.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "CheckIfCanUnassign";
            cmd._code = resourceId;
            cmd._code2 = effectiveDate;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Method to return true if a Resource is an approver
        /// </summary>
        /// <param name="resourceId">ResourceId to check</param>
        /// <returns>CheckCommand with Found set and ReturnValue holding the index of the first approver role found</returns>
        public static CheckCommand CheckIfApprover(string resourceId)
        {
            // The resource id string is parsed with new Guid. The CheckIfApprover case sets
            // ReturnValue to -1 first, so -1 with Found false means no role output came back as 1.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "CheckIfApprover";
            cmd._code = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Instantiate a new instance of the CheckCommand class
        /// to check if the resource is assigned as 2nd level
        /// invoice approver.
        /// </summary>
        /// <param name="resourceId">ResourceId to check</param>
        /// <returns>CheckCommand indicating if the resource is 2nd level approver</returns>
        public static CheckCommand IsSecondLevelInvoiceApprover(string resourceId)
        {
            // Found is true when the resource is a second-level approver on any billing office's
            // invoice defaults. It is also true when the resource is the second-level approver, or
            // its delegate, on a non-deleted billable engagement.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IsSecondLevelInvoiceApprover";
            cmd._code = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Instantiate a new instance of the CheckCommand class
        /// to check if the resource is assigned as an
        /// invoice approver.
        /// </summary>
        /// <param name="resourceId">ResourceId to check</param>
        /// <returns>CheckCommand indicating if the resource is an invoice approver</returns>
        public static CheckCommand IsResourceInvoiceApprover(string resourceId)
        {
            // Found is true when the resource is billing manager or delegate invoice approver on a
            // non-deleted, billable engagement whose status is not 'F'.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IsResourceInvoiceApprover";
            cmd._code = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Instantiate a new instance of the CheckCommand class
        /// to check if the resource is assigned as a project manager
        /// </summary>
        /// <param name="resourceId">ResourceId to check</param>
        /// <returns>CheckCommand indicating if the resource is a project manager</returns>
        public static CheckCommand IsProjectManager(string resourceId)
        {
            // Found is true when the resource appears in ManageMember or CoManageMember at all.
            // Unlike IsProjectManagerOrCanCreateTasks, this check has no project Deleted filter.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IsProjectManager";
            cmd._code = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Instantiate a new instance of the CheckCommand class
        /// to check if the resource is assigned as an expense approver.
        /// </summary>
        /// <param name="resourceId">ResourceId to check</param>
        /// <returns>CheckCommand indicating if the resource is an expense approver</returns>
        public static CheckCommand IsExpenseApprover(string resourceId)
        {
            // Found is true when any non-deleted resource names this resource as its expense
            // approver or as its delegate expense approver.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IsExpenseApprover";
            cmd._code = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Instantiate a new instance of the CheckCommand class
        /// to check if the resource is assigned as a time approver.
        /// </summary>
        /// <param name="resourceId">ResourceId to check</param>
        /// <returns>CheckCommand indicating if the resource is a time approver</returns>
        public static CheckCommand IsTimeApprover(string resourceId)
        {
            // Same shape as IsExpenseApprover, but it reads the time approver and delegate time
            // approver columns.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IsTimeApprover";
            cmd._code = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determines whether the given resource has the given feature
        /// </summary>
        /// <param name="resourceId">resource id to check</param>
        /// <param name="featureCode">feature code</param>
        /// <returns>A CheckCommand with .Found property set</returns>
        public static CheckCommand HasFeature(string resourceId, string featureCode)
        {
            // Found is true when the feature is granted to the resource directly or through any
            // role the resource holds.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "HasFeature";
            cmd._code = resourceId;
            cmd._code2 = featureCode;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Get the exchange rate from expense report currency code to base currency code
        /// </summary>
        /// <param name="resourceId">ResourceId of the submitter</param>
        /// <param name="fromCurrency">Currency code to convert from</param>
        /// <param name="toCurrency">Currency code to convert to</param>
        /// <param name="expenseDate">Expense date</param>
        /// <returns>A CPCommandObject proprty [ReturnAmount] containing the exchange rate </returns>
        public static CheckCommand GetExchangeRate(Guid resourceId, string fromCurrency, string toCurrency, DateTime expenseDate)
        {
            // The four inputs use dedicated fields rather than the _code slots, so no string
            // conversion happens. ReturnAmount receives the stored procedure's output rate. A zero
            // rate counts as not found and gives Found false with ReturnAmount 0.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "GETEXCHANGERATE";
            cmd.m_resourceId = resourceId;
            cmd.m_fromCurrency = fromCurrency;
            cmd.m_toCurrency = toCurrency;
            cmd.m_expensedate = expenseDate;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determine if the expense report is in closed period
        /// </summary>
        /// <param name="expensereportid">Expensereportid</param>
        /// <param name="expensereportstatus">Exp Report Status</param>
        /// <returns>Found property is set to true if inside closed period, false otherwise</returns>
        public static CheckCommand IsExpenseReportCutOffDate(Guid expensereportid, string expensereportstatus)
        {
            // The expense report id is stored in m_resourceId, and the status string goes in
            // _code, which the case passes as the procedure's @Type.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ISEXPENSEREPORTCUTOFFDATE";
            cmd.m_resourceId = expensereportid;
            cmd._code = expensereportstatus;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determine if the resource task entries are all submitted within 
        /// a given period date range. Indicating that the resource does not need
        /// to submit a timesheet
        /// </summary>
        /// <param name="resourceid">ResourceId</param>
        /// <param name="startdate">Start date of the period</param>
        /// <param name="enddate">End date of the period</param>
        /// <returns>Found property is set to true if all entries are submitted, false otherwise</returns>
        public static CheckCommand IsSubmitAllAdjustedTimeEntries(Guid resourceid, DateTime startdate, DateTime enddate)
        {
            // The resource and the two period bounds go into m_resourceId, m_date1 and m_date2.
            // Found is true when the stored procedure returns any row.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ISSUBMITALLADJUSTEDTIMEENTRIES";
            cmd.m_resourceId = resourceid;
            cmd.m_date1 = startdate;
            cmd.m_date2 = enddate;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Get Opportunity Default Billing Office ID
        /// </summary>
        /// <param name="opportunityid">Opportunity ID</param>
        /// <returns>Found property is set to true if the billing office is deleted or inactive, ReturnGuidValue property to the Billing Office ID</returns>
        public static CheckCommand OpportunityDefaultBillingOfficeID(Guid opportunityid)
        {
            // A row comes back only when the opportunity's billing office is deleted or inactive,
            // and that is when Found is true. For a healthy office Found is false and
            // ReturnGuidValue stays Guid.Empty.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "OPPORTUNITYDEFAULTBILLINGOFFICEID";
            cmd.m_GuidParam1 = opportunityid;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Get Staffing workgroup for Engagement Id
        /// </summary>
        /// <param name="engagementid">Engagement ID</param>
        /// <returns>Found property is set to true if exists, ReturnGuidValue property to the associated workgroup</returns>
        public static CheckCommand GetStaffingWorkgroupForEngagement(Guid engagementid)
        {
            // Found is true when the engagement row exists, and ReturnGuidValue then holds its
            // AssociatedWorkgroup.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "GETSTAFFINGWORKGROUPFORENGAGEMENT";
            cmd.m_GuidParam1 = engagementid;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Get Engagement Default Billing Office ID
        /// </summary>
        /// <param name="engagementid">Engagement ID</param>
        /// <returns>Found property is set to true if the billing office is deleted or inactive, ReturnGuidValue property to the Billing Office ID</returns>
        public static CheckCommand EngagementDefaultBillingOfficeID(Guid engagementid)
        {
            // Engagement counterpart of OpportunityDefaultBillingOfficeID, with the same
            // deleted-or-inactive filter on the billing office.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ENGAGEMENTDEFAULTBILLINGOFFICEID";
            cmd.m_GuidParam1 = engagementid;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determine if the resource is an opportunity sales rep
        /// </summary>
        /// <param name="salesrepid">ResourceID</param>
        /// <param name="opportunityid">Opportunity ID</param>
        /// <returns>Found property set to true if resource id is the opportunity sales rep</returns>
        public static CheckCommand IsSalesRep(Guid salesrepid,Guid opportunityid)
        {
            // The sales rep id goes into m_resourceId and the opportunity into m_GuidParam1. Found
            // is true when that resource is the opportunity's SalesRepId.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ISSALESREP";
            cmd.m_resourceId = salesrepid;
            cmd.m_GuidParam1 = opportunityid;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Get ExpenseReport comments
        /// </summary>
        /// <param name="expensereportid">ExpenseReportID</param>
        /// <returns>ReturnString property contains comments value</returns>
        public static CheckCommand GetExpenseReportComments(Guid expensereportid)
        {
            // Found is true when the expense report exists, and ReturnString then holds its
            // Comments.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "GETEXPENSEREPORTCOMMENTS";
            cmd.m_GuidParam1 = expensereportid;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determine if the resource is active, not deleted, and is member of a Licensed workgroup
        /// </summary>
        /// <param name="resourceId">ResourceID</param>
        /// <returns>Found property set to true if the resource is licensed and assigned</returns>
        public static CheckCommand IsResourceLicensedAssigned(Guid resourceId)
        {
            // Found is true when the resource is licensed, not deleted, and has at least one
            // workgroup membership that is not historical.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IS_RESOURCELICENSEDASSIGNED";
            cmd.m_GuidParam1 = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Get the value of the Allow Engagement Override column for a BO: GETBOALLOWENGAGEMENTOVERRIDE
        /// </summary>
        /// <param name="billingOfficeId">billingOfficeId</param>
        /// <returns>Found property is set if a row exists and the whole number value is stored in the ReturnValue property
        /// where 0 = false, 1 = true</returns>
        public static CheckCommand GetBOAllowEngagementOverride(Guid billingOfficeId)
        {
            // ReturnValue is set to 1 or 0 from the bit column only when a row exists. Otherwise
            // Found is false and ReturnValue stays at int.MinValue, so callers test Found before
            // ReturnValue.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "GETBOALLOWENGAGEMENTOVERRIDE";
            cmd.m_GuidParam1 = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determine if any engagement code of type Text is mandatory for a billing office
        /// </summary>
        /// <param name="billingOfficeId">billingOfficeId</param>
        /// <returns>Found property is set to true if exists, otherwise false</returns>
        public static CheckCommand IsAnyEngagementCodeTextMandatory(Guid billingOfficeId)
        {
            // Found is true when the billing office has a non-deleted, in-use engagement code
            // whose Engagement field name starts with TEXT or CODE, and any of three mandatory
            // flags marks it as required.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ISANYENGAGEMENTCODETEXTMANDATORY";
            cmd.m_GuidParam1 = billingOfficeId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Check access to workgroups by resource
        /// </summary>
        /// <param name="userId">userId</param>
        /// <param name="resourceId">resourceId</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand CheckAccessWGByRes(Guid userId, Guid resourceId)
        {
            // Order differs from the parameter list: resourceId goes into m_resourceId and userId
            // into m_GuidParam1. The case binds them as @resourceId and @UserId.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "CHECKACCESSWGBYRES";
            cmd.m_resourceId = resourceId;
            cmd.m_GuidParam1 = userId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// CompleteTask
        /// </summary>
        /// <param name="projectid">project id</param>
        /// <param name="taskid">task id</param>
        /// <param name="resourceid">resource id</param>
        /// <param name="updatedby">updated by</param>
        /// <param name="manualcomplete">manual complete</param>
        /// <param name="restoreforcastdate">restore forecast date</param>
        /// <returns>A CPCommandObject proprty [Found]</returns>
        public static CheckCommand CompleteTask(Guid projectid, Guid taskid, Guid resourceid, Guid updatedby, int manualcomplete, int restoreforcastdate)
        {
            // Runs the CompleteTasks stored procedure with ExecuteNonQuery and reads nothing back.
            // Found true only means the call returned without throwing. The ids fill the m_ Guid
            // fields, and the two int flags pass through m_IntParam1 and m_IntParam2 unchanged.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "COMPLETETASK";
            cmd.m_GuidParam1 = projectid;
            cmd.m_GuidParam2 = taskid;
            cmd.m_resourceId = resourceid;
            cmd.m_GuidParam3 = updatedby;
            cmd.m_IntParam1 = manualcomplete;
            cmd.m_IntParam2 = restoreforcastdate;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determine if a project a federal audit's project
        /// </summary>
        /// <param name="projectid">Project ID</param>
        /// <returns>Found property is set to true if it is a federal audit</returns>
        public static CheckCommand IsFedAudit(Guid projectid)
        {
            // Found is the FedAudit value of the engagement above the project, provided the
            // project, engagement and customer are all non-deleted. Otherwise no row comes back,
            // the scalar is null and Found is false.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "ISFEDAUDIT";
            cmd.m_GuidParam1 = projectid;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determine if the costitem has any dependencies in campagincosts
        /// </summary>
        /// <param name="costitemid">Cost Item ID</param>
        /// <returns>Found property is set to true if the cost item has a campaign </returns>
        public static CheckCommand CostItemHasCampaign(Guid costitemid)
        {
            // Found is true when any CampaignCosts row references the cost item.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "CostItemHasCampaign";
            cmd.m_GuidParam1 = costitemid;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Determine if the competitor category has any dependencies
        /// </summary>
        /// <param name="competitorCategoryId">Category ID</param>
        /// <returns>Found property is set to true if the competitor category has any competitors or sub categories </returns>
        public static CheckCommand CompetitorCategoryHasChildren(Guid competitorCategoryId)
        {
            // The same category id fills both Guid slots because the query needs it twice. It is
            // matched once as the category of linked competitors and once as the parent of
            // non-deleted sub-categories.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "COMPETITORCATEGORY_HAS_CHILDREN";
            cmd.m_GuidParam1 = competitorCategoryId;
            cmd.m_GuidParam2 = competitorCategoryId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Check Contact Email exists
        /// </summary>
        /// <param name="email">email</param>
        /// <returns>Found property is set to true if exists</returns>
        public static CheckCommand CheckContactEmailExist(string email)
        {
            // The email is compared with Email1 of non-deleted contacts exactly as given. Whether
            // case is ignored depends on the column's collation.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "CHECKCONTACTEMAILEXIST";
            cmd._code = email;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Get status of expense attachment
        /// </summary>
        /// <param name="resourceId">resourceId</param>
        /// <param name="expenseId">expenseId</param>
        /// <returns>Found property is set to true if exists, ReturnValue returns the status</returns>
        public static CheckCommand GetExpAttachmentStatus(Guid resourceId, Guid expenseId)
        {
            // ReturnValue gets the attachment status of the expense when the validation function
            // returns a row for it. Otherwise it stays at int.MinValue with Found false.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "GetExpAttachmentStatus";
            cmd.m_GuidParam1 = resourceId;
            cmd.m_GuidParam2 = expenseId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Get resource advance balance
        /// </summary>
        /// <param name="resourceId">resourceId</param>
        /// <returns>Found property is set to true if exists, ReturnAmount property returns the balance</returns>
        public static CheckCommand GetAdvanceBalance(Guid resourceId)
        {
            // Found and ReturnAmount report the resource's payroll advance balance, with a NULL
            // balance read as 0. No payroll row gives Found false and ReturnAmount 0.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "GETADVANCEBALANCE";
            cmd.m_resourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Check if currency code exist
        /// </summary>
        /// <param name="code">code</param>
        /// <returns>Found property is set to true if exists</returns>
        public static CheckCommand CheckCurrencyCodeExist(string code)
        {
            // Found is true when the code exists in Currency. No Deleted filter is applied.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "CHECKCURRENCYCODEEXIST";
            cmd._code = code;
            cmd.DataPortal_Execute();
            return cmd;
        }
        /// <summary>
        /// Determine if an Expense Type has fixed quantity and unit price
        /// </summary>
        /// <param name="expenseTypeId">Expense Type ID</param>
        /// <returns>Found property is set to true if exists</returns>
        public static CheckCommand IsExpFixedQtyUnitprice(Guid expenseTypeId)
        {
            // Found is true when the expense type has fixed quantity or fixed unit cost set;
            // either flag is enough.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "IsExpFixedQtyUnitprice";
            cmd.m_GuidParam1 = expenseTypeId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Check if project's fiscal periods have gaps
        /// </summary>
        /// <param name="projectId">projectId</param>
        /// <param name="billingOfficeId">billingOfficeId</param>
        /// <param name="newProject"> 1 : if it is new project otherwise 0 </param>
        /// <returns>Found property is set to true if exists</returns>
        public static CheckCommand ProjectFiscalPeriodsHaveGaps(Guid projectId, Guid billingOfficeId, int newProject)
        {
            // newProject selects the query text. With 0, a guard skips the gap test when the
            // project already has a fiscal office row for that billing office. Any other value
            // runs the gap test on the billing office's fiscal years without that guard.
            CheckCommand cmd = new CheckCommand();
            cmd._type = "Project_FiscalPeriods_Have_Gaps";
            cmd.m_GuidParam1 = projectId;
            cmd.m_GuidParam2 = billingOfficeId;
            cmd.m_IntParam1 = newProject;
            cmd.DataPortal_Execute();
            return cmd;
        }

        #endregion

        #region Initialization methods

        /// <summary>
        /// Integer result. It starts at int.MinValue, and any case that does not assign it, or
        /// reads no row, leaves that value in place.
        /// </summary>
        private int _returnValue = int.MinValue;
        /// <summary>
        /// Guid result. It stays Guid.Empty until one of the billing-office or staffing-workgroup
        /// cases reads a row.
        /// </summary>
        private Guid _returnGuidValue = Guid.Empty;
        /// <summary>
        /// Amount result, starting at decimal.MinValue. Only GETEXCHANGERATE and GETADVANCEBALANCE
        /// assign it, and both set it to 0 on their not-found paths.
        /// </summary>
        private decimal _returnAmount = decimal.MinValue;
        /// <summary>
        /// Text result. Only the request number, template name, customer id and expense comments
        /// cases write it.
        /// </summary>
        private string _returnString = string.Empty;
        /// <summary>
        /// Case key set by each factory and matched exactly, with case sensitivity, against the
        /// labels in the DataPortal_Execute switch.
        /// </summary>
        private string _type = string.Empty;
        /// <summary>
        /// _code, _code2 and _code3 are string input slots that hold Guid text, codes, names or
        /// flags depending on _type. Guid text is turned back with new Guid, which throws
        /// FormatException for malformed text and ArgumentNullException for null.
        /// </summary>
        private string _code = string.Empty;
        private string _code2 = string.Empty;
        private string _code3 = string.Empty;
        /// <summary>
        /// Defaults used by the UDF history case; IsUDFHistoryAvailable overrides all three. The
        /// cases that read _entity are served by factories that set it, so its "product" default is
        /// replaced before use.
        /// </summary>
        private string _lang = "E";
        private bool _itd = true;
        private string _entity = "product";
        private string _entityType = string.Empty;
        private bool _include = true;

        /// <summary>
        /// Public parameterless constructor that the factories call. CSLA mobile serialization also
        /// creates instances this way before OnSetState restores the fields.
        /// </summary>
        public CheckCommand() { }

        /// <summary>
        /// Main boolean answer, with a meaning that depends on the factory used. For
        /// ACCESS_CHECK_FOR_REQUEST it only reports that a row was found.
        /// </summary>
        public bool Found
        {
            get { return _found; }
        }

        /// <summary>
        /// int.MinValue here means the chosen case never assigned a value.
        /// </summary>
        public int ReturnValue
        {
            get { return _returnValue; }
        }

        /// <summary>
        /// Set only by the two default-billing-office cases and the staffing-workgroup case;
        /// otherwise Guid.Empty.
        /// </summary>
        public Guid ReturnGuidValue
        {
            get { return _returnGuidValue; }
        }

        /// <summary>
        /// Set only by the exchange-rate and advance-balance cases; otherwise decimal.MinValue.
        /// </summary>
        public decimal ReturnAmount
        {
            get { return _returnAmount; }
        }

        public string ReturnString
        {
            get { return _returnString; }
        }

        #endregion

        #region Csla (Framework)

        /// <summary>
        /// Writes this object's fields into CSLA's mobile serialization. Every key written here
        /// must be read back in OnSetState under the same name and type, and a new field travels
        /// only if both methods handle it.
        /// </summary>
        protected override void OnGetState(Csla.Serialization.Mobile.SerializationInfo info, Csla.Core.StateMode mode)
        {
            // The base class writes its own state first, then this class appends its fields under
            // its own key names.
            base.OnGetState(info, mode);
            info.AddValue("_code", _code);
            info.AddValue("_code2", _code2);
            info.AddValue("_code3", _code3);
            info.AddValue("_type", _type);
            info.AddValue("_lang", _lang);
            info.AddValue("_itd", _itd);
            info.AddValue("_entity", _entity);
            info.AddValue("_entityType", _entityType);
            info.AddValue("_found", _found);
            info.AddValue("_returnValue", _returnValue);
            info.AddValue("_returnGuidValue", _returnGuidValue);
        }

        /// <summary>
        /// Restores the fields from the keys written in OnGetState. Each GetValue&lt;T&gt; type
        /// must match the type that was written, for example bool for _itd and Guid for
        /// _returnGuidValue.
        /// </summary>
        protected override void OnSetState(Csla.Serialization.Mobile.SerializationInfo info, Csla.Core.StateMode mode)
        {
            _code = info.GetValue<string>("_code");
            _code2 = info.GetValue<string>("_code2");
            _code3 = info.GetValue<string>("_code3");
            _type = info.GetValue<string>("_type");
            _lang = info.GetValue<string>("_lang");
            _itd = info.GetValue<bool>("_itd");
            _entity = info.GetValue<string>("_entity");
            _entityType = info.GetValue<string>("_entityType");
            _found = info.GetValue<bool>("_found");
            _returnValue = info.GetValue<int>("_returnValue");
            _returnGuidValue = info.GetValue<Guid>("_returnGuidValue");
            // The base state is restored after this class's fields, the reverse of OnGetState,
            // where the base writes first.
            base.OnSetState(info, mode);
        }

        /// <summary>
        /// Executes the single check selected by _type. One database object is created per call,
        /// and each case builds one command, runs it and sets the result fields; a few cases run a
        /// second query. A key with no matching case runs nothing and leaves every result at its
        /// initial value.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            // Every case shares this database object for building commands, binding parameters and
            // executing.
            SqlDatabase db = CPUtilities.CreateDatabase();
            // Initial capacity of 256 characters. The builder grows as needed, and the two-query
            // cases clear or replace it before their second query.
            StringBuilder sql = new StringBuilder(256);
            // Used by the cases whose SQL is a single string literal rather than built with
            // StringBuilder.
            string preSql = string.Empty;
            // Stays null when no case matches, so the Dispose at the end is skipped.
            DbCommand cmd = null;

            // C# string switches compare ordinally and with case sensitivity, so "Is_SubProject"
            // and "IS_SUBPROJECT" would be different keys.
            switch (_type)
            {

                case "IS_PRODUCTAVAILTOGUEST":
                    // The bit columns are compared with binary literals 0x1 and 0x0. The NOLOCK
                    // hint, like WITH (NOLOCK) in later queries, lets SQL Server read without
                    // shared locks, so a check can see rows from transactions that are not yet
                    // committed.
                    sql.Append("SELECT ProductId FROM Product (NOLOCK) WHERE AvailToGuest = 0x1 AND Deleted = 0x0 AND ProductId = @Code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    // Parameters are bound by name after the command is created. The text must use
                    // the same @ names for the values to reach the query.
                    db.AddInParameter(cmd, "@Code", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        // The using block closes the reader before break, so the command can be
                        // disposed at the end of the method.
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // Only existence matters: the first row sets Found, and any further
                            // rows are not read.
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "IS_HELPDESKMANAGER":
                    // The SQL is split across Append calls. Each fragment ends with a space so the
                    // words do not run together when the pieces are joined.
                    sql.Append("SELECT HelpdeskId ");
                    sql.Append("FROM   Helpdesk  WITH (NOLOCK) ");
                    sql.Append("WHERE  HelpdeskMgr = @Code AND Deleted = 0");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@Code", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "ACCESS_CHECK_FOR_RESOURCE":
                    // The two trailing NULL arguments are passed to the function literally. Only
                    // the resource and customer come from this command.
                    sql.Append("SELECT dbo.F_AccessCheckForResource(@ResourceId, @CustomerId, NULL, NULL)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@CustomerId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        // Convert.ToBoolean turns a numeric scalar into false for 0 and true for
                        // any other value, and a null result into false.
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;

                case "ACCESS_CHECK_FOR_CUSTOMER":
                    sql.Append("SELECT dbo.F_AccessCheckCustomer(@ResourceId, @CustomerId, 0)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@CustomerId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;

                case "ACCESS_CHECK_FOR_REQUEST":
                    // The alias "ret" lets the reader fetch the function result by name below. The
                    // function receives the request's own helpdesk and queue columns from the
                    // matched row.
                    sql.Append("SELECT dbo.F_IsReqAvail(@ResourceId,requestid,helpdeskid,queueid,0) AS ret FROM Request WITH (NOLOCK) WHERE RequestId=@RequestId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@RequestId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                                // ReturnValue keeps the raw function result, so a request that
                                // exists but returns 0 gives Found true with ReturnValue 0.
                                _returnValue = rdr.GetInt32("ret");
                            }
                        }
                    }
                    break;

                case "IS_CONTACT_AVAILABLE":
                    // The fixed 0 is the function's third argument, the same value the customer
                    // access check passes.
                    sql.Append("SELECT dbo.F_AccessCheckContact(@ResourceId, @ContactId, 0)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@ContactId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;

                case "IS_RESOURCE_AVAILABLE":
                    // The entity id is checked with the resource edit-access function, with 0 as
                    // its third argument.
                    sql.Append("SELECT dbo.F_AccessCheckResource_Edit(@ResourceId, @EntityId, 0)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@EntityId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;

                case "IS_REQUEST_AVAILABLE":
                    // Same SQL text and bindings as ACCESS_CHECK_FOR_CUSTOMER, so both keys
                    // produce the same Found for the same input.
                    sql.Append("SELECT dbo.F_AccessCheckCustomer(@ResourceId, @CustomerId, 0)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@CustomerId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;

                case "IS_UDFHISTORY_AVAILABLE":
                    // The parameter name @Entuty is spelled that way in both the SQL text and the
                    // AddInParameter call below; they must stay identical.
                    sql.Append("SELECT ITEMNAME FROM DBO.FT_GetAvailUDFItemList(@LoggedInUserId,@Entuty,@ProductId,@Language,@ITD,null)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(_code));
                    // _entity, _lang and _itd are bound as given; their defaults apply only if a
                    // factory leaves them unset.
                    db.AddInParameter(cmd, "@Entuty", DbType.String, _entity);
                    db.AddInParameter(cmd, "@ProductId", DbType.Guid, new Guid(_code2));
                    db.AddInParameter(cmd, "@Language", DbType.String, _lang);
                    db.AddInParameter(cmd, "@ITD", DbType.Boolean, _itd);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "IS_CUSTOMERDELETED":
                    sql.Append("SELECT CustomerId ");
                    sql.Append("FROM Customer  WITH (NOLOCK) ");
                    // This query matches only rows flagged deleted, so a missing customer and a
                    // live customer both give no row.
                    sql.Append("WHERE CustomerId = @Code AND Deleted = 0x1");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@Code", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "IS_HELPDESK_DELETED":
                    // SELECT 1 is enough because only the presence of a row is tested.
                    sql.Append("SELECT 1 FROM Helpdesk WITH (NOLOCK) WHERE HelpdeskId = @Code AND Deleted = 0x1");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@Code", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // Read's return value is assigned directly, so Found is false when no
                            // row comes back.
                            _found = rdr.Read();
                        }
                    }
                    break;

                case "IS_CUSTOMERENGAGEMENT_EXISTS":
                    // TOP 1 lets the server stop after the first non-deleted engagement, since
                    // only existence is needed.
                    sql.Append("SELECT TOP 1 EngagementId ");
                    sql.Append("FROM Engagement WITH (NOLOCK) ");
                    sql.Append("WHERE CustomerId = @Code AND Deleted = 0x0");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@Code", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "IS_VIEWREQUEST_AVAILABLE":
                    sql.Append("SELECT TOP 1 r.requestid ");
                    sql.Append("FROM Request r WITH (NOLOCK) ");
                    sql.Append("INNER JOIN Customer c WITH (NOLOCK) ON r.Customerid = c.CustomerId ");
                    // The availability function is evaluated for each candidate request of the
                    // customer, and a result above 0 counts as visible. TOP 1 lets the query stop
                    // at the first visible request.
                    sql.Append("WHERE r.Customerid = @Customerid AND dbo.F_IsReqAvail(@ResourceId,requestid,helpdeskid,queueid,0)>0 ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@Customerid", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "IS_RESOURCE_DEMAND_MANDATORY":
                    // Two columns are selected, but only ResDemandInfoMandatory decides Found
                    // here. Unlike the ENABLED case, this query has no Deleted filter.
                    sql.Append("SELECT EnableResDemandInfo, ResDemandInfoMandatory FROM RequestType WITH (NOLOCK) WHERE Code = @RequestTypeCode");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@RequestTypeCode", DbType.String, _code);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // && short-circuits, so GetBoolean is called only when a row was
                            // actually read.
                            if (rdr.Read() && rdr.GetBoolean("ResDemandInfoMandatory"))
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "IS_RESOURCE_DEMAND_ENABLED":
                    // The Deleted = 0x0 filter means a deleted request type yields no row and
                    // therefore false.
                    sql.Append("SELECT EnableResDemandInfo FROM RequestType WITH (NOLOCK) WHERE Code = @RequestTypeCode AND Deleted = 0x0");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@RequestTypeCode", DbType.String, _code);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read() && rdr.GetBoolean("EnableResDemandInfo"))
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "AUTO_NUMBERING_OPTION":
                    // One row per entity code is read; if several rows share the code, only the
                    // first returned is used.
                    sql.Append("SELECT AutoNumberingOption FROM AutoNumberingSetup WITH (NOLOCK) WHERE EntityCode = @EntityCode");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@EntityCode", DbType.String, _code);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                // Found and ReturnValue both come from the same byte column. For
                                // an option of 2, Found is true and ReturnValue is 2; for 0, Found
                                // is false and ReturnValue is 0.
                                _found = Convert.ToBoolean(rdr.GetValue("AutoNumberingOption"));
                                _returnValue = Convert.ToInt32(rdr.GetByte("AutoNumberingOption"));
                            }
                        }
                    }
                    break;
                case "HAS_REQUESTS":
                    // Holds the filter clause, which starts with its own WHERE (or a JOIN followed
                    // by WHERE) so that the shared AND conditions below can follow it.
                    StringBuilder joinstring = new StringBuilder(128);
                    // The entity code is upper-cased before each test, so "proj" and "PROJ" both
                    // choose the project branch. The tests are independent ifs over mutually
                    // exclusive values, so at most one appends text.
                    if (_entity.ToUpper() == "PROD")
                    {
                        joinstring.Append("WHERE\tr.Product = @EntityID ");
                    }
                    if (_entity.ToUpper() == "CUST")
                    {
                        joinstring.Append("WHERE\tr.CustomerId = @EntityID ");
                    }
                    if (_entity.ToUpper() == "CONT")
                    {
                        joinstring.Append("WHERE   r.Initiator = @EntityID ");
                    }
                    if (_entity.ToUpper() == "PROJ")
                    {
                        // Project requests are found through RequestEntity rows whose Action is
                        // 'R' and RequestEntityType is 'P', both compared after UPPER.
                        joinstring.Append("JOIN RequestEntity re WITH (NOLOCK) ON r.RequestId = re.Requestid AND UPPER(re.Action) = 'R' AND UPPER(re.RequestEntityType) = 'P' ");
                        joinstring.Append("WHERE\tre.EntityId = @EntityID ");
                    }

                    // The final text runs SELECT TOP 1 '1' FROM Request, then the entity filter,
                    // then the status and visibility conditions, joined in that order.
                    sql.Append("SELECT TOP 1 ");
                    sql.Append("\t\t'1' ");
                    sql.Append("FROM\tRequest r WITH (NOLOCK) ");
                    sql.Append(joinstring.ToString());
                    // Requests whose RequestStatus is NULL are not counted.
                    sql.Append("\t\tAND r.RequestStatus IS NOT NULL ");
                    // The visibility function runs per matching request with the caller's id. Only
                    // requests it rates above 0 count, so Found reflects requests that the caller
                    // can see.
                    sql.Append("\t\tAND dbo.F_ISREQAVAIL(@UserId, r.RequestId, r.HelpDeskId, r.QueueId, 0) > 0 ");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    // _code carries the resourceId argument and is bound as @UserId for the
                    // visibility function; _code2 is the entity id.
                    db.AddInParameter(cmd, "@UserId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@EntityId", DbType.Guid, new Guid(_code2));

                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "HAS_SLAPRODUCTS":

                    // Calls the product-profile stored procedure with fixed arguments. Only
                    // @ResOrCusId and @UserId come from the caller.
                    cmd = CPUtilities.GetStoredProcCommand(db, "GetProductsProfileCP");
                    db.AddInParameter(cmd, "@ResOrCusId", DbType.Guid, new Guid(_code));
                    // Guid.Empty is passed for the product and product category ids, and the
                    // values are sent to the procedure as given.
                    db.AddInParameter(cmd, "@ProductId", DbType.Guid, Guid.Empty);
                    db.AddInParameter(cmd, "@ProductCatId", DbType.Guid, Guid.Empty);
                    db.AddInParameter(cmd, "@bCheckVisible", DbType.Boolean, true);
                    db.AddInParameter(cmd, "@Type", DbType.String, "");
                    db.AddInParameter(cmd, "@Category", DbType.String, "CUS");
                    db.AddInParameter(cmd, "@bOpenReq", DbType.Boolean, true);
                    db.AddInParameter(cmd, "@UserId", DbType.Guid, new Guid(_code2));
                    // String output parameters need a declared size; 3 characters are reserved for
                    // @IsVisible. Found is decided by the rows returned, not by this output.
                    db.AddOutParameter(cmd, "@IsVisible", DbType.String, 3);

                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "IS_CONTACT":
                    // No Deleted condition is applied, so any Contact row with the id counts.
                    sql.Append("SELECT 1 FROM Contact WITH (NOLOCK) WHERE ContactId = @ContactId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ContactId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "ACCESS_CHECK":
                    // The four values are passed straight to the access function, and its scalar
                    // is converted to bool below.
                    sql.Append("SELECT dbo.F_AccessCheck(@ResourceId, @EntityId, @EntityType, @WorkgroupCheck)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@EntityId", DbType.Guid, new Guid(_code2));
                    db.AddInParameter(cmd, "@EntityType", DbType.String, _entityType);
                    // Turns the "true"/"false" text written by the AccessCheck factory back into a
                    // bool; any other text becomes false.
                    db.AddInParameter(cmd, "@WorkgroupCheck", DbType.Boolean, _code3 == "true" ? true : false);
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;

                case "IS_PROJECT_MANAGER_OR_CAN_CREATE_TASKS":
                    // The two-argument overload puts a project id in _code2, and the one-argument
                    // overload leaves it empty. The length test selects the query.
                    if (_code2.Length > 0)
                    {
                        // First half of the union: the resource is a manager of the given
                        // non-deleted project.
                        sql.Append("SELECT mm.ResourceId \n");
                        sql.Append(" FROM   ManageMember mm WITH (NOLOCK), \n");
                        sql.Append(" \t   Project p WITH (NOLOCK) \n");
                        sql.Append(" WHERE  mm.ResourceId = @ResourceId1 \n");
                        sql.Append(" \t   AND mm.ProjectId = @ProjectId1 \n");
                        sql.Append(" \t   AND p.Deleted = 0 \n");
                        sql.Append(" \t   AND p.ProjectId = mm.ProjectId \n");
                        sql.Append(" UNION  \n");
                        sql.Append(" SELECT cm.ResourceId \n");
                        sql.Append(" FROM   CoManageMember cm WITH (NOLOCK), \n");
                        sql.Append(" \t   Project p WITH (NOLOCK) \n");
                        sql.Append(" WHERE  cm.ResourceId = @ResourceId2 \n");
                        sql.Append(" \t   AND cm.ProjectId = @ProjectId2 \n");
                        sql.Append(" \t   AND p.Deleted = 0 \n");
                        sql.Append(" \t   AND p.ProjectId = cm.ProjectId \n");
                        // Second half: the resource is a co-manager of that non-deleted project,
                        // which counts only when the project allows co-managers to add tasks.
                        sql.Append(" \t   AND p.CoMgrAddNewTask = 1 \n");

                        cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                        // Each half of the union uses its own parameter names, so the same
                        // resource and project values are bound twice.
                        db.AddInParameter(cmd, "@ResourceId1", DbType.Guid, new Guid(_code));
                        db.AddInParameter(cmd, "@ProjectId1", DbType.Guid, new Guid(_code2));
                        db.AddInParameter(cmd, "@ResourceId2", DbType.Guid, new Guid(_code));
                        db.AddInParameter(cmd, "@ProjectId2", DbType.Guid, new Guid(_code2));
                    }
                    else
                    {
                        // Project-independent form: any non-deleted project the resource manages,
                        // or co-manages with CoMgrAddNewTask set. Both halves require an
                        // Engagement row for the project through the inner joins.
                        sql.Append("SELECT TOP 1 P.ProjectId \n");
                        sql.Append(" FROM   Project P WITH (NOLOCK) \n");
                        sql.Append(" \t   INNER JOIN ManageMember MM WITH (NOLOCK) \n");
                        sql.Append(" \t\t ON P.ProjectId = MM.ProjectId \n");
                        sql.Append(" \t\t\tAND MM.ResourceId = @ResourceId1 \n");
                        sql.Append(" \t   INNER JOIN Engagement E WITH (NOLOCK) \n");
                        sql.Append(" \t\t ON P.EngagementId = E.EngagementId \n");
                        sql.Append(" WHERE  P.Deleted = 0 \n");
                        sql.Append(" UNION  \n");
                        sql.Append(" SELECT TOP 1 P.ProjectId \n");
                        sql.Append(" FROM   Project P WITH (NOLOCK) \n");
                        sql.Append(" \t   INNER JOIN CoManageMember CM WITH (NOLOCK) \n");
                        sql.Append(" \t\t ON P.ProjectId = CM.ProjectId \n");
                        sql.Append(" \t\t\tAND P.CoMgrAddNewTask = 1 \n");
                        sql.Append(" \t\t\tAND CM.ResourceId = @ResourceId2 \n");
                        sql.Append(" \t   INNER JOIN Engagement E WITH (NOLOCK) \n");
                        sql.Append(" \t\t ON P.EngagementId = E.EngagementId \n");
                        sql.Append(" WHERE  P.Deleted = 0 \n");

                        cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                        db.AddInParameter(cmd, "@ResourceId1", DbType.Guid, new Guid(_code));
                        db.AddInParameter(cmd, "@ResourceId2", DbType.Guid, new Guid(_code));
                    }

                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "DISPLAY_UDF":
                    // Runs the UDF display stored procedure; the answer comes from its return
                    // value rather than from a result set.
                    cmd = CPUtilities.GetStoredProcCommand(db, "CheckUDFDisplay");
                    db.AddInParameter(cmd, "@Entity", DbType.String, _code2);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    // A parameter with ReturnValue direction receives the stored procedure's
                    // RETURN code once the command has executed.
                    db.AddParameter(cmd, "@ReturnVal", DbType.Int32, ParameterDirection.ReturnValue, string.Empty,
                        DataRowVersion.Default, DBNull.Value);
                    if (cmd != null)
                    {
                        // ExecuteScalar is used only to execute the procedure; its scalar is
                        // ignored.
                        db.ExecuteScalar(cmd);
                        // The return code is converted to bool, so a RETURN of 0 gives false and
                        // any other integer gives true.
                        _found = Convert.ToBoolean(db.GetParameterValue(cmd, "@ReturnVal"));
                    }
                    break;

                case "Is_Allow_PrjResourceRequest":
                    // The inner join to BillingOfficeInvoiceDefaults, together with the
                    // restricttaskassignments condition, yields no row unless the billing office
                    // restricts task assignments.
                    sql.Append("SELECT e.AllowPrjResourceRequest FROM Engagement e  WITH (NOLOCK) inner join BillingOfficeInvoiceDefaults bo  WITH (NOLOCK) ");
                    sql.Append(" on e.billingofficeid = bo.billingofficeid WHERE e.EngagementId = @engagementId AND ");
                    sql.Append(" bo.restricttaskassignments=cast( 1 as bit) and e.deleted= cast( 0 as bit) ");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@engagementId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                // Found takes the flag's value instead of true, so an existing row
                                // with the flag clear still gives false.
                                _found = rdr.GetBoolean("AllowPrjResourceRequest");
                            }
                        }
                    }
                    break;

                case "Can_Create_ResourceRequest":
                    // The table function is called with fixed literal arguments apart from the
                    // resource and project. TOP 1 1 only tests whether it yields anything.
                    sql.Append(" SELECT TOP 1 1 FROM [dbo].[FT_GetResourceRequestProjects](@ResourceId, '00000000-0000-0000-0000-000000000000', '00000000-0000-0000-0000-000000000000',@ProjectId, '%', '', 1) p ");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    // @ResourceId takes _code2 and @ProjectId takes _code, matching the order in
                    // which CanCreateResourceRequest stores project and resource.
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code2));
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "Is_Allow_ProjectOveride":
                    // Uses an old-style comma join between Engagement and Project, filtered in the
                    // WHERE clause.
                    sql.Append("Select E.AllowProjectOveride From Engagement E  WITH (NOLOCK), Project P ");
                    sql.Append("WITH (NOLOCK) Where P.EngagementID=E.EngagementID AND P.ProjectID=@projectId");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                // The value is taken from the engagement that owns the project.
                                _found = rdr.GetBoolean("AllowProjectOveride");
                            }
                        }
                    }
                    break;
                case "Is_SubProject":
                    // Looks the id up as a child (SubProjectId); Has_SubProject looks it up as a
                    // parent.
                    sql.Append("SELECT 1 FROM SubProject WITH (NOLOCK) WHERE SubProjectId = @projectId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Has_ProjectComanageMember_EditAccess":
                    // Reads the EditAccess flag of the co-manage row matching both ids.
                    sql.Append("SELECT EditAccess From ProjectComanageMember WITH (NOLOCK) WHERE ProjectId=@projectId AND ResourceId=@ResourceId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                // An existing row with EditAccess clear gives false, the same as
                                // no row.
                                _found = rdr.GetBoolean("EditAccess");
                            }
                        }
                    }
                    break;
                case "Has_Project_ViewAccess":
                    // The project and resource go to the project access function with 0 as its
                    // third argument.
                    sql.Append("Select dbo.F_AccessCheckProject(@projectId,@resourceId,0)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;
                case "Can_View_BudgetReports":
                    // First union branch: a role the resource holds grants the fixed budget report
                    // identifier, and the project has a non-deleted budget.
                    sql.Append("SELECT 1 FROM ReportDefinitionDescription RDD WITH (NOLOCK) INNER JOIN multipurposeroles MPR WITH (NOLOCK) ON ");
                    sql.Append("MPR.Id=RDD.ReportIdentifier AND RDD.ReportIdentifier='{4EB4EA94-AB7A-4656-87DF-2774A403545C}' ");
                    sql.Append("AND EXISTS(SELECT TOP 1 1 FROM Budget WITH (NOLOCK) WHERE ProjectId=@projectId AND Deleted = 0) ");
                    sql.Append("INNER JOIN resourcerole RR WITH (NOLOCK) ON MPR.RoleId = RR.RoleId AND RR.resourceid=@resourceId ");
                    // Second branch: the same report is granted to the resource directly, with the
                    // same budget condition.
                    sql.Append("UNION ");
                    sql.Append("SELECT 1 FROM ReportDefinitionDescription RDD WITH (NOLOCK) INNER JOIN MultiPurposeResource MP WITH (NOLOCK) ");
                    sql.Append("ON MP.Id=RDD.ReportIdentifier AND RDD.ReportIdentifier='{4EB4EA94-AB7A-4656-87DF-2774A403545C}' ");
                    sql.Append("AND MP.resourceid = @resourceId2 AND EXISTS(SELECT TOP 1 1 FROM Budget WITH (NOLOCK) WHERE ProjectId=@projectId2 AND Deleted = 0) ");
                    sql.Append("UNION ");
                    // Third and fourth branches test two other fixed report identifiers, by role
                    // and then directly, with no budget condition.
                    sql.Append("SELECT 1 FROM ReportDefinitionDescription RDD WITH (NOLOCK) INNER JOIN multipurposeroles MPR WITH (NOLOCK) ON ");
                    sql.Append("MPR.Id=RDD.ReportIdentifier AND RDD.ReportIdentifier IN('{3AD43D64-1035-4D07-9609-5440BF9E67E9}', ");
                    sql.Append("'{76C06A32-5A43-4193-8979-E4239158707F}') INNER JOIN resourcerole RR WITH (NOLOCK) ");
                    sql.Append("ON MPR.RoleId = RR.RoleId AND RR.resourceid=@resourceId3 ");
                    sql.Append("UNION ");
                    sql.Append("SELECT 1 FROM ReportDefinitionDescription RDD WITH (NOLOCK) INNER JOIN MultiPurposeResource MP WITH (NOLOCK) ");
                    sql.Append("ON MP.Id=RDD.ReportIdentifier AND RDD.ReportIdentifier IN('{3AD43D64-1035-4D07-9609-5440BF9E67E9}', ");
                    sql.Append("'{76C06A32-5A43-4193-8979-E4239158707F}') AND MP.resourceid=@resourceId4 ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    // Each placeholder has its own name, so the project id is bound twice and the
                    // resource id four times.
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code2));
                    db.AddInParameter(cmd, "@resourceId2", DbType.Guid, new Guid(_code2));
                    db.AddInParameter(cmd, "@projectId2", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@resourceId3", DbType.Guid, new Guid(_code2));
                    db.AddInParameter(cmd, "@resourceId4", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Has_Project_FiscalRollup":
                    // Only the existence of a ProjectFiscalOffice row for the project matters.
                    sql.Append("SELECT  TOP 1 1 FROM  ProjectFiscalOffice po WITH (NOLOCK) WHERE po.ProjectId=@projectId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Is_Entity_Exist":
                    // The entity name picks the table. Names are matched case-sensitively, and
                    // only these two are handled.
                    switch (_entity)
                    {
                        case "Competitors":
                            sql.Append("SELECT 1 FROM Competitors WITH (NOLOCK) WHERE Deleted=0 AND CompetitorId=@code");
                            break;
                        case "portfolioitems":
                            sql.Append("select 1 FROM portfolioitems WITH (NOLOCK) where deleted=0 and portfolioitemid=@code");
                            break;
                    }
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@code", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Allow_Edit_Budget":
                    sql.Append("SELECT AllowEditTo FROM BudgetAvailableTo WITH (NOLOCK) WHERE ResourceId=@resourceId AND BudgetId=@budgetId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@budgetId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                // GetBoolean(0) reads the first selected column, AllowEditTo. No
                                // row leaves Found false.
                                _found = rdr.GetBoolean(0);
                            }
                        }
                    }
                    break;
                case "Allow_View_Budget":
                    // Same lookup as Allow_Edit_Budget, reading AllowViewTo instead.
                    sql.Append("SELECT AllowViewTo FROM BudgetAvailableTo WITH (NOLOCK) WHERE ResourceId=@resourceId AND BudgetId=@budgetId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@budgetId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = rdr.GetBoolean(0);
                            }
                        }
                    }
                    break;
                case "Project_Has_Tasks":
                    // Top 1 is enough since only the existence of a non-deleted task matters.
                    sql.Append("SELECT Top 1 TaskId FROM Tasks WITH (NOLOCK) WHERE ProjectId=@projectId AND Deleted=0");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Project_Has_Assignments":
                    //Check if any tasks has resources
                    preSql = "SELECT TOP 1 1 \r\n" +
                              "FROM TaskAssignment ta WITH (NOLOCK) \r\n" +
                              "INNER JOIN Tasks t  WITH (NOLOCK) ON t.TaskId = ta.TaskId AND t.Draft = t.Deleted AND t.Draft = ta.Deleted\r\n" +
                              "WHERE ta.ProjectId = @ProjectId ";

                    // The join keeps assignments whose task Draft, task Deleted and assignment
                    // Deleted flags are equal. A live task and live assignment, all 0, count; a
                    // task that is deleted but not draft, Deleted 1 and Draft 0, does not.
                    cmd = CPUtilities.GetSqlStringCommand(db, preSql);
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "Project_Has_OpenTask":
                    // Deleted = Draft keeps tasks whose two flags match. OpenTask = 0x01 then
                    // requires the task to be open.
                    preSql = "SELECT TOP 1 1 FROM Tasks WITH (NOLOCK) WHERE ProjectId = @ProjectId AND Deleted = Draft AND " +
                             "OpenTask = 0x01";

                    cmd = CPUtilities.GetSqlStringCommand(db, preSql);
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Project_Has_Dependency":
                    // @ProjectId appears twice in this text under one name, so a single binding
                    // supplies both uses.
                    preSql = "SELECT TOP 1 1 FROM ProjectTaskDependencies WITH (NOLOCK) WHERE ProjectId = @ProjectId OR ParentProjectId = @ProjectId";

                    cmd = CPUtilities.GetSqlStringCommand(db, preSql);
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Project_Is_Linked_To_MSP":
                    // Found requires a non-deleted project row that has MSP_ProjectID set.
                    preSql = "SELECT TOP 1 1 FROM Project WITH (NOLOCK) WHERE ProjectId = @ProjectId AND Deleted=0 AND MSP_ProjectID IS NOT NULL";

                    cmd = CPUtilities.GetSqlStringCommand(db, preSql);
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Project_Has_ResourceRestriction":
                    // Verbatim string; its line breaks and indentation are sent as whitespace and
                    // do not change the query. The chain Project, Engagement,
                    // BillingOfficeInvoiceDefaults decides the restriction.
                    preSql = @"SELECT TOP 1 1 FROM Project p WITH (NOLOCK) 
			                                       INNER JOIN Engagement e WITH (NOLOCK) 
					                                    ON p.EngagementId = e.EngagementId
			                                       INNER JOIN BillingOfficeInvoiceDefaults bod WITH (NOLOCK) 
					                                    ON e.BillingOfficeId = bod.BillingOfficeId
			                                       WHERE p.ProjectId = @ProjectId AND p.Deleted = 0x00
                                                        AND bod.RestrictTaskAssignments = 0x01";

                    cmd = CPUtilities.GetSqlStringCommand(db, preSql);
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Billing_Office_ResourceRestriction":
                    // Same restriction chain as the project variant, starting at the engagement.
                    preSql = @"SELECT TOP 1 1 FROM Engagement e WITH (NOLOCK) 
			                                       INNER JOIN BillingOfficeInvoiceDefaults bod WITH (NOLOCK) 
					                                    ON e.BillingOfficeId = bod.BillingOfficeId
			                                       WHERE e.EngagementId = @EngagementId 
                                                        AND bod.RestrictTaskAssignments = 0x01";

                    cmd = CPUtilities.GetSqlStringCommand(db, preSql);
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Has_BillTime_Expense":
                    sql.Append("SELECT Top 1 TaskId FROM Tasks WITH (NOLOCK) WHERE ProjectId=@projectId AND Deleted=0");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    db.AddOutParameter(cmd, "@flag", DbType.Boolean, 1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = Convert.ToBoolean(db.GetParameterValue(cmd, "@flag"));
                            }
                        }
                    }
                    break;
                case "Has_Locked_Materials":
                    // DISTINCT collapses the materials to one row per project; only whether a row
                    // exists is used.
                    sql.Append("SELECT DISTINCT ProjectID FROM Materials  WITH (NOLOCK) WHERE Deleted = 0 AND Exported = 1 AND ProjectID = @projectId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Has_Materials":
                    // Drops the Exported condition of Has_Locked_Materials, so any non-deleted
                    // material counts.
                    sql.Append("SELECT DISTINCT ProjectID FROM Materials  WITH (NOLOCK) WHERE Deleted = 0 AND ProjectID = @projectId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Has_TimeExpense":
                    // Runs the CheckProjForDeletion stored procedure. Its answer comes back
                    // through the @flag output parameter, declared as a 1-byte Boolean.
                    cmd = CPUtilities.GetStoredProcCommand(db, "CheckProjForDeletion");
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    db.AddOutParameter(cmd, "@flag", DbType.Boolean, 1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // The output value is converted with Convert.ToBoolean, so a returned
                            // 1 gives true.
                            _found = Convert.ToBoolean(db.GetParameterValue(cmd, "@flag"));
                        }
                    }
                    break;
                case "Is_Allow_TaskResourceRequest":
                    // The subquery picks the engagement of the project. A missing project makes
                    // the subquery NULL, so no engagement matches and Found stays false.
                    sql.Append("SELECT AllowTaskResourceRequest FROM Engagement  WITH (NOLOCK) ");
                    sql.Append("WHERE EngagementId = (SELECT EngagementId FROM Project  WITH (NOLOCK) WHERE ProjectId=@projectId)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = rdr.GetBoolean(0);
                            }
                        }
                    }
                    break;
                case "Is_Valid_TaskLevel":
                    // The query returns the length of the task's OBS value plus 38. For an OBS of
                    // 850 characters that is 888, which passes the limit of 900 below; 870
                    // characters give 908, which fails.
                    sql.Append("SELECT LEN(OBS)+38 FROM Tasks WITH (NOLOCK) WHERE TaskId=@taskId AND Deleted=0x0");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@taskId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // Both conditions are needed: a row must exist, and its first column
                            // must be at most 900.
                            if (rdr.Read() && rdr.GetInt32(0) <= 900)
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "Get_REQUESTNUMBER":
                    // Reads the request number by request id; m_GuidParam1 is bound directly as a
                    // Guid.
                    sql.Append("SELECT RequestNum FROM Request WITH (NOLOCK) WHERE RequestId = @RequestId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@RequestId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                // A NULL RequestNum becomes the empty string, the same as when no
                                // row is read.
                                if (!rdr.IsDBNull(0))
                                {
                                    _returnString = rdr.GetString(0);
                                }
                                else
                                {
                                    _returnString = string.Empty;
                                }
                            }
                        }
                    }
                    break;

                case "GET_REQUESTTEMPLATENAME":
                    // Same pattern as Get_REQUESTNUMBER against RequestTemplateSettings.
                    sql.Append("SELECT TemplateName FROM RequestTemplateSettings WITH (NOLOCK) WHERE RequestTemplateId = @RequestTemplateId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                if (!rdr.IsDBNull(0))
                                {
                                    _returnString = rdr.GetString(0);
                                }
                                else
                                {
                                    _returnString = string.Empty;
                                }
                            }
                        }
                    }
                    break;
                case "GET_CUSTOMERID":
                    // Reads the engagement's CustomerId; the value is returned as text rather than
                    // as a Guid.
                    sql.Append("SELECT CustomerId FROM Engagement WITH (NOLOCK) WHERE EngagementId = @EngagementId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                if (!rdr.IsDBNull(0))
                                {
                                    // The Guid column is turned into text with Guid.ToString().
                                    _returnString = rdr.GetGuid(0).ToString();
                                }
                                else
                                {
                                    _returnString = string.Empty;
                                }
                            }
                        }
                    }
                    break;

                case "Get_CostRateToUse":
                    // The engagement's billing office supplies costRateToUse.
                    sql.Append("Select costRateToUse From BillingOffice bo WITH (NOLOCK) Inner Join Engagement e WITH (NOLOCK) ");
                    sql.Append("On bo.BillingOfficeId = e.BillingOfficeId Where e.EngagementId = @engagementId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@engagementId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                // Found takes the column's value, so a false value and a missing
                                // row look the same.
                                _found = rdr.GetBoolean(0);
                            }
                        }
                    }
                    break;
                case "Has_Engagement_Access":
                    // The resource and engagement go to the engagement access function with 0 as
                    // its third argument.
                    sql.Append("Select dbo.F_AccessCheckEngagement(@resourceId,@engagementId, 0)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@engagementId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;
                case "Has_NonCommitted_Invoice":
                    // The id and the type letter go to the invoice function unchanged; its scalar
                    // becomes Found.
                    sql.Append("SELECT dbo.F_EngHasNonCommitedInvoice(@itemId,@type)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@itemId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@type", DbType.String, _code2);
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;
                case "Is_Project_Dependent":
                    // Found is the dependency function's scalar for the project, converted to
                    // bool.
                    sql.Append("SELECT [dbo].[F_CheckProjectIsDependent](@projectId)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;
                case "Is_CoManager":
                    // The answer comes from the @IsCoManager output parameter, not from a result
                    // set.
                    cmd = CPUtilities.GetStoredProcCommand(db, "IsCoManager");
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code2));
                    db.AddOutParameter(cmd, "@IsCoManager", DbType.Boolean, 1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // The output is converted to bool, so a returned 1 gives true.
                            _found = Convert.ToBoolean(db.GetParameterValue(cmd, "@IsCoManager"));
                        }
                    }
                    break;

                case "Has_SubProject":
                    // Looks the id up as a parent project (ProjectId); Is_SubProject looks it up
                    // as a child.
                    sql.Append("SELECT TOP 1 SubProjectId FROM SubProject  WITH (NOLOCK) WHERE ProjectId = @projectId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Is_Updating_ProjectDependency":
                    // The answer comes from the @UpdatingProjectDependency output parameter,
                    // declared as a 1-byte Boolean.
                    cmd = CPUtilities.GetStoredProcCommand(db, "IsUpdatingProjectDependency");
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, new Guid(_code));
                    db.AddOutParameter(cmd, "@UpdatingProjectDependency", DbType.Boolean, 1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            _found = Convert.ToBoolean(db.GetParameterValue(cmd, "@UpdatingProjectDependency"));
                        }
                    }
                    break;
                case "Check_Load_AllocationSheet":
                    // Found is the load allocation sheet function's scalar for the project and
                    // resource pair.
                    sql.Append("SELECT [dbo].[F_CheckLoadAllocationSheet](@projectId, @resourceId)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;
                case "Is_Project_Available":
                    // Found is the project availability function's scalar for the project and
                    // resource pair.
                    sql.Append("SELECT [dbo].[F_IsProjectAvailable](@projectId, @resourceId)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;
                case "Is_Task_Assigned":
                    // COUNT returns exactly one row even when nothing matches, so the scalar is
                    // never null here.
                    sql.Append("SELECT Count(1) As AssignmentCount From TaskAssignment WITH (NOLOCK) Where ProjectId=@projectId And ResourceId=@resourceId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code2));
                    if (cmd != null)
                    {
                        // A count of 0 converts to false and any positive count to true; 1 and 3
                        // both give true.
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;
                case "Can_View_Portfolio":
                    // The portfolio id is read from _code3, where CanViewPortfolio stores it, and
                    // 0 is passed as the third argument.
                    sql.Append("SELECT [dbo].[F_AccessCheckPortfolio](@resourceId, @entityid,0)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@entityid", DbType.Guid, new Guid(_code3));
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;
                case "Allow_SoftBooking":
                    // Found is the soft booking function's scalar for the entity and level,
                    // converted to bool.
                    sql.Append("SELECT [dbo].[F_AllowSoftBooking](@entityId, @level)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@entityId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@level", DbType.String, _code2);
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;
                case "Has_ProjectTeam":
                    // First step: does the project's non-deleted row belong to an engagement with
                    // AllowPrjResourceRequest = 1?
                    sql.Append("SELECT TOP 1 EngagementId FROM Engagement WITH (NOLOCK) WHERE EngagementId = ");
                    sql.Append("(SELECT EngagementId FROM Project WITH (NOLOCK) WHERE ProjectId=@projectId AND Deleted=0) ");
                    sql.Append("AND AllowPrjResourceRequest=1");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                    // Only when that first query returns a row does the second query run;
                    // otherwise Found stays false.
                    using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {
                        if (rdr.Read())
                        {
                            // A fresh builder and command are made for the second query because
                            // the first command's text and parameters cannot be reused.
                            sql = new StringBuilder();
                            sql.Append("SELECT Top 1 ProjectTeamId FROM ProjectTeam  WITH (NOLOCK) WHERE ProjectId=@projectId AND Deleted = 0");
                            // cmd now refers to the team query, so the Dispose at the end of the
                            // method applies to this command.
                            cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                            db.AddInParameter(cmd, "@projectId", DbType.Guid, new Guid(_code));
                            using (CPSafeDataReader rrdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                if (rrdr.Read())
                                {
                                    _found = true;
                                }
                            }
                        }
                    }
                    break;

                case "HasUnassignedUdfs":
                    // Every entity except Engagement, compared without regard to case, takes its
                    // UDF definitions from titledefinition. Engagement takes its definitions from
                    // EngagementCodes scoped to a billing office.
                    if (!_code.Equals("Engagement", StringComparison.InvariantCultureIgnoreCase))
                    {
                        sql.Append("SELECT cp.field ");
                        sql.Append("FROM   titledefinition tdf WITH (nolock) ");
                        sql.Append("       INNER JOIN cpmetadata cp WITH (nolock) ");
                        // UDF metadata rows are linked to definitions by concatenating entity and
                        // field, matching the stored item key.
                        sql.Append("         ON tdf.item = cp.entity + cp.field ");
                        sql.Append("       INNER JOIN udfuiformat uf WITH (nolock) ");
                        sql.Append("         ON cp.entity = uf.entity ");
                        sql.Append("       LEFT OUTER JOIN udflayout u ");
                        sql.Append("         ON tdf.item = u.entity + u.field ");
                        sql.Append("            AND u.udfuiformatid = uf.udfuiformatid ");
                        // The definition type is built from the entity name: for an entity
                        // "Project" the query accepts types "ProjectCode" and "ProjectText".
                        sql.Append("WHERE  tdf.titledefinitiontype IN ( @Entity + 'Code', @Entity + 'Text' ) ");
                        sql.Append("       AND tdf.unused = 0 ");
                        sql.Append("       AND cp.hidden = 0 ");
                        // A UDF counts as unassigned when the left join finds no layout row for it
                        // in this UI format, or when its layout row carries the literal section id
                        // compared here.
                        sql.Append("       AND ( u.entity IS NULL ");
                        sql.Append("              OR u.sectionid = '00000000-0000-0000-0000-000000000000' ) ");
                        sql.Append("       AND cp.entity = @Entity ");
                        sql.Append("       AND uf.uiformatname = @UiFormatName ");
                    }
                    else
                    {
                        sql.Append("SELECT cp.field ");
                        sql.Append("FROM   EngagementCodes tdf WITH (nolock) ");
                        sql.Append("       INNER JOIN cpmetadata cp WITH (nolock) ");
                        // Engagement codes are linked to metadata by comparing EngagementCodeId
                        // with entity plus field.
                        sql.Append("         ON tdf.EngagementCodeId = cp.entity + cp.field ");
                        sql.Append("       INNER JOIN udfuiformat uf WITH (nolock) ");
                        sql.Append("         ON cp.entity = uf.entity ");
                        sql.Append("       LEFT OUTER JOIN udflayout u ");
                        sql.Append("         ON tdf.EngagementCodeId = u.entity + u.field ");
                        sql.Append("            AND u.udfuiformatid = uf.udfuiformatid ");
                        // Restricts the engagement codes to one billing office, supplied through
                        // @BillingOfficeId below.
                        sql.Append("WHERE  tdf.BillingOfficeId = @BillingOfficeId ");
                        sql.Append("\t   AND tdf.unused = 0 ");
                        sql.Append("       AND cp.hidden = 0 ");
                        sql.Append("       AND ( u.entity IS NULL ");
                        sql.Append("              OR u.sectionid = '00000000-0000-0000-0000-000000000000' ) ");
                        sql.Append("       AND cp.entity = @Entity ");
                        sql.Append("       AND uf.uiformatname = @UiFormatName ");
                    }

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    // @Entity and @UiFormatName are bound for both query texts; each text refers
                    // to both.
                    db.AddInParameter(cmd, "@Entity", DbType.String, _code);
                    db.AddInParameter(cmd, "@UiFormatName", DbType.String, _code2);
                    // @BillingOfficeId is added only for Engagement, because only that query text
                    // refers to it.
                    if (_code.Equals("Engagement", StringComparison.InvariantCultureIgnoreCase))
                    {
                        db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, Guid.Parse(_code3));
                    }
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "Are_UIAdditionalFields_Set":
                    // Takes no parameters. Any single row in the table makes Found true.
                    sql.Append("SELECT TOP 1 1 FROM UIAdditionalEntityFields WITH (NOLOCK)");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "CheckIfCanUnassign":
                    // _code2 is parsed with Convert.ToDateTime using the current culture.
                    // Malformed text throws FormatException.
                    DateTime effectiveDate = Convert.ToDateTime(_code2);
                    // Rebuilds the date from year, month and day so that any time part is
                    // discarded before it is compared or bound.
                    effectiveDate = new DateTime(effectiveDate.Year, effectiveDate.Month, effectiveDate.Day);
                    // History rows for the resource up to the effective date, newest first by
                    // effective date and then by creation time. The dateless column is exposed as
                    // effectivedate, and the raw value is used for ordering.
                    sql.Append("select WorkgroupHistoryMemberType, dbo.F_DropTime(EffectiveDate) as effectivedate, effectivedate as effdateorder, Updated ");
                    sql.Append("from WorkgroupHistoryMember with(nolock) where ResourceId = @ResourceId ");
                    // F_DropTime is applied to both sides so that rows on the same day as the
                    // requested date are included.
                    sql.Append("and dbo.F_Droptime(EffectiveDate)<= dbo.F_DropTime(@EffectiveDate) order by effdateorder desc, CreatedOn desc");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    // The resource text is parsed with new Guid, so malformed text throws
                    // FormatException.
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    db.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate.Date);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // The first Read moves to the newest row. If one exists, the while
                            // loop keeps advancing while rows are dated on or before today and
                            // have Updated = 0, and stops at the first row that fails either test
                            // or when rows run out.
                            if (rdr.Read())
                            {
                                while (rdr.Read() && rdr.GetDateTime("EffectiveDate") <= DateTime.Today && Convert.ToInt32(rdr.GetBoolean("Updated")) == 0);

                            }
                            // This Read moves one row further. The checks below use that row, and
                            // the else branch runs when no row remains at this point.
                            if (rdr.Read())
                            {
                                // Only a history row of type "del" can lead to AlreadyUnassigned.
                                if (rdr.GetString("WorkgroupHistoryMemberType") == "del")
                                {
                                    // Inside this branch the type is already "del".
                                    // AlreadyUnassigned is therefore set when the requested date
                                    // is later than the row's date, or when the row's Updated
                                    // value is not 1.
                                    if (effectiveDate > rdr.GetDateTime("effectiveDate") || rdr.GetString("WorkgroupHistoryMemberType") != "del" || rdr.GetInt32("Updated") != 1)
                                    {
                                        _found = true;
                                        _returnValue = (int)CheckIfCanUnassignResult.AlreadyUnassigned;
                                    }
                                }
                                // Clearing Length empties the builder, so the follow-up query
                                // starts from an empty text.
                                sql.Length = 0;
                                sql.Append("select top 1 dbo.F_Droptime(effectiveDate) as effectiveDate ");
                                sql.Append("from workgroupHistoryMember with(nolock) where resourceid=@ResourceId ");
                                // Looks for a row of type 'trf' or 'act' with Updated = 1 and a
                                // date after the requested one. Finding one overrides any earlier
                                // result with EffectiveDateBeforeRetiredOrDeleteDate.
                                sql.Append("and Updated=0x1 and WorkgroupHistoryMemberType in('trf','act') and dbo.F_Droptime(EffectiveDate) > dbo.F_Droptime(@EffectiveDate) ");
                                sql.Append("order by effectivedate desc ");

                                cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                                db.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate.Date);
                                // The new command replaces cmd, so the Dispose at the end of the
                                // method applies to this one.
                                using (CPSafeDataReader rdrn = new CPSafeDataReader(db.ExecuteReader(cmd)))
                                {
                                    if (rdrn.Read())
                                    {
                                        _found = true;
                                        _returnValue = (int)CheckIfCanUnassignResult.EffectiveDateBeforeRetiredOrDeleteDate;
                                    }
                                }
                            }
                            else
                            {
                                // Reached when the main reader has no row at the position checked
                                // above. If the resource has any history row at all, the result is
                                // NotThroughClientAdministrator.
                                cmd = CPUtilities.GetSqlStringCommand(db, "select top 1 Updated from WorkgroupHistoryMember with(nolock) where ResourceId = @ResourceId ");
                                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));

                                using (CPSafeDataReader rdrn = new CPSafeDataReader(db.ExecuteReader(cmd)))
                                {
                                    if (rdrn.Read())
                                    {
                                        _found = true;
                                        _returnValue = (int)CheckIfCanUnassignResult.NotThroughClientAdministrator;
                                    }
                                }
                            }
                        }
                    }
                    break;

                case "CheckIfApprover":
                    // Resets both outputs, so an approver check reports Found false and
                    // ReturnValue -1 unless some output equals 1.
                    _found = false;
                    _returnValue = -1;
                    // The stored procedure reports each approver or manager role through its own
                    // output parameter.
                    cmd = CPUtilities.GetStoredProcCommand(db, "CheckIfApprover");
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    // Each role flag is an Int16 output parameter; size 0 is passed because
                    // numeric parameters do not need a declared size.
                    db.AddOutParameter(cmd, "@engtimeApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@engalttimeApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@prjManager", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@engexpApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@engaltexpApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@prjtimeApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@prjalttimeApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@restimeApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@resexpApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@nonprjtimeApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@engManager", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@invseclvlApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@boseclvlApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@salesRep", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@nonprjalttimeApprover", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@thresholdExpId", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@heldeskMgr", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@ipimetricassign", DbType.Int16, 0);
                    db.AddOutParameter(cmd, "@reportsTo", DbType.Int16, 0);
                    // ExecuteNonQuery runs the procedure. Output parameter values can be read once
                    // it returns.
                    db.ExecuteNonQuery(cmd);
                    // Walks the command's parameter collection in order, skipping anything that is
                    // not an Output parameter, and stops at the first flag equal to 1.
                    for (int i = 0; i < cmd.Parameters.Count; i++)
                    {
                        // ReturnValue is the index within cmd.Parameters, which also counts
                        // @ResourceId, added first. If only these parameters are present and only
                        // @prjManager comes back 1, i is 3. If @engtimeApprover and @reportsTo are
                        // both 1, i is 1, because the loop stops at the first hit.
                        if (cmd.Parameters[i].Direction == ParameterDirection.Output && Convert.ToInt16(cmd.Parameters[i].Value) == 1)
                        {
                            _found = true;
                            _returnValue = i;
                            break;
                        }
                    }
                    break;

                case "IsSecondLevelInvoiceApprover":
                    // Three sources are combined with UNION: billing office invoice defaults,
                    // without a Deleted filter, then the engagement's second-level approver, then
                    // its delegate, both limited to non-deleted billable engagements.
                    sql.Append("SELECT SecondLevelApprover FROM BillingOfficeInvoiceDefaults with(nolock) WHERE SecondLevelApprover = @ResourceId ");
                    sql.Append("UNION ");
                    sql.Append("SELECT SecondLevelApprover FROM Engagement with(nolock) WHERE SecondLevelApprover = @ResourceId AND Deleted = 0x0 AND Billable = 0x1 ");
                    sql.Append("UNION ");
                    sql.Append("SELECT DelegateSLInvoiceApproverId FROM Engagement with(nolock) WHERE DelegateSLInvoiceApproverId = @ResourceId AND Deleted = 0x0 AND Billable = 0x1 ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "IsResourceInvoiceApprover":
                    // Billing manager or delegate invoice approver on engagements that are not
                    // deleted, are billable and have a status other than 'F'.
                    sql.Append("SELECT BillingManagerId FROM Engagement with(nolock) WHERE BillingManagerId = @ResourceId and Deleted = 0x0 and Billable = 0x1 and EngagementStatus != 'F' ");
                    sql.Append("UNION ");
                    sql.Append("SELECT DelegateInvoiceApproverId FROM Engagement with(nolock) WHERE DelegateInvoiceApproverId = @ResourceId AND Deleted = 0x0 AND Billable = 0x1 and EngagementStatus != 'F' ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "IsProjectManager":
                    // Membership in either manager table is enough; no project condition is
                    // applied.
                    sql.Append("SELECT ResourceId FROM ManageMember with(nolock) WHERE ResourceId = @ResourceId  ");
                    sql.Append("UNION ");
                    sql.Append("SELECT ResourceId FROM CoManageMember with(nolock) WHERE ResourceId = @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "IsExpenseApprover":
                    // Each half keeps TOP 1 because only existence matters. The join to Resources
                    // ignores approval rows whose resource is deleted.
                    sql.Append("SELECT TOP 1 1 FROM ResourceApproval ra with(nolock) ");
                    sql.Append("INNER JOIN Resources r with(nolock) ON ra.ResourceId = r.ResourceId AND r.Deleted = 0x0 ");
                    sql.Append("WHERE ra.ExpenseApproverId =@ResourceId ");
                    sql.Append("UNION ");
                    sql.Append("SELECT TOP 1 1 FROM ResourceApproval ra with(nolock) ");
                    sql.Append("INNER JOIN Resources r with(nolock) ON ra.ResourceId = r.ResourceId AND r.Deleted = 0x0 ");
                    sql.Append("WHERE ra.DelegateExpenseApproverId = @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "IsTimeApprover":
                    // Same structure as the expense approver query, using the time approver
                    // columns.
                    sql.Append("SELECT TOP 1 1 FROM ResourceApproval ra with(nolock) ");
                    sql.Append("INNER JOIN Resources r with(nolock) ON ra.ResourceId = r.ResourceId AND r.Deleted = 0x0 ");
                    sql.Append("WHERE ra.TimeApproverId =@ResourceId ");
                    sql.Append("UNION ");
                    sql.Append("SELECT TOP 1 1 FROM ResourceApproval ra with(nolock) ");
                    sql.Append("INNER JOIN Resources r with(nolock) ON ra.ResourceId = r.ResourceId AND r.Deleted = 0x0 ");
                    sql.Append("WHERE ra.DelegateTimeApproverId = @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(_code));
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "GETEXCHANGERATE":
                    // The exchange rate is read from the @ExchangeRate output parameter rather
                    // than from a result set.
                    cmd = CPUtilities.GetStoredProcCommand(db, "GetExchangeRate");
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, m_resourceId);
                    db.AddInParameter(cmd, "@FromCurrency", DbType.String, m_fromCurrency);
                    db.AddInParameter(cmd, "@ToCurrency", DbType.String, m_toCurrency);
                    // Bound as DbType.Date, so only the date part of m_expensedate is sent.
                    db.AddInParameter(cmd, "@ExpenseDate", DbType.Date, m_expensedate);
                    // The rate comes back as a Double and is converted to decimal below.
                    db.AddOutParameter(cmd, "@ExchangeRate", DbType.Double, 0);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // Convert.ToDecimal turns the output into the decimal result.
                            _returnAmount = Convert.ToDecimal(db.GetParameterValue(cmd, "@ExchangeRate"));
                            // A zero rate is reported as not found. Found is set false and
                            // ReturnAmount 0, so a successful lookup always has a nonzero
                            // ReturnAmount.
                            if (_returnAmount != decimal.Zero)
                            {
                                _found = true;
                            }
                            else
                            {
                                _found = false;
                                _returnAmount = 0;
                            }
                        }
                    }
                    break;

                case "ISEXPENSEREPORTCUTOFFDATE":
                    // The expense report id is bound from m_resourceId, where
                    // IsExpenseReportCutOffDate stores it, and the status goes in as @Type.
                    cmd = CPUtilities.GetStoredProcCommand(db, "Fin_ValidateExpenseClosedPeriod");
                    db.AddInParameter(cmd, "@ExpenseReportId", DbType.Guid, m_resourceId);
                    db.AddInParameter(cmd, "@Type", DbType.String, _code);
                    db.AddOutParameter(cmd, "@InClosedPeriod", DbType.Boolean, 1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // Found is the @InClosedPeriod output converted to bool.
                            _found = Convert.ToBoolean(db.GetParameterValue(cmd, "@InClosedPeriod"));
                        }
                    }
                    break;
                case "ISSUBMITALLADJUSTEDTIMEENTRIES":
                    // The resource and the period bounds go to the stored procedure. Any returned
                    // row makes Found true.
                    cmd = CPUtilities.GetStoredProcCommand(db, "GetAdjustStatusForTimeSheet");
                    db.AddInParameter(cmd, "@rid", DbType.Guid, m_resourceId);
                    db.AddInParameter(cmd, "@sd", DbType.DateTime, m_date1);
                    db.AddInParameter(cmd, "@ed", DbType.DateTime, m_date2);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "OPPORTUNITYDEFAULTBILLINGOFFICEID":
                    // Returns the opportunity's billing office only when that office is deleted or
                    // inactive.
                    sql.Append("SELECT\tb.BillingOfficeId ");
                    sql.Append("FROM\tBillingOffice b  WITH (NOLOCK) ");
                    sql.Append("\t\tINNER JOIN Opportunity O  WITH (NOLOCK) ON b.BillingOfficeId = O.BillingOfficeId ");
                    sql.Append("WHERE\to.OpportunityId = @OpportunityId ");
                    // The parentheses keep the OR inside the office condition, so the opportunity
                    // filter applies to both alternatives.
                    sql.Append("\t\tand ( ");
                    sql.Append("\t\t\t\tb.Deleted = 0x1 ");
                    sql.Append("\t\t\t\tOR ");
                    sql.Append("\t\t\t\tb.Active = 0x0 ");
                    sql.Append("\t\t\t) ");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                                // ReturnGuidValue receives the id of the deleted or inactive
                                // office.
                                _returnGuidValue = rdr.GetGuid("BillingOfficeId");
                            }
                        }
                    }
                    break;
                case "GETSTAFFINGWORKGROUPFORENGAGEMENT":
                    // Reads the engagement's AssociatedWorkgroup; Found is true when the
                    // engagement row exists.
                    sql.Append("SELECT\tAssociatedWorkgroup ");
                    sql.Append("FROM\tEngagement  WITH (NOLOCK) ");
                    sql.Append("WHERE\tEngagementId = @EngagementId ");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                                _returnGuidValue = rdr.GetGuid("AssociatedWorkgroup");
                            }
                        }
                    }
                    break;

                case "ENGAGEMENTDEFAULTBILLINGOFFICEID":
                    // Engagement version of the default billing office query, with the same
                    // deleted-or-inactive condition.
                    sql.Append("SELECT\tb.BillingOfficeId ");
                    sql.Append("FROM\tBillingOffice b  WITH (NOLOCK) ");
                    sql.Append("\t\tINNER JOIN Engagement E  WITH (NOLOCK) ON b.BillingOfficeId = E.BillingOfficeId ");
                    sql.Append("WHERE\te.EngagementId = @EngagementId ");
                    sql.Append("\t\tand (");
                    sql.Append("\t\t\t\tb.Deleted = 0x1 ");
                    sql.Append("\t\t\t\tOR ");
                    sql.Append("\t\t\t\tb.Active = 0x0");
                    sql.Append("\t\t\t)");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                                _returnGuidValue = rdr.GetGuid("BillingOfficeId");
                            }
                        }
                    }
                    break;
                case "ISSALESREP":
                    // Matches when the opportunity's SalesRepId equals the given resource.
                    sql.Append(" SELECT\to.SalesRepId ");
                    sql.Append(" FROM\tOpportunity O WITH (NOLOCK) ");
                    sql.Append(" WHERE\to.OpportunityId = @OpportunityId ");
                    sql.Append("\t\tAND o.SalesRepId = @SalesRepID\t");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@SalesRepID", DbType.Guid, m_resourceId);
                    db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, m_GuidParam1);

                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "GETEXPENSEREPORTCOMMENTS":
                    // Reads the report's Comments; Found is true when the report row exists.
                    sql.Append("SELECT Comments FROM ExpenseReport WITH (NOLOCK) WHERE ExpenseReportID = @ExpenseReportId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ExpenseReportId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                                _returnString = rdr.GetString("Comments");
                            }
                        }
                    }
                    break;

                case "IS_RESOURCELICENSEDASSIGNED":
                    // A resource qualifies when it is licensed, not deleted and has a
                    // non-historical workgroup membership. Because these conditions sit in the
                    // join, any one of them failing yields no row.
                    sql.Append("SELECT r.ResourceId ");
                    sql.Append("FROM        Resources r WITH (NOLOCK) ");
                    sql.Append("INNER JOIN  WorkgroupMember w WITH (NOLOCK) ON ");
                    sql.Append("            r.ResourceId = w.ResourceId ");
                    // Historical = 0x0 leaves out past workgroup memberships.
                    sql.Append("            AND w.Historical = 0x0 ");
                    sql.Append("            AND r.Licensed = 0x1 ");
                    sql.Append("            AND r.Deleted = 0x0 ");
                    sql.Append("WHERE       w.ResourceId = @ResourceId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
                case "GETBOALLOWENGAGEMENTOVERRIDE":
                    // Reads the bit AllowEngagementOverride for the billing office.
                    sql.Append("SELECT AllowEngagementOverride FROM BillingOfficeInvoiceDefaults WITH (NOLOCK) WHERE BillingOfficeId = @BillingOfficeId");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                                // The bit is mapped to 1 or 0 in ReturnValue; Found is true
                                // whenever a row exists.
                                if (rdr.GetBoolean(0))
                                {
                                    _returnValue = 1;
                                }
                                else
                                {
                                    _returnValue = 0;
                                }
                            }
                        }
                    }
                    break;
                case "ISANYENGAGEMENTCODETEXTMANDATORY":
                    // Looks for the first engagement code of the billing office that is in use and
                    // required.
                    sql.Append("SELECT TOP 1 e.EngagementCodeId ");
                    sql.Append("FROM \t    EngagementCodes e  WITH (NOLOCK) ");
                    sql.Append("INNER JOIN  CPMetadata cm  WITH (NOLOCK) ON ");
                    // Engagement codes are matched to metadata by comparing EngagementCodeId with
                    // Entity plus Field; an Entity "Engagement" with Field "Text1" gives
                    // "EngagementText1".
                    sql.Append("            e.EngagementCodeId = cm.Entity + cm.Field ");
                    sql.Append("            AND e.Deleted = 0  ");
                    sql.Append("            AND e.UnUsed = 0 ");
                    sql.Append("            AND CAST(cm.Hidden AS BIT) = 0 ");
                    // 1 IN (...) makes a code mandatory when any of the three flags equals 1.
                    sql.Append("            AND 1 in (e.Mandatory, cm.SystemMandatory, cm.Mandatory) ");
                    sql.Append("WHERE       e.BillingOfficeId = @BillingOfficeId ");
                    sql.Append("            AND UPPER(cm.Entity) = 'ENGAGEMENT'  ");
                    // Field names are upper-cased before the LIKE tests, so "text2" and "Code1"
                    // both match.
                    sql.Append("            AND (UPPER(cm.Field) LIKE 'TEXT%' OR UPPER(cm.Field) LIKE 'CODE%') ");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());

                    db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "CHECKACCESSWGBYRES":
                    // Found is the workgroup access function's scalar for the user and resource,
                    // converted to bool.
                    sql.Append("SELECT dbo.[F_AccessCheckWorkgroupbyres] (@UserId,@ResourceId) ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@UserId", DbType.Guid, m_GuidParam1);
                    db.AddInParameter(cmd, "@resourceId", DbType.Guid, m_resourceId);
                    if (cmd != null)
                    {
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;

                case "COMPLETETASK":
                    // The six inputs go unchanged to the CompleteTasks stored procedure;
                    // m_IntParam2 is bound as @ResetForecastDates.
                    cmd = CPUtilities.GetStoredProcCommand(db, "CompleteTasks");
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, m_GuidParam1);
                    db.AddInParameter(cmd, "@TaskId", DbType.Guid, m_GuidParam2);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, m_resourceId);
                    db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, m_GuidParam3);
                    db.AddInParameter(cmd, "@ManualComplete", DbType.Int32, m_IntParam1);
                    db.AddInParameter(cmd, "@ResetForecastDates", DbType.Int32, m_IntParam2);
                    if (cmd != null)
                    {
                        // No result is read, so Found true below only means ExecuteNonQuery
                        // returned without throwing.
                        db.ExecuteNonQuery(cmd);
                        _found = true;
                    }
                    break;

                case "ISFEDAUDIT":
                    // FedAudit is read through the project's engagement, which must belong to a
                    // customer; project, engagement and customer must all be non-deleted.
                    sql.Append("SELECT e.FedAudit ");
                    sql.Append("FROM Customer c WITH (NOLOCK) INNER JOIN Engagement e WITH (NOLOCK) ");
                    sql.Append(" ON c.CustomerId = e.CustomerId AND e.Deleted = CAST(0 AS BIT) AND c.Deleted = CAST(0 AS BIT) ");
                    sql.Append(" INNER JOIN Project p WITH (NOLOCK) ON e.EngagementId = p.EngagementId AND p.Deleted = CAST(0 AS BIT)");
                    sql.Append(" WHERE p.ProjectId = @ProjectId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        // With no matching row ExecuteScalar returns null, which Convert.ToBoolean
                        // turns into false.
                        _found = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                    break;

                case "CostItemHasCampaign":
                    // Any CampaignCosts row referencing the cost item makes Found true.
                    sql.Append("SELECT 1 ");
                    sql.Append("FROM CampaignCosts ");
                    sql.Append("WHERE CampaignCostItemId = @CostItemid ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@CostItemid", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "COMPETITORCATEGORY_HAS_CHILDREN":
                    // The UNION checks two kinds of child: competitors linked to the category, and
                    // non-deleted categories whose parent is this category.
                    sql.Append("SELECT CL.CompetitorId as id FROM CompetitorCategoryLink CL ");
                    sql.Append("WHERE CL.CategoryId = @CategoryId ");
                    sql.Append("UNION ");
                    sql.Append("SELECT CC.CategoryId as id FROM CompetitorCategory CC ");
                    sql.Append("WHERE CC.ParentCategoryId = @ParentCategoryId and CC.Deleted=0");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    // Both parameters receive the same category id from the factory.
                    db.AddInParameter(cmd, "@CategoryId", DbType.Guid, m_GuidParam1);
                    db.AddInParameter(cmd, "@ParentCategoryId", DbType.Guid, m_GuidParam2);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "CHECKCONTACTEMAILEXIST":
                    sql.Append("SELECT 1 ");
                    sql.Append("FROM Contact  WITH (NOLOCK) ");
                    // Email1 is compared as stored, and deleted contacts are ignored.
                    sql.Append("WHERE Email1 = @Email AND Deleted = 0 ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@Email", DbType.String, _code);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "HasFeature":
                    // Direct grant: a ResourceFeature row for the resource and feature code.
                    sql.Append("SELECT ResourceId  FROM ResourceFeature WITH (NOLOCK) ");
                    sql.Append("WHERE ResourceId = @ResourceId  AND FeatureCode = @FeatureCode ");
                    sql.Append("UNION ");
                    sql.Append("SELECT r.ResourceId  FROM  ResourceRole r WITH (NOLOCK) ");
                    sql.Append("INNER JOIN RoleFeature f WITH (NOLOCK) ON r.RoleId=f.Roleid AND f.FeatureCode = @FeatureCode ");
                    sql.Append("WHERE r.ResourceId=@ResourceId ");

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    // @ResourceId is bound as a string, so the database has to convert it when it
                    // compares the text with the ResourceId columns.
                    db.AddInParameter(cmd, "@ResourceId", DbType.String, _code);
                    db.AddInParameter(cmd, "@FeatureCode", DbType.String, _code2);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "GetExpAttachmentStatus":
                    // The validation function is asked for the resource's expense items with
                    // 'EXP', and the row for this expense supplies its attachment status.
                    sql.Append("SELECT tt.attachstatus attachstatus ");
                    sql.Append("FROM   Ft_validateexpenseattachment(@ResourceId, 'EXP') tt ");
                    sql.Append("WHERE  tt.expenseid = @ExpenseId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, m_GuidParam1);
                    db.AddInParameter(cmd, "@ExpenseId", DbType.Guid, m_GuidParam2);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                                // Convert.ToInt16 narrows the value, which is then widened into
                                // the int ReturnValue.
                                _returnValue = Convert.ToInt16(rdr.GetValue("attachstatus"));
                            }
                        }
                    }
                    break;

                case "GETADVANCEBALANCE":
                    // ISNULL turns a NULL balance into 0, so a payroll row always yields a number.
                    sql.Append("SELECT ISNULL(AdvanceBalance, 0) AdvanceBalance ");
                    sql.Append("FROM ResourcePayroll ");
                    sql.Append("WHERE ResourceId = @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, m_resourceId);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                                // The balance is converted with Convert.ToDecimal into
                                // ReturnAmount.
                                _returnAmount = Convert.ToDecimal(rdr.GetValue("AdvanceBalance"));
                            }
                            else
                            {
                                // With no payroll row, Found is false and ReturnAmount is 0 rather
                                // than decimal.MinValue.
                                _found = false;
                                _returnAmount = 0;
                            }
                        }
                    }
                    break;

                case "IsExpFixedQtyUnitprice":
                    // Either fixed flag is enough for the expense type to qualify.
                    sql.Append("SELECT top 1 1 ");
                    sql.Append("FROM   expensetype WITH (NOLOCK) ");
                    sql.Append("WHERE  expensetypeid = @ExpTypeId ");
                    sql.Append("       AND (fixedquantity = 1 ");
                    sql.Append("             OR fixedunitcost = 1)");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@ExpTypeId", DbType.Guid, m_GuidParam1);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "CHECKCURRENCYCODEEXIST":
                    // The currency code is compared as given; whether case is ignored depends on
                    // the column's collation.
                    sql.Append("SELECT Code FROM Currency WITH (NOLOCK) WHERE Code = @Code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    db.AddInParameter(cmd, "@Code", DbType.String, _code);
                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;

                case "Project_FiscalPeriods_Have_Gaps":
                    // m_IntParam1 comes from the newProject argument. 0 adds the IF NOT EXISTS
                    // guard; any other value runs the bare gap query.
                    if(m_IntParam1 == 0)
                    { 
                        // The gap query runs only when no ProjectFiscalOffice row links this
                        // project to this billing office. Otherwise the batch returns no rows and
                        // Found stays false.
                        sql.Append("IF NOT EXISTS(SELECT TOP 1 1 FROM ProjectFiscalOffice WITH (NOLOCK) WHERE ProjectId = @ProjectId AND FPBillingOfficeId = @BillingOfficeId) ");
                        sql.Append("SELECT * FROM (");
                        sql.Append("SELECT BillingOfficeId, ");
                        sql.Append("CASE WHEN ");
                        // Each fiscal year's length in days is its hour span from StartDate to
                        // EndDate plus 23:59, divided by 24 and rounded. Years covering days 1 to
                        // 10 and 11 to 20 give 10 + 10 = 20, the same as the overall span of 20,
                        // so there is no gap. If the second year covers days 13 to 20, the sum is
                        // 18 against 20 and a gap is flagged.
                        sql.Append("SUM(ROUND(CAST(DATEDIFF(hh, StartDate, DATEADD(mi,59, DATEADD(hh, 23,EndDate))) AS float)/24,0)) = ");
                        sql.Append("ROUND(CAST(DATEDIFF(hh, MIN(StartDate), DATEADD(mi,59, DATEADD(hh, 23,max(EndDate)))) AS float)/24,0) ");
                        // The CASE yields bit values: 0x0 when the summed lengths equal the
                        // overall span, 0x1 otherwise.
                        sql.Append("THEN 0x0 ELSE 0x1 ");
                        sql.Append("END AS HasGap ");
                        sql.Append("FROM FiscalYear WITH (NOLOCK) ");
                        sql.Append("WHERE BillingOfficeId = @BillingOfficeId ");
                        sql.Append("AND Deleted = 0x0 ");
                        sql.Append("GROUP BY BillingOfficeId ");
                        // The outer filter keeps the billing office only when a gap was flagged,
                        // so any returned row means the periods have gaps.
                        sql.Append(") t WHERE HasGap = 0x1 ");
                    }
                    else
                    { 
                        // Same gap query without the guard, used when m_IntParam1 is not 0.
                        sql.Append("SELECT * FROM (");
                        sql.Append("SELECT BillingOfficeId, ");
                        sql.Append("CASE WHEN ");
                        sql.Append("SUM(ROUND(CAST(DATEDIFF(hh, StartDate, DATEADD(mi,59, DATEADD(hh, 23,EndDate))) AS float)/24,0)) = ");
                        sql.Append("ROUND(CAST(DATEDIFF(hh, MIN(StartDate), DATEADD(mi,59, DATEADD(hh, 23,max(EndDate)))) AS float)/24,0) ");
                        sql.Append("THEN 0x0 ELSE 0x1 ");
                        sql.Append("END AS HasGap ");
                        sql.Append("FROM FiscalYear WITH (NOLOCK) ");
                        sql.Append("WHERE BillingOfficeId = @BillingOfficeId ");
                        sql.Append("AND Deleted = 0x0 ");
                        sql.Append("GROUP BY BillingOfficeId ");
                        sql.Append(") t WHERE HasGap = 0x1 ");
                    }

                    cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString());
                    // @ProjectId is bound in both branches; the query text without the guard does
                    // not refer to it.
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, m_GuidParam1);
                    db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, m_GuidParam2);

                    if (cmd != null)
                    {
                        using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (rdr.Read())
                            {
                                _found = true;
                            }
                        }
                    }
                    break;
            }

            // Disposes the command held in cmd when the switch ends; when no case matched, cmd is
            // null and nothing is disposed.
            if (cmd != null)
                cmd.Dispose();
        }
        #endregion
    }
}
