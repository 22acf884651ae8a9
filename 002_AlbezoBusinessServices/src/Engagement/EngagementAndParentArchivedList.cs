/*
 * Loads, for one engagement and customer, the rows returned by the
 * DA_GetEngagementAndParentArchived stored procedure into a read-only list. GetItems packs both
 * ids into CriteriaGetItems and passes it to the child data portal, which calls Child_Fetch.
 * Child_Fetch runs the procedure and turns each row into an EngagementAndParentArchived through
 * that class's GetItem.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;

namespace Albezo.BusinessServices.Engagement
{
	[Serializable()]
	public class EngagementAndParentArchivedList : CPReadOnlyListBase<EngagementAndParentArchivedList, EngagementAndParentArchived>
	{
		/// <summary>
		/// Carries the two ids across the data portal. Values are written with LoadProperty and
		/// read back with ReadProperty, and both accessors are internal to the assembly.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetItems : CPCriteriaBase<CriteriaGetItems>
		{
			#region Business Methods
			public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
			internal Guid EngagementId
			{
				get { return ReadProperty(EngagementIdProperty); }
				set { LoadProperty(EngagementIdProperty, value); }
			}
			public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
			internal Guid CustomerId
			{
				get { return ReadProperty(CustomerIdProperty); }
				set { LoadProperty(CustomerIdProperty, value); }
			}
			#endregion

			#region Constructors

			internal CriteriaGetItems()
			{
				/* no-op */
			}
			internal CriteriaGetItems(Guid engagementId, Guid customerId)
			{
				EngagementId = engagementId;
				CustomerId = customerId;
			}
			#endregion
		}
		internal static EngagementAndParentArchivedList GetItems(Guid engagementId, Guid customerId)
		{
			return DataPortal.FetchChild<EngagementAndParentArchivedList>(new CriteriaGetItems(engagementId, customerId));
		}

		#region Data Access
		protected void Child_Fetch(CriteriaGetItems criteria)
		{
			var db = CPUtilities.CreateDatabase();
			using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "DA_GetEngagementAndParentArchived"))
			{
				db.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
				using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					// The list is read-only once built, so it is opened for Add only while rows
					// are loaded and closed again afterwards. Change notifications are switched
					// off in the meantime so that no event is raised per row. If the procedure
					// returns no rows, the result is an empty read-only list.
					this.RaiseListChangedEvents = false;
					this.IsReadOnly = false;
					while (reader.Read())
					{
						this.Add(EngagementAndParentArchived.GetItem(reader));
					}
					this.IsReadOnly = true;
					this.RaiseListChangedEvents = true;
				}
			}

		}
		#endregion
	}
}
