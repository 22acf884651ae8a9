/*
 * Loads entity profile links, meaning each abbreviation and its link URL, from TableAbbrev using
 * Dapper. The SQL aliases map columns onto ProfileLinkModel properties, and rows whose LinkUrl is
 * null or empty are excluded.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Threading.Tasks;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.Shell;
using Dapper;

namespace Albezo.CommonServices.Shell
{
    public class ProfileLinkRepository : IProfileLinkRepository
    {
        /// <summary>
        /// NOLOCK lets the read return uncommitted rows.
        /// </summary>
        private const string GetProfileLinkQuery = "SELECT Abbreviation 'EntityAbbreviation', LinkUrl 'ProfileUrl' \r\nFROM TableAbbrev WITH (NOLOCK) WHERE ISNULL(LinkUrl,'') <> '';";

        private readonly IConnectionProvider _connectionProvider;

        public ProfileLinkRepository(IConnectionProvider connectionProvider)
        {
            _connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public async Task<IEnumerable<ProfileLinkModel>> Get()
        {
            using (var connection = _connectionProvider.GetConnection())
            {
                // Dapper buffers the results by default, so the rows are fully read before the
                // using block disposes the connection.
                return await connection.QueryAsync<ProfileLinkModel>(GetProfileLinkQuery);
            }
        }
    }
}
