namespace Albezo.BusinessServices.Repositories.Product
{
    using System.Collections.Generic;
    using System.Threading.Tasks;

    using Albezo.BusinessServices.Product;
    using Albezo.CommonServices.Framework;

    /// <summary>
    /// Asynchronous read access to product associations and product SLAs.
    /// </summary>
    public interface IProductRepository
    {
        /// <summary>
        /// Gets the product associate.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="entityType">
        /// The entity type.
        /// </param>
        /// <param name="entityId">
        /// The entity identifier.
        /// </param>
        /// <returns>
        /// The product associate.
        /// </returns>
        Task<IEnumerable<ProductAssociateDTO>> GetProductAssociateAsync(IExecutionContext executionContext, ProductAssociateEntityType entityType, System.Guid entityId);

        /// <summary>
        /// Gets the product SLAs.
        /// </summary>
        /// <param name="executionContext">
        /// The execution context.
        /// </param>
        /// <param name="customerId">
        /// The customer identifier.
        /// </param>
        /// <returns>
        /// The product SLAs.
        /// </returns>
        Task<IEnumerable<ProductSLADTO>> GetProductSLAsAsync(IExecutionContext executionContext, System.Guid customerId);
    }
}
