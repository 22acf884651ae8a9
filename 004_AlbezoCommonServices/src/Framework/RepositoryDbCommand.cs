using Dapper;

namespace Albezo.CommonServices.Framework
{
    /// <summary>
    /// RepositoryDbCommand for the repository pattern using Dapper
    /// </summary>
    public class RepositoryDbCommand
    {
        /// <summary>
        /// The parameter bag is created with the command and cannot be replaced. Callers add
        /// parameters to this same instance through Parameters.
        /// </summary>
        private DynamicParameters _parameters = new DynamicParameters();

        /// <summary>
        /// Gets the Sql code for the repository call
        /// </summary>
        public string Sql { get; set; }

        /// <summary>
        /// The command sql parameters
        /// </summary>
        public DynamicParameters Parameters => _parameters;
    }
}
