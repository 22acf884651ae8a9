namespace Albezo.BusinessServices.Repositories.Functions
{
    using System.Collections.Generic;

    using Albezo.WebApi.Models.Functions;

    /// <summary>
    /// Read access to the functions available in the reporting database.
    /// </summary>
    public interface IFunctionsRepository
    {
        /// <summary>
        /// Gets all of the available functions from the reporting database.
        /// </summary>
        /// <returns>List of Function Models</returns>
        IEnumerable<FunctionModel> Get();
    }
}
