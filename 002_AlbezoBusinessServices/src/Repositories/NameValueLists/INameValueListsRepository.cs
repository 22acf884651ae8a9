using Albezo.BusinessServices.Repositories.Invoice;
namespace Albezo.BusinessServices.Repositories.NameValueLists
{
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;

    using Albezo.BusinessServices.Invoice;
    using Albezo.BusinessServices.Opportunity;
    using Albezo.BusinessServices.Project;
    using Albezo.BusinessServices.Request;
    using Albezo.BusinessServices.WebEntities.FiscalPeriods;
    using Albezo.BusinessServices.WebEntities.Tbl;
    using Albezo.BusinessServices.WebEntities.ResourceScheduling.Settings;
    using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.Framework;
    using Albezo.BusinessServices.Task;

    /// <summary>
    /// Lookup lists for filters and drop-downs; most return IdentityField pairs keyed by Guid or
    /// string.
    /// </summary>
    public interface INameValueListsRepository
    {
        /// <summary>
        /// Gets a enumerable of GUID to string key value pairs for Account Types.
        /// </summary>
        Task<IEnumerable<IdentityField<Guid>>> GetAccountTypesAsync();

        /// <summary>
        /// Gets a enumerable of GUID to string key value pairs for Invoice Billing Offices bound with Entity type and Entity Id.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="invoiceFilterEntityType">
        /// The invoice entity type.
        /// </param>
        /// <param name="entityId">
        /// The entity identifier.
        /// </param>
        /// <returns>
        /// The enumerable of string key value pairs.
        /// </returns>
        Task<IEnumerable<IdentityField<Guid>>> GetBoundInvoiceBillingOfficesAsync(IExecutionContext executionContext, InvoiceEntities? invoiceFilterEntityType, Guid? entityId);

        /// <summary>
        /// Gets a enumerable of string to string key value pairs for Invoice Statuses bound with Entity and Resource.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="invoiceFilterEntityType">
        /// The invoice entity type.
        /// </param>
        /// <param name="entityId">
        /// The entity identifier.
        /// </param>
        /// <returns>
        /// The enumerable of string key value pairs.
        /// </returns>
        Task<IEnumerable<IdentityField<string>>> GetBoundInvoiceStatusesAsync(IExecutionContext executionContext, InvoiceEntities? invoiceFilterEntityType, Guid? entityId);

        /// <summary>
        /// Gets the bound request types.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="requestFilterEntityType">
        /// The request filter entity type.
        /// </param>
        /// <param name="entityId">
        /// The entity identifier.
        /// </param>
        /// <returns>
        /// Enumerable of request types.
        /// </returns>
        Task<IEnumerable<IdentityField<string>>> GetBoundRequestTypesAsync(IExecutionContext executionContext, RequestFilterEntityType requestFilterEntityType, Guid entityId);

        /// <summary>
        /// Gets the the filter contract Status for the passed customer and resource.
        /// </summary>
        /// <param name="customerId">The customer Id</param>
        /// <param name="resourceId">The resource Id</param>
        Task<IEnumerable<IdentityField<string>>> GetContractStatusAsync(Guid customerId, Guid resourceId);

        /// <summary>
        /// Gets a enumerable of string to string key value pairs for Contract Statuses.
        /// </summary>
        /// <returns>
        /// The enumerable of string key value pairs.
        /// </returns>
        Task<IEnumerable<IdentityField<string>>> GetContractStatusesAsync();

        /// <summary>
        /// Gets the fiscal periods.
        /// </summary>
        /// <param name="billingOfficeId">The billing office identifier.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="resourceId">The resource identifier.</param>
        /// <returns>The enumerable of fiscal period DTO.</returns>
        IEnumerable<FiscalPeriodDTO> GetFiscalPeriods(Guid billingOfficeId, Guid projectId, Guid resourceId);

        /// <summary>
        /// Gets the fiscal periods.
        /// </summary>
        /// <param name="fpBillingOfficeId">The billing office identifier.</param>
        /// <returns>The enumerable of fiscal period DTO.</returns>
        Task<IEnumerable<FiscalPeriodFilterDTO>> GetFiscalPeriodsAsync(Guid fpBillingOfficeId);

