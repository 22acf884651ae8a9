using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.Repositories.Contract
{
	/// <summary>
	/// Entity filter class for <see cref="Contract"/> repository.
	/// </summary>
	/// <remarks>Filters are exposed as an IDictionary&lt;string, object&gt; indexer, keyed by the name of the filter property.  Supported keys are:
	/// <list type="bullet">
	/// <item><c>LineOfBusiness</c> : A <see cref="System.Guid[]">GUID array</see> of the Line of Business(s) to filter on.</item>
	/// <item><c>Status</c> : A <see cref="string[]">string array</see> of the Status(s) to filter on.</item>
	/// <item><c>Contract</c> : The string value to filter the Contract name on.</item>
	/// <item><c>Customer</c> : The string value to filter the Customer name on.</item>
	/// <item><c>MainContact</c> : The string value to filter the MainContact name on.</item>
	/// <item><c>ContractManager</c> : The string value to filter the ContractManager name on.</item>
	/// </list>
	/// </remarks>
	/// <example>var filter = new Albezo.BusinessServices.Repositories.Contract.ContractFilter{ ("LineOfBusiness", new System.Guid[]{new System.Guid("6CBD4431-10E0-4749-A75A-1639BC13016A"), new System.Guid("6987B4AA-9DE0-4961-A107-8C88A73EAED2")});</example>
	public class ContractFilter: EntityFilter.EntityFilter
	{
		/// <summary>
		/// Every name condition uses '|' as its LIKE escape character, so the bound search values
		/// must escape %, _ and | with '|' to match them literally.
		/// </summary>
		private const string ContractManagerFilter = " AND bm.Name LIKE @contractManager ESCAPE '|'";
		private const string ContractNameFilter = " AND en.Name LIKE @contract ESCAPE '|'";
		/// <summary>
		/// With IncludeAlternateName set, the pattern is matched against the name, the separator
		/// and the alternate name joined into one string; ISNULL keeps a missing alternate name
		/// from nulling the whole concatenation and so dropping the row.
		/// </summary>
		private const string ContractNameAndAlternateNameFilter = " AND en.Name + @AlternateNameSeparator + ISNULL(en.AlternateName, '') LIKE @contract ESCAPE '|'";
		private const string CustomerFilter = " AND c.Name LIKE @customer ESCAPE '|'";
		/// <summary>
		/// The IN lists take an array parameter with no parentheses in the text, so the parameter
		/// binding must expand the array.
		/// </summary>
		private const string LineOfBusinessFilter = " AND en.LineOfBusiness IN @LineOfBusiness ";
		private const string MainContactFilter = " AND mc.Name LIKE @mainContact ESCAPE '|'";
		private const string StatusFilter = " AND en.EngagementStatus IN @Status ";

		///<inheritdoc />
		public override string GetFilterSql()
		{
			var lineOfBusinessFilter = Filters.Get<System.Guid[]>("LineOfBusiness");
			var statusFilter = Filters.Get<string[]>("Status");
			var contractFilter = Filters.Get<string>("Contract");
			var customerFilter = Filters.Get<string>("Customer");
			var mainContactFilter = Filters.Get<string>("MainContact");
			var contractManagerFilter = Filters.Get<string>("ContractManager");

			// Each piece starts with " AND", so the result is appended after an existing WHERE
			// condition.
			return $@"
                {GetFilter(lineOfBusinessFilter, LineOfBusinessFilter)}
                {GetFilter(statusFilter, StatusFilter)}
                {GetFilter(contractFilter, IncludeAlternateName ? ContractNameAndAlternateNameFilter : ContractNameFilter)}
                {GetFilter(customerFilter, CustomerFilter)}
                {GetFilter(mainContactFilter, MainContactFilter)}
                {GetFilter(contractManagerFilter, ContractManagerFilter)}
            ";
		}
	}
}
