using Albezo.BusinessServices.Product;
using Albezo.CommonServices.Framework;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;

namespace Albezo.BusinessServices.Repositories.Product
{
    /// <summary>
    /// Provides access to the Product (Products) table and its associated
    /// objects within a database.
    /// </summary>
    public class ProductRepository : IProductRepository
    {
        #region Constants

        /// <summary>
        /// Prevents any further action if the user does not have access to the Engagement.
        /// As there is no function at this layer we can use the Project Access Rights.
        /// This follows the legacy pattern when getting Products for an Associated Entity and the
        /// Users Rights is connected to the Project and Estimate Function Table entry in the database.
        /// </summary>
        private const string RetrievalQueryProductAssociateAccessCheckProject = "F_AccessCheckProject";

        /// <summary>
        /// Prevents any further action if the user does not have access to the Estimate.
        /// As there is no function at this layer we can use the Project Access Rights.
        /// This follows the legacy pattern when getting Products for an Associated Entity and the
        /// Users Rights is connected to the Project and Estimate Function Table entry in the database.
        /// </summary>
        private const string RetrievalQueryProductAssociateAccessCheckTask = "F_AccessCheckTask";

        /// <summary>
        /// Common aspects of the query used to get a list of a Products Associated with a Project.
        /// </summary>
        private const string RetrievalQueryProductAssociateProject = @"INNER JOIN Project entity WITH(NOLOCK) ON entity.ProjectId = pa.EntityId AND pa.EntityCode = 'PRJ'";

        /// <summary>
        /// Common aspects of the query used to get a list of a Products Associated with a Tasks.
        /// </summary>
        private const string RetrievalQueryProductAssociateTask = @"INNER JOIN Tasks entity WITH(NOLOCK) ON entity.TaskId = pa.EntityId AND pa.EntityCode = 'TSK'";

        /// <summary>
        /// Query used to get the details about Products Associated with an Entity.
        /// Example: Engagement or Estimate.
        ///
        /// Parameter 0 = the Access Check Function to make sure the User has the ability to access the Entity.
        /// Parameter 1 = the Entity the Products are attached to.
        ///
        /// Example:  This would prevent a User from getting a list of installed Products on an Engagement they do not have Access to.
        /// Naming is based on the legacy system.
        /// At this layer the Users Access Rights are attached to a "Fake" Function because that is how Function Rights would work for the Project and Task in general.
        /// </summary>
        private const string RetrievalQueryProductAssociate = @"
IF (SELECT dbo.{0}(@ResourceId, @EntityId, 0)) = 1
BEGIN 
    SELECT
        pa.EntityId, entity.Name as EntityName, pa.PrimaryItem, prd.ProductId, prd.ProductName,
        pc.ProductCategoryId, pc.ProductCategoryName, ISNULL(pc.ParentProductCategoryId,'00000000-0000-0000-0000-000000000000') as ParentProductCategoryId
    FROM
	    ProductAssociate pa WITH(NOLOCK)
	    INNER JOIN Product prd WITH(NOLOCK) ON prd.productId = pa.ProductId
        INNER JOIN ProductCategory pc WITH(NOLOCK) ON pc.ProductCategoryId = prd.ProductCategoryId
	    {1}
    WHERE
	    pa.EntityId = @EntityId
    ORDER BY prd.ProductName
END;";

        #endregion Constants

        #region Fields