        /// <summary>
        /// Gets the fiscal periods for resource scheduling weeks filter list
        /// </summary>
        /// <param name="billingOfficeId">The billing office identifier.</param>
        /// <param name="resourceId">The resource identifier.</param>
        /// <returns>The enumerable of fiscal period DTO.</returns>
        IEnumerable<FiscalPeriodDTO> GetFiscalPeriodsForRsw(Guid billingOfficeId, Guid resourceId);

        /// <summary>
        /// Gets a enumerable of GUID to string key value pairs for Line of Businesses.
        /// </summary>
        /// <returns>The enumerable of string key value pairs.</returns>
        Task<IEnumerable<IdentityField<Guid>>> GetLineOfBusinessesAsync();

        /// <summary>
        /// Gets the opportunity status.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="entityType">
        /// The opportunity filter entity type.
        /// </param>
        /// <param name="entityId">
        /// The entity identifier.
        /// </param>
        /// <returns>
        /// The enumerable opportunity status.
        /// </returns>
        Task<IEnumerable<IdentityField<Guid>>> GetOpportunityStatusAsync(IExecutionContext executionContext, OpportunityFilterEntityType entityType, Guid entityId);

        /// <summary>
        /// Gets a data structure of Task UDF details based on pndUnit.
        /// </summary>
        IEnumerable<TblPNDColumnMappingDTO> GetPNDColumnMappings(PNDUnit pndUnit);

        /// <summary>
        /// Gets a enumerable of string to string key value pairs for Project Statuses.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="entityType">
        /// The related project entity type.
        /// Can be Null
        /// </param>
        /// <param name="entityId">
        /// The entity identifier.
        /// Can be Null
        /// </param>
        /// <returns>
        /// The enumerable of string key value pairs.
        /// </returns>
        Task<IEnumerable<IdentityField<string>>> GetProjectStatusAsync(IExecutionContext executionContext, RelatedProjectEntityType? entityType = null, Guid? entityId = null);

        /// <summary>
        /// Gets a enumerable of Guid to string key value pairs for Request Priorities.
        /// </summary>
        /// <returns>
        /// The enumerable of Guid key value pairs.
        /// </returns>
        Task<IEnumerable<IdentityField<Guid>>> GetRequestPrioritiesAsync();

        /// <summary>
        /// Get request queues list.
        /// </summary>
        /// <param name="executionContext">Contains data about the current execution request</param>
        /// <returns>Request Queue list</returns>
        Task<IEnumerable<IdentityField<Guid>>> GetRequestQueuesAsync(IExecutionContext executionContext);

        /// <summary>
        /// Gets a enumerable of string to string key value pairs for Request Types.
        /// </summary>
        /// <returns>
        /// The enumerable of string key value pairs.
        /// </returns>
        Task<IEnumerable<IdentityField<string>>> GetRequestTypesAsync();

        /// <summary>
        /// Gets the resource match fields.
        /// </summary>
        /// <param name="executionContext">Contains data about the current execution request</param>
        /// <returns>Enumerable of resource match fields.</returns>
        IEnumerable<ResourceMatchFieldDTO> GetResourceMatchFields(IExecutionContext executionContext);

        /// <summary>
        /// Gets a enumerable of string to string key value pairs for RSW columns.
        /// </summary>
        /// <param name="executionContext">Contains data about the current execution request</param>
        /// <param name="entityType">The entity Type Filter</param>
        /// <param name="includeUdfs">The UDF Filter</param>
        /// <returns>
        /// The enumerable of string key value pairs.
        /// </returns>
        IEnumerable<ColumnDefinitionDTO> GetRSWColumnDefinitions(IExecutionContext executionContext, string entityType, bool includeUdfs);

        /// <summary>
        /// Gets a enumerable of string to string key value pairs for Sales Statuses.
        /// </summary>
        /// <returns>
        /// The enumerable of string key value pairs.
        /// </returns>
        Task<IEnumerable<IdentityField<string>>> GetSalesStatusAsync();

        /// <summary>
        /// GetResourceRequestBillingRolesAsync
        /// </summary>
        /// <param name="billingOfficeId">The billing office identifier.</param>
        /// <param name="engagementId">The engagement identifier.</param>
        /// <returns>The collection of billing roles</returns>
        IEnumerable<IdentityField<Guid>> GetResourceRequestBillingRolesAsync(Guid billingOfficeId, Guid engagementId);
    }
}
