/*
 * Loads a read-only list of archived sub-projects, either from a caller-supplied data reader or by
 * running the DA_GetSubProjectArchived stored procedure for one project id. Both load paths make
 * the list writable, add one SubProjectArchived per row, then lock it again once loading finishes.
 */
#region Using Directives

using System;
using System.Data;
using System.Data.Common;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Csla;
using Csla.Data;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Albezo.CommonServices.DbCache;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Enumerations;

#endregion

namespace Albezo.BusinessServices.Project
{
	/// <summary>
    /// SubProjectArchivedList (read-only list),农<see cref="T:SubProjectArchivedList"/>
	/// </summary>

	[Serializable()]
	public class SubProjectArchivedList : CPReadOnlyListBase<SubProjectArchivedList, SubProjectArchived>
	{

	#region Standard Factory Methods and Constructors

		internal static SubProjectArchivedList NewList()
		{
			return new SubProjectArchivedList();
		}

		/// <summary>
		/// The project id is wrapped in a SingleCriteria so the data portal picks the private
		/// Child_Fetch overload that queries the database; CSLA can call it even though it is
		/// private.
		/// </summary>
		internal static SubProjectArchivedList GetItems(System.Guid projectId)
		{
			return DataPortal.FetchChild<SubProjectArchivedList>(new SingleCriteria<SubProjectArchivedList, System.Guid>(projectId));
		}

		/// <summary>
		/// Despite its name, this returns the whole list and consumes every remaining row of the
		/// reader through the reader-based Child_Fetch.
		/// </summary>
		internal static SubProjectArchivedList GetItem(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<SubProjectArchivedList>(reader);
		}

	#endregion


	#region Factory Methods

		protected void Child_Fetch(CPSafeDataReader reader)
		{
			RaiseListChangedEvents = false;
			// A read-only list rejects Add, so the lock is lifted for loading and set back
			// afterwards.
			IsReadOnly = false;

			while (reader.Read())
				this.Add(SubProjectArchived.GetItem(reader));

			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}

		private void Child_Fetch(SingleCriteria<SubProjectArchivedList, System.Guid> criteria)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();

			using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "DA_GetSubProjectArchived"))
			{
				// An empty result set leaves the list empty but still locked.
				db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.Value);

				using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					RaiseListChangedEvents = false;
					IsReadOnly = false;

					while (reader.Read())
						this.Add(SubProjectArchived.GetItem(reader));

					IsReadOnly = true;
					RaiseListChangedEvents = true;
				}
			}
		}

	#endregion
	}
}
