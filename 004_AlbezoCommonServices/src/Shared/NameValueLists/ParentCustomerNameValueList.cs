/*
 * Builds a read-only list of parent customers keyed by Guid with their names as values, and
 * separately counts matching parent customers. GetParentCustomers packs its five arguments into a
 * criteria object for the CSLA data portal, whose fetch calls GetParentCustomerList and adds one
 * pair per returned row. GetParentCustomerRowCount skips the data portal and calls
 * CountParentCustomer directly, always sending an action of 1 and no row cap, so its count can sit
 * beside a capped list fetched with action 1.
 */
using System;
using System.Data;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	// <summary>
	/// ParentCustomerNameValueList (CONCRETE) (read only list).<br/>
	/// This is a generated <see cref="CPNameValueListBase{T,C}"/> base class.
	/// </summary>
	[Serializable]
	public class ParentCustomerNameValueList : CPNameValueListBase<Guid, string>
	{
		#region Factory Methods
		/// <summary>
		/// Lookups (page)the ParentCustomerNameValueList.
		/// </summary>
		public static ParentCustomerNameValueList GetParentCustomers(string customerId, Guid resourceId, int action, string searchLetter, int maxRecords)
		{
			// customerId, action, searchLetter and maxRecords all pass through to the stored
			// procedure unchanged.
			return Csla.DataPortal.Fetch<ParentCustomerNameValueList>(new CriteriaGetParentCustomers(customerId, resourceId, action, searchLetter, maxRecords));
		}
		#endregion
		#region DataAccess

		/// <summary>
		/// Loads a ParentCustomerNameValueList collection.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetParentCustomers criteria)
		{
			var serverSettings = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

			// Notifications stay off and the read-only lock is lifted only while rows are loaded,
			// because Add is refused on a read-only list.
			RaiseListChangedEvents = false;
			IsReadOnly = false;
			var db = CPUtilities.CreateDatabase();
			using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetParentCustomerList"))
			{

				db.AddInParameter(cmd, "@CustomerId", DbType.String, criteria.CustomerId);
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
				db.AddInParameter(cmd, "@Action", DbType.Int16, criteria.Action);
				db.AddInParameter(cmd, "@SearchLetter", DbType.String, criteria.SearchLetter);
				db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
				using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					// Each row yields a pair keyed by the CustomerId column and valued by the Name
					// column; no rows gives an empty list.
					while (dr.Read())
						Add(new NameValuePair(dr.GetGuid("CustomerId"), dr.GetString("Name")));
				}

			}
			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}

		public static int GetParentCustomerRowCount(string customerId, Guid resourceId,string sSearch)
		{
			var rowsCount = 0;
			var db = CPUtilities.CreateDatabase();
			using (var cmd = CPUtilities.GetStoredProcCommand(db, "CountParentCustomer"))
			{

				db.AddInParameter(cmd, "@CustomerId", DbType.String, customerId);
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
				db.AddInParameter(cmd, "@Action", DbType.Int16, 1);
				db.AddInParameter(cmd, "@SearchLetter", DbType.String, sSearch);
				// ExecuteScalar returns the first column of the first row; Convert.ToInt32 turns a
				// null result into 0 but throws on a DBNull value.
				rowsCount = Convert.ToInt32(db.ExecuteScalar(cmd));
			}
			return rowsCount;
		}


		#endregion

		#region Criteria
		/// <summary>
		/// Serializable criteria that carries all five GetParentCustomers arguments through the
		/// data portal as registered CSLA properties.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetParentCustomers : CPCriteriaBase<CriteriaGetParentCustomers>
		{
			public static readonly PropertyInfo<String> CustomerIdProperty = RegisterProperty<String>(c => c.CustomerId);
			internal String CustomerId
			{
				get { return ReadProperty(CustomerIdProperty); }
				set { LoadProperty(CustomerIdProperty, value); }
			}

			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

			public static readonly PropertyInfo<Int32> ActionProperty = RegisterProperty<Int32>(c => c.Action);
			internal Int32 Action
			{
				get { return ReadProperty(ActionProperty); }
				set { LoadProperty(ActionProperty, value); }
			}

			public static readonly PropertyInfo<String> SearchLetterProperty = RegisterProperty<String>(c => c.SearchLetter);
			internal String SearchLetter
			{
				get { return ReadProperty(SearchLetterProperty); }
				set { LoadProperty(SearchLetterProperty, value); }
			}

			public static readonly PropertyInfo<Int32> MaxRecordsProperty = RegisterProperty<Int32>(c => c.MaxRecords);
			internal Int32 MaxRecords
			{
				get { return ReadProperty(MaxRecordsProperty); }
				set { LoadProperty(MaxRecordsProperty, value); }
			}

			#region Constructor
			internal CriteriaGetParentCustomers()
			{ }
			/// <summary>
			/// Values are copied into the registered properties as given; no argument is checked
			/// here.
			/// </summary>
			internal CriteriaGetParentCustomers(string custId, Guid resourceId,int action,string searchLetter,int maxRecords)
			{
				CustomerId = custId;
				ResourceId = resourceId;
				Action = action;
				SearchLetter = searchLetter;
				MaxRecords = maxRecords;
			}
			#endregion
		}
		#endregion
	}
}
