/*
 * Loads read-only lists of Guid-to-string pairs from the FindLookupCode stored procedure, either
 * for a whole table within a pair of workgroups or narrowed by a search string and a row cap. Each
 * public factory wraps its arguments in a serializable criteria object and hands it to the CSLA
 * data portal, which runs the DataPortal_Fetch overload whose parameter type matches that
 * criteria. Both fetches unlock the list, add one pair per row taken from the Code and Description
 * columns, then lock it again, so the list handed back is read-only.
 */
using System;
using System.Data;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;


namespace Albezo.CommonServices.Shared.NameValueLists
{
	// <summary>
	/// LookUpCodeNameValueList (CONCRETE) (read only list).<br/>
	/// This is a generated <see cref="CPNameValueListBase{T,C}"/> base class.
	/// </summary>
	[Serializable]
	public class LookUpCodeNameValueList : CPNameValueListBase<Guid, string>
	{
		#region Factory Methods
		/// <summary>
		/// Lookups (page)the LookUpCodeNameValueList.
		/// </summary>
		public static LookUpCodeNameValueList GetLookUpValues(string tableName, Guid globalWorkgroupId, Guid workgroupId)
		{
			// Passing CriteriaGetLookUpValues routes the call to the three-parameter fetch, so no
			// search filter or row limit is sent.
			return Csla.DataPortal.Fetch<LookUpCodeNameValueList>(new CriteriaGetLookUpValues(tableName, globalWorkgroupId,workgroupId));
		}

		/// <summary>
		/// Lookups (page)the LookUpCodeNameValueList.
		/// </summary>
		public static LookUpCodeNameValueList GetLookUpValuesByInputLetter(string tableName, Guid globalWorkgroupId, Guid workgroupId, string searchString, int maxRecords)
		{
			// The criteria type selects the second fetch, which adds @SearchString and @MaxRecords
			// to the same stored procedure call; both values pass through unchanged, so what an
			// empty string or a zero cap does is up to FindLookupCode.
			return Csla.DataPortal.Fetch<LookUpCodeNameValueList>(new CriteriaGetLookUpValuesByInputLetter(tableName, globalWorkgroupId, workgroupId, searchString, maxRecords));
		}
		#endregion

		#region DataAccess