        private readonly IConnectionProvider _connectionProvider;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ProductRepository"/> class using the specified connectionProvider.
        ///
        /// Keeps opening connections handled in calling classes vs. inside of the Repositories.
        /// Repositories expects that the connection is already open when being executed.
        /// </summary>
        /// <param name="connectionProvider">The connection provider to be used in the ADO.NET operations.</param>
        public ProductRepository(IConnectionProvider connectionProvider)
        {
            // Check the arguments.
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Get the list of Products that are Installed or Available to an Entity.
        /// To view a list of Installed Products a User would need to have Access to the Entity or be a member of the Employee Hierarchy when Viewing an Engagement.
        /// </summary>
        /// <param name="executionContext">Context of the execution, where the information is used for logging, enforcing
        /// security, limiting access, and resource usage.</param>
        /// <param name="entityType">The type of the entity.</param>
        /// <param name="entityId">The unique identifier for an entity.</param>
        /// <returns>Available Product(s) for an Entity.</returns>
        public async Task<IEnumerable<ProductAssociateDTO>> GetProductAssociateAsync(IExecutionContext executionContext, ProductAssociateEntityType entityType, Guid entityId)
        {
            #region Preconditions

            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            #endregion Preconditions

            // Dapper binds these by name to @EntityId and @ResourceId in the query. Renaming
            // either property breaks the binding.
            var param = new
            {
                entityId,
                executionContext.ResourceId,
            };

            // This is used to decide if the query needs to include Project as the key or Task
            var accessCheckFunctionName = string.Empty;
            // The snippet is joined on pa.EntityCode as well as EntityId. A Project id therefore
            // never matches Task associations, and the reverse holds too.
            var accessCheckingAdditionalQSnippet = string.Empty;

            // Only Project and Task are mapped. Any other value leaves both names empty, so
            // string.Format yields "dbo.(" in the SQL and the query fails when it is run rather
            // than here.
            switch (entityType)
            {
                case ProductAssociateEntityType.Project:
                    accessCheckFunctionName = RetrievalQueryProductAssociateAccessCheckProject;
                    accessCheckingAdditionalQSnippet = RetrievalQueryProductAssociateProject;
                    break;

                case ProductAssociateEntityType.Task:
                    accessCheckFunctionName = RetrievalQueryProductAssociateAccessCheckTask;
                    accessCheckingAdditionalQSnippet = RetrievalQueryProductAssociateTask;
                    break;
            }

            // Slot 0 names the access check function and slot 1 adds the join that supplies
            // entity.Name. Both come only from the constants above and never from input, so they
            // are safe to format into the SQL text; the ids travel as parameters.
            var query = string.Format(RetrievalQueryProductAssociate, accessCheckFunctionName, accessCheckingAdditionalQSnippet);

            // Suppress keeps this read out of any ambient transaction the caller holds. Async flow
            // is enabled so the scope survives the await below.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            {
                // If the access function does not return 1, the batch produces no result set.
                // Dapper then returns an empty list, so "no access" and "no products" look the
                // same to the caller.
                return (await connection.QueryAsync<ProductAssociateDTO>(query, param)).ToList();
            }
        }

        /// <summary>
        /// Retrieves a collection of productSLA.
        /// </summary>
        /// <param name="executionContext">Context of the execution, where the information is used for logging, enforcing
        /// security, limiting access, and resource usage.</param>
        /// <param name="customerId">The unique identifier for a customer associated with the product SLAs</param>
        /// <returns>A collection of ProductSLA.</returns>
        public async Task<IEnumerable<ProductSLADTO>> GetProductSLAsAsync(IExecutionContext executionContext, Guid customerId)
        {
            #region Preconditions

            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            #endregion Preconditions

            var query = string.Empty;
            // Every property here is sent to the stored procedure as a parameter. Names must match
            // its parameters, so keep this set in step with GetProductsProfileCP.
            var param = new
            {
                customerId = customerId,
                roleId = Guid.Empty,
                projectId = Guid.Empty,
                showActive = true,
                keyword = string.Empty,
                entityTypeInd = "CUS",
                showPrimaryItem = true,
                executionContext.ResourceId,
                query = query
            };

            // As with the other method, the read is taken outside any ambient transaction, and the
            // scope is allowed to flow across the await.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = _connectionProvider.GetConnection())
            {
                // The list is materialized before the using blocks dispose the connection.
                return (await connection.QueryAsync<ProductSLADTO>("GetProductsProfileCP", param, commandType: CommandType.StoredProcedure)).ToList();
            }
        }

        #endregion Methods
    }
}
