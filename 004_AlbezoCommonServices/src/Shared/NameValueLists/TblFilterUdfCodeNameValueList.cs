/*
 * Loads a read-only list of user-defined-field codes that pairs each code's Guid with its
 * description text. GetList packs its five arguments into a CriteriaFilter and passes it to the
 * CSLA data portal. The portal then calls DataPortal_Fetch with that criteria. The fetch passes
 * every criteria value to the CP2009UDF_SearchUdfCodes stored procedure and adds one pair per
 * returned row. The class does no filtering of its own, so entity, code type, search text and the
 * row cap all reach the procedure unchanged.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	#region Business Methods
    
    /// <summary>
    /// Marked serializable so the data portal can move the loaded list between where the fetch runs
    /// and the caller.
    /// </summary>
    [Serializable()]
	public class TblFilterUdfCodeNameValueList : CPNameValueListBase<Guid, string>
	{

        #region Factory Methods


        /// <summary>
        /// Fetches the filter report codes by the provided criteria
        /// </summary>
        /// <param name="strEntity">The entity to report against</param>
        /// <param name="strCodeType">The code type to return</param>
        /// <param name="strSearchStr">Used to search code types that may be nested within top-level code types (e.g. TaskType 'Project:Billable')</param>
        /// <param name="intMaxRecord">The max number of records to return</param>
        /// <returns>A list of filter report code names and values</returns>
        public static TblFilterUdfCodeNameValueList GetList(string strEntity, string strCodeType, string strSearchStr, int intMaxRecord, Guid ResourceId)
        {
            // The type of the criteria object decides which DataPortal_Fetch the portal runs;
            // ResourceId is the last argument here but is bound first in the fetch.
            return DataPortal.Fetch<TblFilterUdfCodeNameValueList>(new CriteriaFilter(strEntity, strCodeType, strSearchStr, intMaxRecord, ResourceId));
        }

        #endregion

        #region Data Access

        /// <summary>
        /// The data portal calls this, not callers directly; the list is unlocked for Add and
        /// relocked at the end, so consumers get it read-only.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaFilter criteria)
		{
			// Stops a ListChanged notification for each added row during the load; it is turned
			// back on once all rows are in.
			RaiseListChangedEvents = false;
			IsReadOnly = false;

			// The same database object builds the command, binds the parameters and runs the
			// reader.
			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase dbReporting = CPUtilities.CreateDatabase();

			using (DbCommand objCommand = CPUtilities.GetStoredProcCommand(dbReporting, "CP2009UDF_SearchUdfCodes"))
			{
				// Parameter names must match those the procedure declares; MaxRecord goes over as
				// Int32 exactly as given, including zero or a negative value.
				dbReporting.AddInParameter(objCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
				dbReporting.AddInParameter(objCommand, "@CodeTypes", DbType.String, criteria.CodeType);
				dbReporting.AddInParameter(objCommand, "@Entity", DbType.String, criteria.Entity);
				dbReporting.AddInParameter(objCommand, "@SearchStr", DbType.String, criteria.SearchStr);
				dbReporting.AddInParameter(objCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecord);

				// The nested using blocks dispose the reader and the command even if reading a row
				// throws.
				using (CPSafeDataReader dr = new CPSafeDataReader(dbReporting.ExecuteReader(objCommand)))
				{
					while (dr.Read())
					{
						// The key is the CodeDetail Guid and the value is the Description text;
						// pairs are added in the order the procedure returns its rows.
						Add(new NameValuePair(dr.GetGuid("CodeDetail"), dr.GetString("Description")));
					}
				}
			}

			// Relocks in the reverse order of the unlock at the top of the method.
			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}


        #endregion



        #region Child Classes

        /// <summary>
        /// Carries the fetch arguments and is serializable so it can reach the data portal;
        /// ReadProperty and LoadProperty use CSLA managed fields without authorization checks.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaFilter : CPCriteriaBase<CriteriaFilter>
        {
            internal static PropertyInfo<string> CodeTypeProperty = RegisterProperty<string>(c => c.CodeType);
            internal string CodeType
            {
                get { return ReadProperty(CodeTypeProperty); }
                set { LoadProperty(CodeTypeProperty, value); }
            }

            internal static PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);
            internal string Entity
            {
                get { return ReadProperty(EntityProperty); }
                set { LoadProperty(EntityProperty, value); }
            }

            internal static PropertyInfo<string> SearchStrProperty = RegisterProperty<string>(c => c.SearchStr);
            internal string SearchStr
            {
                get { return ReadProperty(SearchStrProperty); }
                set { LoadProperty(SearchStrProperty, value); }
            }

            internal static PropertyInfo<int> MaxRecordProperty = RegisterProperty<int>(c => c.MaxRecord);
            internal int MaxRecord
            {
                get { return ReadProperty(MaxRecordProperty); }
                set { LoadProperty(MaxRecordProperty, value); }
            }

			internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

            /// <summary>
            /// Stores all five factory arguments as given; null strings are kept as null.
            /// </summary>
            internal CriteriaFilter(string strEntity, string strCodeType, string strSearchStr, int intMaxRecord, Guid gResourceId)
            {
                Entity = strEntity;
                CodeType = strCodeType;
                SearchStr = strSearchStr;
                MaxRecord = intMaxRecord;
                ResourceId = gResourceId;
            }
        }

        [Serializable]
		public class Result : CPReadOnlyBase<Result>
		{
            public static readonly PropertyInfo<string> FilterIdProperty = RegisterProperty<string>(c => c.FilterId);
            public string FilterId
            {
                get { return GetProperty(FilterIdProperty); }
                private set { LoadProperty(FilterIdProperty, value); }
            }

            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
			public string Name
			{
				get { return GetProperty(NameProperty); }
				private set { LoadProperty(NameProperty, value); }
			}

			public static readonly PropertyInfo<bool> DefaultFilterProperty = RegisterProperty<bool>(c => c.DefaultFilter);
			public bool DefaultFilter
			{
				get { return GetProperty(DefaultFilterProperty); }
				private set { LoadProperty(DefaultFilterProperty, value); }
			}

			public static readonly PropertyInfo<bool> SharedProperty = RegisterProperty<bool>(c => c.Shared);
			public bool Shared
			{
				get { return GetProperty(SharedProperty); }
				private set { LoadProperty(SharedProperty, value); }
			}

			public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
			public Guid CreatedBy
			{
				get { return GetProperty(CreatedByProperty); }
				private set { LoadProperty(CreatedByProperty, value); }
			}


			public Result() { }

            public Result(string FilterId, string strName, bool bolDefault, bool bolShared, Guid gCreatedBy)
			{
                this.FilterId = FilterId;
				Name = strName;
				DefaultFilter = bolDefault;
				this.Shared = bolShared;
				CreatedBy = gCreatedBy;

			}
		}
        #endregion

		#endregion //Business Methods





		#region Constructor

		/// <summary>
		/// A public parameterless constructor lets the data portal create the instance before it
		/// calls DataPortal_Fetch.
		/// </summary>
		public TblFilterUdfCodeNameValueList() {}

		#endregion //Constructor

	}
}