		/// <summary>
		/// Loads a LookUpCodeNameValueList collection.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetLookUpValues criteria)
		{
			// Change notifications are switched off while rows are added so bound consumers see no
			// per-item events, and the read-only flag is lifted because Add is refused on a
			// read-only list.
			RaiseListChangedEvents = false;
			IsReadOnly = false;
			SqlDatabase db = null;
			db = CPUtilities.CreateDatabase();
			using (var cmd = CPUtilities.GetStoredProcCommand(db, "FindLookupCode"))
			{
				db.AddInParameter(cmd, "@TableName", DbType.String,criteria.TableName);
				db.AddInParameter(cmd, "@GlobalWorkGroupId", DbType.Guid, criteria.GlogalWorkgroupId);
				db.AddInParameter(cmd, "@WorkGroupId", DbType.Guid, criteria.WorkgroupId);
				// CPSafeDataReader wraps the raw reader so columns are read by name; the reader
				// and the command are both disposed by their using blocks even if a row fails to
				// load.
				using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// Each row becomes one pair keyed by the Code column with the Description
						// column as its value; an empty result leaves the list empty rather than
						// null.
						Add(new NameValuePair(dr.GetGuid("Code"), dr.GetString("Description")));
					}
				}
			}
			
			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Loads a LookUpCodeNameValueList collection.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetLookUpValuesByInputLetter criteria)
		{
			RaiseListChangedEvents = false;
			IsReadOnly = false;
			SqlDatabase db = null;
            db = CPUtilities.CreateDatabase();
			using (var cmd = CPUtilities.GetStoredProcCommand(db, "FindLookupCode"))
			{
				db.AddInParameter(cmd, "@TableName", DbType.String, criteria.TableName);
				db.AddInParameter(cmd, "@GlobalWorkGroupId", DbType.Guid, criteria.GlogalWorkgroupId);
				db.AddInParameter(cmd, "@WorkGroupId", DbType.Guid, criteria.WorkgroupId);
				// These two extra parameters are the only difference from the unfiltered fetch;
				// the row shape and mapping are the same.
				db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
				db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
				using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						Add(new NameValuePair(dr.GetGuid("Code"), dr.GetString("Description")));
					}
				}
			}

			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}
		#endregion

		#region Criteria
		/// <summary>
		/// Criteria for the unfiltered lookup; it is serializable so it can cross the data portal,
		/// and its values are kept as registered CSLA properties.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetLookUpValues : CPCriteriaBase<CriteriaGetLookUpValues>
		{
			public static readonly PropertyInfo<string> TableNameProperty = RegisterProperty<string>(c => c.TableName);
			internal string TableName
			{
				// ReadProperty and LoadProperty reach the stored value directly, without the
				// authorization checks that GetProperty and SetProperty apply.
				get { return ReadProperty(TableNameProperty); }
				set { LoadProperty(TableNameProperty, value); }
			}

			public static readonly PropertyInfo<Guid> GlogalWorkgroupIdProperty = RegisterProperty<Guid>(c => c.GlogalWorkgroupId);
			internal Guid GlogalWorkgroupId
			{
				get { return ReadProperty(GlogalWorkgroupIdProperty); }
				set { LoadProperty(GlogalWorkgroupIdProperty, value); }
			}

			public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(c => c.WorkgroupId);
			internal Guid WorkgroupId
			{
				get { return ReadProperty(WorkgroupIdProperty); }
				set { LoadProperty(WorkgroupIdProperty, value); }
			}

			#region Constructor
			internal CriteriaGetLookUpValues()
			{ }
			internal CriteriaGetLookUpValues(string tableName ,Guid globalWorkgroupId,Guid workgroupId)
			{
				TableName = tableName;
                GlogalWorkgroupId = globalWorkgroupId;
                WorkgroupId = workgroupId;
			}
			#endregion
		}

		/// <summary>
		/// Criteria for the filtered lookup; it carries the same three values as
		/// CriteriaGetLookUpValues plus the search text and row cap, and its type alone steers the
		/// data portal to the second fetch.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetLookUpValuesByInputLetter : CPCriteriaBase<CriteriaGetLookUpValuesByInputLetter>
		{
			public static readonly PropertyInfo<string> TableNameProperty = RegisterProperty<string>(c => c.TableName);
			internal string TableName
			{
				get { return ReadProperty(TableNameProperty); }
				set { LoadProperty(TableNameProperty, value); }
			}

			public static readonly PropertyInfo<Guid> GlogalWorkgroupIdProperty = RegisterProperty<Guid>(c => c.GlogalWorkgroupId);
			internal Guid GlogalWorkgroupId
			{
				get { return ReadProperty(GlogalWorkgroupIdProperty); }
				set { LoadProperty(GlogalWorkgroupIdProperty, value); }
			}

			public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(c => c.WorkgroupId);
			internal Guid WorkgroupId
			{
				get { return ReadProperty(WorkgroupIdProperty); }
				set { LoadProperty(WorkgroupIdProperty, value); }
			}

			public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
			internal string SearchString
			{
				get { return ReadProperty(SearchStringProperty); }
				set { LoadProperty(SearchStringProperty, value); }
			}

			public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
			internal int MaxRecords
			{
				get { return ReadProperty(MaxRecordsProperty); }
				set { LoadProperty(MaxRecordsProperty, value); }
			}

			#region Constructor
			internal CriteriaGetLookUpValuesByInputLetter()
			{ }
            /// <summary>
            /// Arguments are stored as given with no validation, so a null searchString or a
            /// non-positive maxRecords reaches the stored procedure as is.
            /// </summary>
            internal CriteriaGetLookUpValuesByInputLetter(string tableName, Guid globalWorkgroupId, Guid workgroupId, string searchString, int maxRecords)
			{
                TableName = tableName;
                GlogalWorkgroupId = globalWorkgroupId;
                WorkgroupId = workgroupId;
                SearchString = searchString;
                MaxRecords = maxRecords;
			}
			#endregion
		}
		#endregion
	}
}
