using System;
using System.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Text;
using Albezo.WebApi.Models;


namespace Albezo.CommonServices.Shared.NameValueLists
{

	[Serializable]
	public class ResourceRequestBillingRoleNameValueList : CPNameValueListBase<Guid, string>
	{

		/// <summary>
		/// Get the ResourceRequestBillingRole List.
		/// </summary>
		/// <returns></returns>
		public static ResourceRequestBillingRoleNameValueList GetList(Guid billingOfficeId, string searchString)
		{
			// Int32.MaxValue serves as the row cap here, so in practice every matching role is
			// returned.
			return (Csla.DataPortal.Fetch<ResourceRequestBillingRoleNameValueList>(new CriteriaGetBillingRole(billingOfficeId, searchString, Int32.MaxValue)));
		}

		/// <summary>
		/// Get the ResourceRequestBillingRole List with max records.
		/// </summary>
		/// <returns></returns>
		public static ResourceRequestBillingRoleNameValueList GetList(Guid billingOfficeId, string searchString, int maxRecord)
		{
			// maxRecord feeds TOP directly. Zero returns an empty list, and SQL Server rejects a
			// negative TOP value, so the fetch fails.
			return (Csla.DataPortal.Fetch<ResourceRequestBillingRoleNameValueList>(new CriteriaGetBillingRole(billingOfficeId, searchString, maxRecord)));
		}

		/// <summary>
		/// Loads this object from the DataPortal.
		/// </summary>
		/// <param name="criteria"></param>
		protected void DataPortal_Fetch(CriteriaGetBillingRole criteria)
		{
			// Events stay off while rows are added one at a time, so bound controls see a single
			// refresh instead of one change per row.
			RaiseListChangedEvents = false;

			// The list must be writable for Add to work. It is locked again at the end, so callers
			// only ever get a read-only list.
			IsReadOnly = false;

			var db = CPUtilities.CreateDatabase();

			StringBuilder stringBuilder = new StringBuilder(512);
			// TOP is parameterised, so the cap is applied by the server and not by trimming rows
			// in the reader loop.
			stringBuilder.Append("SELECT TOP (@MaxRecords)  BillingRoleId, ");
			stringBuilder.Append("       Description  ");
			// NOLOCK lets the lookup read uncommitted rows rather than wait on locks held by
			// concurrent edits.
			stringBuilder.Append("FROM   BillingRole WITH (NOLOCK) ");
			stringBuilder.Append("WHERE Deleted = 0 AND BillingOfficeId = @BillingOfficeId ");
			// The search string goes into LIKE unchanged. The caller supplies its own wildcards,
			// such as "%mgr%" for a substring match, and escapes literal %, _ or [ with a leading
			// '|'.
			stringBuilder.Append("AND Description like @SearchString  ESCAPE '|' ");
			// Roles come back in description order, so with a cap the first N alphabetically are
			// the ones kept.
			stringBuilder.Append("ORDER BY Description ");

			using (var command = CPUtilities.GetSqlStringCommand(db, stringBuilder.ToString()))
			{
				db.AddInParameter(command, "@MaxRecords", DbType.Int32,criteria.MaxRecords);
                db.AddInParameter(command, "@BillingOfficeId", DbType.Guid,criteria.BillingOfficeId);
                db.AddInParameter(command, "@SearchString", DbType.String, criteria.SearchString);

				using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
				{
					while (reader.Read())
						Add(new NameValuePair(reader.GetGuid("BillingRoleId"), reader.GetString("Description")));
				}
			}


			IsReadOnly = true;

			RaiseListChangedEvents = true;
		}

		/// <summary>
		/// The criteria travels through the data portal, so it must be serializable.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetBillingRole : CPCriteriaBase<CriteriaGetBillingRole>
		{
			public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
			internal Guid BillingOfficeId
			{
				get { return ReadProperty(BillingOfficeIdProperty); }
				set { LoadProperty(BillingOfficeIdProperty, value); }
			}
			/// <summary>
			/// Get or sets the search string for this line item
			/// </summary>
			public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
			internal String SearchString
			{
				get { return ReadProperty(SearchStringProperty); }
				set { LoadProperty(SearchStringProperty, value); }
			}


			public static readonly PropertyInfo<Int32> MaxRecordsProperty = RegisterProperty<Int32>(c => c.MaxRecords);
			internal Int32 MaxRecords
			{
				get { return ReadProperty(MaxRecordsProperty); }
				set { LoadProperty(MaxRecordsProperty, value); }
			}

			/// <summary>
			/// Initialise the Criteria Get with an empty constructor to ensure that it is serializable
			/// </summary>
			internal CriteriaGetBillingRole()
			{	/* Required by child objects */
			}

			/// <summary>
			/// Initialises the Criteria Get with maxRecord
			/// </summary>
			/// <param name="searchString">The search pattern for the billing role description</param>
			internal CriteriaGetBillingRole(Guid billingOfficeId, string searchString, int maxRecord)
			{
				BillingOfficeId = billingOfficeId;
				SearchString = searchString;
				MaxRecords = maxRecord;
			}
		}

	}
}
