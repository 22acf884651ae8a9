using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
	/// <summary>
	///     Responsible for retrieving CriteriaMember records.  
	/// </summary>
	public interface ICriteriaMembersRepository
	{
		/// <summary>
		///     Returns a collection of <see cref="CriteriaMember">CriteriaMember</see> instances based on the following business
		///     rules:
		///     - For each ResourceManager in the system, return the members of their TopCriteriaId as well as
		///     the members of any children criterias.
		/// </summary>
		Task<IEnumerable<CriteriaMember>> GetAsync();

		/// <summary>
		///     Returns a collection of <see cref="CriteriaMember">CriteriaMembers</see> instances based on the following business
		///     rules:
		///     - Returns the <see cref="CriteriaMember" /> instances that correspond to the provided resourceManagerId
		///     parameter.
		/// </summary>
		/// <param name="resourceManagerId">
		///     The ResourceManagerId identifier used to seed the result. An empty identifier yields an empty collection.
		/// </param>
		/// <returns />
		Task<IEnumerable<CriteriaMember>> GetAsync(Guid resourceManagerId);
	}
}
