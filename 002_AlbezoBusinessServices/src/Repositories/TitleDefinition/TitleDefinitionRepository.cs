/*
 * Reads title definition rows from TitleDefinitionDescription through Dapper, optionally filtered
 * by type and by item. One SQL template takes a WHERE clause in its {0} slot.
 * GetTitleDefinitionAsync picks that clause from which arguments are non-empty, opens a
 * transaction scope and a connection from the provider, and maps each row to a TitleDefinitionDTO.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.TitleDefinition
{
	/// <inheritdoc />
	public class TitleDefinitionRepository : ITitleDefinitionRepository
	{
		private const string RetrievalQuery = @"
        SELECT 
            tdd.TitleDefinitionDescriptionId,
            tdd.TitleDefinitionType,
            tdd.Item,
            CASE WHEN tdd.bCustomCaption = 0x1 
                THEN tdd.Caption 
                ELSE dbo.F_GetPageContent(tdd.PageContentId, @LangId, @ITD) 
                END AS 'Caption',
            tdd.bCustomCaption AS 'UseCustomCaption'

        FROM TitleDefinitionDescription tdd WITH (NOLOCK)
        {0}
        ORDER BY tdd.TitleDefinitionType, tdd.Item, tdd.Caption";

		private const string RetrievalQueryTypeAndItem = @"WHERE tdd.TitleDefinitionType = @TitleDefinitionType AND tdd.Item = @Item";
		private const string RetrievalTypeOnly = @"WHERE tdd.TitleDefinitionType = @TitleDefinitionType ";

		private readonly Albezo.CommonServices.Framework.IConnectionProvider _connectionProvider;

		/// <summary>
		///		Constructor
		/// </summary>
		/// <param name="connectionProvider">connection provider to use</param>
		public TitleDefinitionRepository(Albezo.CommonServices.Framework.IConnectionProvider connectionProvider)
		{
			_connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
		}

		/// <inheritdoc />
		public async Task<IEnumerable<TitleDefinitionDTO>> GetTitleDefinitionAsync(
			Albezo.CommonServices.Framework.IExecutionContext executionContext, string titleDefinitionType = null, string item = null)
		{
			if (executionContext == null)
				throw new ArgumentNullException(nameof(executionContext));

			var tdList = new List<TitleDefinitionDTO>();

			using (_connectionProvider.CreateTransactionScope())
			using (var connection = _connectionProvider.GetConnection())
			{
				// All four values are sent every time; the chosen clause uses only the parameters
				// it names.
				var parameters = new
				{
					LangId = executionContext.Language,
					ITD = executionContext.IsItd,
					TitleDefinitionType = titleDefinitionType,
					Item = item
				};
				var queryToRun = string.Empty;
				// If both type and item are non-empty, both filters apply. If only the type is
				// given, the query filters on type alone. In any other case, including an item
				// given without a type, the query runs with no WHERE and returns every row.
				if (!string.IsNullOrEmpty(titleDefinitionType) & !string.IsNullOrEmpty(item))
				{
					queryToRun = string.Format(RetrievalQuery, RetrievalQueryTypeAndItem);
				}
				else if (!string.IsNullOrEmpty(titleDefinitionType))
				{
					queryToRun = string.Format(RetrievalQuery, RetrievalTypeOnly);
				}
				else
				{
					queryToRun = string.Format(RetrievalQuery, string.Empty);
				}
				
				// ToList reads all rows into memory before the connection and scope are disposed.
				tdList = (await connection.QueryAsync<TitleDefinitionDTO>(queryToRun, parameters).ConfigureAwait(false)).ToList();
			}

			return tdList;
		}
	}
}
