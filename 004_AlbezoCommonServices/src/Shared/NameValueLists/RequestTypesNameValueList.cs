/*
 * Loads read-only lists of request types from SQL Server. Each entry pairs a string key with a
 * RequestTypeResult that carries the type's code, its description and its per-engagement flags.
 * Every public static factory wraps its arguments in one of the nested criteria classes and hands
 * it to Csla.DataPortal.Fetch, which runs the DataPortal_Fetch overload whose parameter type
 * matches that criteria, or the parameterless one when none is passed. Each fetch turns off
 * list-changed events and the read-only lock, runs a command against the database from
 * CPUtilities.CreateDatabase, adds one pair per result row, then sets the lock and events back on.
 * The columns read, and the RequestTypeResult constructor that holds them, differ from fetch to
 * fetch.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// The key type is string and the value type is the nested RequestTypeResult. Keys are request
	/// type codes in every fetch except the support search, which keys each entry by its
	/// RequestTypeId GUID rendered as a string.
	/// </summary>
	[Serializable()]
	public class RequestTypesNameValueList : Albezo.CommonServices.BO.CPNameValueListBase<string, RequestTypesNameValueList.RequestTypeResult>
	{
		#region Criteria definitions

		/// <summary>
		/// Criteria for the resource and engagement list. The two-argument constructors fill
		/// different fields: one sets ResourceId and EngagementId, the other sets ResourceId and
		/// RequestType and leaves EngagementId at its default.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetRequestTypes : Albezo.CommonServices.BO.CPCriteriaBase<RequestTypesNameValueList.CriteriaGetRequestTypes>
		{
			#region Properties
			/// <summary>
			/// Each value is held as a CSLA managed property through ReadProperty and LoadProperty,
			/// so it travels with the serializable criteria through the data portal.
			/// </summary>
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}
			public static readonly Csla.PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

			internal Guid EngagementId
			{
				get { return ReadProperty(EngagementIdProperty); }
				set { LoadProperty(EngagementIdProperty, value); }
			}
			public static readonly Csla.PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

			internal string RequestType
			{
				get { return ReadProperty(RequestTypeProperty); }
				set { LoadProperty(RequestTypeProperty, value); }
			}
			internal static Csla.PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);

			#endregion

			#region Constructors
			internal CriteriaGetRequestTypes()
			{
			}

			internal CriteriaGetRequestTypes(Guid resourceId, Guid engagementId)
			{
				ResourceId = resourceId;
				EngagementId = engagementId;
			}

			internal CriteriaGetRequestTypes(Guid resourceId, string requestType)
			{
				ResourceId = resourceId;
				RequestType = requestType;
			}
			#endregion
		}

		/// <summary>
		/// Criteria for the type-ahead search. SearchString reaches SQL LIKE unchanged, and
		/// MaxRecords caps the rows returned, plus one.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetRequestTypesByInputLetter : Albezo.CommonServices.BO.CPCriteriaBase<RequestTypesNameValueList.CriteriaGetRequestTypesByInputLetter>
		{
			#region Properties
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}
			public static readonly Csla.PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

			internal Guid EngagementId
			{
				get { return ReadProperty(EngagementIdProperty); }
				set { LoadProperty(EngagementIdProperty, value); }
			}
			public static readonly Csla.PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

			internal string SearchString
			{
				get { return ReadProperty(SearchStringProperty); }
				set { LoadProperty(SearchStringProperty, value); }
			}
			public static readonly Csla.PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);

			internal int MaxRecords
			{
				get { return ReadProperty(MaxRecordsProperty); }
				set { LoadProperty(MaxRecordsProperty, value); }
			}
			public static readonly Csla.PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
			#endregion

			#region Constructors
			internal CriteriaGetRequestTypesByInputLetter()
			{
			}

			internal CriteriaGetRequestTypesByInputLetter(Guid resourceId, Guid engagementId, string searchString, int maxRecords)
			{
				ResourceId = resourceId;
				EngagementId = engagementId;
				SearchString = searchString;
				MaxRecords = maxRecords;
			}
			#endregion
		}

		/// <summary>
		/// Criteria for the client portal list, which needs only the engagement.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetClientPortalRequestTypes : Albezo.CommonServices.BO.CPCriteriaBase<RequestTypesNameValueList.CriteriaGetClientPortalRequestTypes>
		{
			#region Properties
			internal Guid EngagementId
			{
				get { return ReadProperty(EngagementIdProperty); }
				set { LoadProperty(EngagementIdProperty, value); }
			}
			public static readonly Csla.PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
			#endregion


			#region Constructors
			internal CriteriaGetClientPortalRequestTypes()
			{
			}

			internal CriteriaGetClientPortalRequestTypes(Guid engagementId)
			{
				EngagementId = engagementId;
			}
			#endregion
		}

		/// <summary>
		/// Criteria for the list of types for which F_GetRequestTrackSLA returns 1 for the
		/// engagement.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetEngRequestTypes : Albezo.CommonServices.BO.CPCriteriaBase<RequestTypesNameValueList.CriteriaGetEngRequestTypes>
		{
			#region Properties
			internal Guid EngagementId
			{
				get { return ReadProperty(EngagementIdProperty); }
				set { LoadProperty(EngagementIdProperty, value); }
			}
			public static readonly Csla.PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
			#endregion


			#region Constructors
			internal CriteriaGetEngRequestTypes()
			{
			}

			internal CriteriaGetEngRequestTypes(Guid engagementId)
			{
				EngagementId = engagementId;
			}
			#endregion
		}

		/// <summary>
		/// Criteria for the code lookup. An empty RequestType means no code filter is applied.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetEngApiRequestTypes : Albezo.CommonServices.BO.CPCriteriaBase<RequestTypesNameValueList.CriteriaGetEngApiRequestTypes>
		{
			#region Properties
			internal string RequestType
			{
				get { return ReadProperty(RequestTypeProperty); }
				set { LoadProperty(RequestTypeProperty, value); }
			}
			public static readonly Csla.PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);

			#endregion


			#region Constructors
			internal CriteriaGetEngApiRequestTypes()
			{
			}

			internal CriteriaGetEngApiRequestTypes(string requestType)
			{
				RequestType = requestType;
			}
			#endregion
		}

		/// <summary>
		/// Criteria naming one engagement and one request type code, used to read that type's
		/// settings together with its billing type description.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetRequestTypeEngSettings : Albezo.CommonServices.BO.CPCriteriaBase<RequestTypesNameValueList.CriteriaGetRequestTypeEngSettings>
		{
			#region Properties
			internal Guid EngagementId
			{
				get { return ReadProperty(EngagementIdProperty); }
				set { LoadProperty(EngagementIdProperty, value); }
			}
			public static readonly Csla.PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

			internal string RequestType
			{
				get { return ReadProperty(RequestTypeProperty); }
				set { LoadProperty(RequestTypeProperty, value); }
			}
			public static readonly Csla.PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);
			#endregion

			#region Constructors
			internal CriteriaGetRequestTypeEngSettings()
			{
			}

			internal CriteriaGetRequestTypeEngSettings(Guid engagementId, string requestType)
			{
				EngagementId = engagementId;
				RequestType = requestType;
			}
			#endregion
		}

		/// <summary>
		/// Criteria for the support search. When AvailToGuest is true, only guest-available types
		/// are returned; when it is false, no guest filter is applied at all.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetSupportSearchRequestTypes : Albezo.CommonServices.BO.CPCriteriaBase<RequestTypesNameValueList.CriteriaGetSupportSearchRequestTypes>
		{
			#region Properties
			internal string SearchString
			{
				get { return ReadProperty(SearchStringProperty); }
				set { LoadProperty(SearchStringProperty, value); }
			}
			public static readonly Csla.PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);

			internal bool AvailToGuest
			{
				get { return ReadProperty(AvailToGuestProperty); }
				set { LoadProperty(AvailToGuestProperty, value); }
			}
			public static readonly Csla.PropertyInfo<bool> AvailToGuestProperty = RegisterProperty<bool>(c => c.AvailToGuest);

			internal int MaxRecords
			{
				get { return ReadProperty(MaxRecordsProperty); }
				set { LoadProperty(MaxRecordsProperty, value); }
			}
			public static readonly Csla.PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
			#endregion


			#region Constructors
			internal CriteriaGetSupportSearchRequestTypes()
			{
			}

			internal CriteriaGetSupportSearchRequestTypes(string searchString, bool availToGuest, int maxRecords)
			{
				SearchString = searchString;
				AvailToGuest = availToGuest;
				MaxRecords = maxRecords;
			}
			#endregion
		}
		#endregion

		/// <summary>
		/// With a non-empty resourceId the fetch runs the stored procedure path; with Guid.Empty it
		/// reads only the engagement's billing rules.
		/// </summary>
		public static RequestTypesNameValueList GetRequestTypes(Guid resourceId, Guid engagementId)
		{
			return Csla.DataPortal.Fetch<RequestTypesNameValueList>(new CriteriaGetRequestTypes(resourceId, engagementId));
		}

		/// <summary>
		/// Builds criteria with ResourceId and RequestType but no EngagementId, so the fetch sends
		/// EngagementId at its default. If resourceId is Guid.Empty, the inline query runs and
		/// requestType is not used.
		/// </summary>
		public static RequestTypesNameValueList GetRequestTypes(Guid resourceId, string requestType)
		{
			return Csla.DataPortal.Fetch<RequestTypesNameValueList>(new CriteriaGetRequestTypes(resourceId, requestType));
		}

		/// <summary>
		/// Fetches the engagement's types through FT_GetAvailRequestType with 1 as its second
		/// argument.
		/// </summary>
		public static RequestTypesNameValueList GetClientPortalRequestType(Guid engagementId)
		{
			return Csla.DataPortal.Fetch<RequestTypesNameValueList>(new CriteriaGetClientPortalRequestTypes(engagementId));
		}

		/// <summary>
		/// Fetches the types for which SLA tracking returns 1 for the engagement.
		/// </summary>
		public static RequestTypesNameValueList GetEngRequestType(Guid engagementId)
		{
			return Csla.DataPortal.Fetch<RequestTypesNameValueList>(new CriteriaGetEngRequestTypes(engagementId));
		}

		/// <summary>
		/// Passing no criteria makes the data portal call the parameterless DataPortal_Fetch, which
		/// lists all non-deleted types plus one blank entry.
		/// </summary>
		public static RequestTypesNameValueList GetEngReqBRuleRequestTypes()
		{
			return Csla.DataPortal.Fetch<RequestTypesNameValueList>();
		}

		public static RequestTypesNameValueList GetEngApiRequestTypes(string requestType)
		{
			return Csla.DataPortal.Fetch<RequestTypesNameValueList>(new CriteriaGetEngApiRequestTypes(requestType));
		}

		/// <summary>
		/// Normally yields zero or one entry, because the query filters on a single code.
		/// </summary>
		public static RequestTypesNameValueList GetRequestTypeEngSettings(Guid engagementId, string requestType)
		{
			return Csla.DataPortal.Fetch<RequestTypesNameValueList>(new CriteriaGetRequestTypeEngSettings(engagementId, requestType));
		}

		/// <summary>
		/// searchString goes to SQL LIKE as given, so adding wildcards and escaping literal ones
		/// with | is the caller's job; for example, "ab%" matches request type names starting with
		/// ab.
		/// </summary>
		public static RequestTypesNameValueList GetRequestTypesByInputLetter(Guid resourceId, Guid engagementId, string searchString, int maxRecords)
		{
			return Csla.DataPortal.Fetch<RequestTypesNameValueList>(new CriteriaGetRequestTypesByInputLetter(resourceId, engagementId, searchString, maxRecords));
		}

		/// <summary>
		/// Like the type-ahead search, this returns up to maxRecords + 1 rows and needs the caller
		/// to supply the LIKE pattern.
		/// </summary>
		public static RequestTypesNameValueList GetSupportSearchRequestTypes(string searchString, bool availToGuest, int maxRecords)
		{
			return Csla.DataPortal.Fetch<RequestTypesNameValueList>(new CriteriaGetSupportSearchRequestTypes(searchString, availToGuest, maxRecords));
		}

		/// <summary>
		/// Chooses the query by ResourceId: Guid.Empty reads the engagement's billing rules
		/// directly, and any other value runs the GetRequestTypesAvailableForResource procedure.
		/// Both branches feed the same read loop, so both must return every column it reads by
		/// name.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetRequestTypes criteria)
		{
			// Events stay off while rows load so listeners are not notified once per Add, and the
			// lock is lifted because Add is refused on a read-only list. If the query throws, the
			// method leaves before its last two lines and the flags stay in this loading state.
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();
			DbCommand cmd;

			if (criteria.ResourceId.Equals(Guid.Empty))
			{
				StringBuilder sbQuery = new StringBuilder();
				// The aliases RequestType and SLARequired give this inline query the column names
				// the shared read loop expects.
				sbQuery.Append("SELECT\trt.Code, rt.Description 'RequestType', erbr.SLARequiredToEnterprise 'SLARequired', ");
				sbQuery.Append("\r\n");
				sbQuery.Append("\t\terbr.TrackSLA, erbr.RequestBillingType, rt.EnableResDemandInfo, rt.ResDemandInfoMandatory");
				sbQuery.Append("\r\n");
				sbQuery.Append("FROM\tEngRequestBillingRule erbr WITH (NOLOCK) ");
				sbQuery.Append("\r\n");
				sbQuery.Append("\t\tINNER JOIN RequestType rt WITH (NOLOCK) ON erbr.RequestType = rt.Code");
				sbQuery.Append("\r\n");
				// ISNULL(erbr.RequestType,'') <> '' drops rules whose request type is null or
				// empty, and Deleted = 0x0 keeps only rules not marked deleted.
				sbQuery.Append("WHERE erbr.EngagementId = @EngagementId AND ISNULL(erbr.RequestType,'') <> '' AND erbr.Deleted = 0x0");

				cmd = CPUtilities.GetSqlStringCommand(db, sbQuery.ToString());
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
			}
			else
			{
				cmd = CPUtilities.GetStoredProcCommand(db, "GetRequestTypesAvailableForResource");

				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
				// @RequestType is added only when it is non-empty; otherwise the parameter is left
				// out of the call. Only the resourceId and requestType factory sets it.
				if (!string.IsNullOrEmpty(criteria.RequestType))
				{
					db.AddInParameter(cmd, "@RequestType", DbType.String, criteria.RequestType);
				}
			}

			using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
			{
				while (dr.Read())
				{
					// Code serves as both the key and the value's code. RequestBillingType must
					// come back as a byte, and BillingTypeDescription is left empty in this list.
					this.Add(new NameValuePair(dr.GetString("Code"), new RequestTypeResult(dr.GetString("Code"), dr.GetString("RequestType"), dr.GetBoolean("SLARequired"), dr.GetBoolean("TrackSLA"), dr.GetByte("RequestBillingType"), dr.GetBoolean("EnableResDemandInfo"), dr.GetBoolean("ResDemandInfoMandatory"), string.Empty)));
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		protected void DataPortal_Fetch(CriteriaGetRequestTypesByInputLetter criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();
			sb.Append("SELECT TOP (@MaxRecords + 1) ");
			// rc.* must supply Code, RequestType, SLARequired, TrackSLA and RequestBillingType,
			// because the read loop takes them by name.
			sb.Append("       rc.*, rt.EnableResDemandInfo, rt.ResDemandInfoMandatory ");
			sb.Append("FROM   dbo.Ft_getavailrequesttype(@EngagementId,0) rc ");
			sb.Append("INNER JOIN RequestType rt WITH (NOLOCK) ON rc.Code = rt.Code ");
			// A row is kept only when F_isudfavail returns nonzero for the resource and the code.
			// The LIKE uses | as its escape character.
			sb.Append("WHERE  dbo.F_isudfavail(@ResourceId,'RequestType',rc.Code,'') <> 0 ");
			sb.Append("       AND rc.RequestType LIKE @SearchString ESCAPE '|' ");

			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
				db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
				db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						this.Add(new NameValuePair(dr.GetString("Code"), new RequestTypeResult(dr.GetString("Code"), dr.GetString("RequestType"), dr.GetBoolean("SLARequired"), dr.GetBoolean("TrackSLA"), dr.GetByte("RequestBillingType"), dr.GetBoolean("EnableResDemandInfo"), dr.GetBoolean("ResDemandInfoMandatory"), string.Empty)));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Reads every column of FT_GetAvailRequestType with 1 as its second argument, whereas the
		/// other engagement fetches pass 0.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetClientPortalRequestTypes criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();
			sb.Append("SELECT * FROM dbo.FT_GetAvailRequestType(@EngagementId, 1)");

			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// These rows are not joined to RequestType, so both resource-demand flags
						// are fixed at false.
						this.Add(new NameValuePair(dr.GetString("Code"), new RequestTypeResult(dr.GetString("Code"), dr.GetString("RequestType"), dr.GetBoolean("SLARequired"), dr.GetBoolean("TrackSLA"), dr.GetByte("RequestBillingType"), false, false, string.Empty)));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Lists non-deleted types for which F_GetRequestTrackSLA returns 1 for the engagement.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetEngRequestTypes criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();
			sb.Append("SELECT Code, Description as RequestType FROM RequestType  WITH (NOLOCK) WHERE  DBO.F_GetRequestTrackSLA(Code, @EngagementId) = 1 and deleted=0");

			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// Only the code and description come from the query. SLARequired and
						// TrackSLA are false, and the billing type is fixed at 1 for every entry.
						this.Add(new NameValuePair(dr.GetString("Code"), new RequestTypeResult(dr.GetString("Code"), dr.GetString("RequestType"), false, false, 1, false, false, string.Empty)));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		protected void DataPortal_Fetch()
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();

			// EXISTS and NOT EXISTS make the two blank-row selects mutually exclusive. Each yields
			// one identical row per non-deleted type, and UNION collapses these into a single
			// blank row. If there are no non-deleted types at all, neither blank row appears and
			// the list is empty.
			StringBuilder sb = new StringBuilder();
			// Return '' when no items active AvailToGuest
			sb.Append("SELECT '' AS Code, ' ' AS Description, CAST(1 AS BIT) AS AvailToGuest FROM RequestType  ");
			sb.Append("WHERE Deleted = 0 AND EXISTS(SELECT AvailToGuest FROM RequestType WHERE Deleted = 0 AND AvailToGuest=1)  ");
			sb.Append("UNION   ");
			sb.Append(" SELECT '' AS Code, ' ' AS Description, CAST(0 AS BIT) AS AvailToGuest FROM RequestType   ");
			sb.Append("WHERE Deleted = 0 AND NOT EXISTS(SELECT AvailToGuest FROM RequestType WHERE Deleted = 0 AND AvailToGuest=1) ");
			sb.Append("UNION   ");
			// The blank row has Code '' and Description ' ', and ORDER BY Description sorts the
			// whole union. A single space typically sorts ahead of descriptions that start with a
			// letter or digit, so the blank row usually comes first.
			sb.Append("SELECT Code, Description, AvailToGuest FROM RequestType WHERE Deleted = 0  ");
			sb.Append("ORDER BY Description");

			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// Uses the three-argument RequestTypeResult, so the SLA, billing and
						// resource-demand fields keep their defaults.
						this.Add(new NameValuePair(dr.GetString("Code"), new RequestTypeResult(dr.GetString("Code"), dr.GetString("Description"), dr.GetBoolean("AvailToGuest"))));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Lists non-deleted types ordered by description, optionally narrowed to one code.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetEngApiRequestTypes criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();
			sb.Append("SELECT Code, Description, AvailToGuest FROM RequestType  WITH (NOLOCK) WHERE  deleted=0");
			// The condition and its parameter are added under the same test, so the SQL names
			// @RequestType only when it is supplied. UPPER on both sides makes the match
			// case-insensitive: "abc" finds code "ABC".
			if (!criteria.RequestType.Equals(string.Empty))
			{
				sb.Append(" AND UPPER(Code) = UPPER(@RequestType) ");
			}
			sb.Append(" ORDER BY Description ");

			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				if (!criteria.RequestType.Equals(string.Empty))
				{
					db.AddInParameter(cmd, "@RequestType", DbType.String, criteria.RequestType);
				}
				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						this.Add(new NameValuePair(dr.GetString("Code"), new RequestTypeResult(dr.GetString("Code"), dr.GetString("Description"), dr.GetBoolean("AvailToGuest"))));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Reads one type's settings for an engagement. The code filter sits in an inner join's
		/// condition, which narrows rows just as a WHERE would. The second inner join drops the
		/// type if its billing type has no RequestBillingType row.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetRequestTypeEngSettings criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();
			sb.Append("SELECT rc.*, rt.EnableResDemandInfo, rt.ResDemandInfoMandatory, bt.Description ");
			sb.Append("FROM   dbo.Ft_getavailrequesttype(@EngagementId,0) rc ");
			sb.Append("INNER JOIN RequestType rt WITH (NOLOCK) ON rc.Code = rt.Code ");
			sb.Append("       AND RT.Code=@RequestType ");
			sb.Append("INNER JOIN RequestBillingType bt WITH (NOLOCK) ON rc.RequestBillingType = bt.RequestBillingType");

			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
				db.AddInParameter(cmd, "@RequestType", DbType.String, criteria.RequestType);
				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// The Description read here is bt.Description, the billing type's text,
						// and it is stored as BillingTypeDescription.
						this.Add(new NameValuePair(dr.GetString("Code"), new RequestTypeResult(dr.GetString("Code"), dr.GetString("RequestType"), dr.GetBoolean("SLARequired"), dr.GetBoolean("TrackSLA"), dr.GetByte("RequestBillingType"), dr.GetBoolean("EnableResDemandInfo"), dr.GetBoolean("ResDemandInfoMandatory"), dr.GetString("Description"))));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Support search over all non-deleted types by description, returning at most MaxRecords +
		/// 1 rows ordered by description.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetSupportSearchRequestTypes criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();
			sb.Append("SELECT TOP (@MaxRecords + 1) ");
			sb.Append("       RequestTypeId 'ReqTypeId', rt.Code, rt.Description 'RequestType', rt.AvailToGuest ");
			sb.Append("FROM   RequestType rt WITH (NOLOCK) ");
			sb.Append("WHERE  rt.Deleted=0x0 AND rt.Description LIKE @SearchString ESCAPE '|' ");
			// This clause is appended only when AvailToGuest is true. A false value adds no guest
			// condition; it does not exclude guest-available types.
			if (criteria.AvailToGuest) sb.Append("AND  rt.AvailToGuest = 0x1 ");
			sb.Append(" ORDER BY Description ");

			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
				db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// Keyed by RequestTypeId as a GUID string instead of by Code, unlike the
						// other lists.
						this.Add(new NameValuePair(dr.GetGuid("ReqTypeId").ToString(), new RequestTypeResult(dr.GetString("Code"), dr.GetString("RequestType"), dr.GetBoolean("AvailToGuest"))));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Value object for each list entry. Which fields are filled depends on the constructor the
		/// fetch uses.
		/// </summary>
		[Serializable()]
		public class RequestTypeResult
		{
			public string Code { get; set; }
			public string RequestType { get; set; }
			public string BillingTypeDescription { get; set; }
			public bool SLARequired { get; set; }
			public bool TrackSLA { get; set; }
			public byte RequestBillingType { get; set; }
			public bool EnableResDemand { get; set; }
			public bool ResDemandMandatory { get; set; }
			public bool AvailToGuest { get; set; }

			/// <summary>
			/// Used by the engagement and type-ahead fetches. AvailToGuest keeps its default of
			/// false.
			/// </summary>
			public RequestTypeResult(string code, string requestType, bool slaRequired, bool trackSLA, byte billingType, bool enableResDemand, bool resDemandMandatory, string billingTypeDescription)
			{
				this.Code = code;
				this.RequestType = requestType;
				this.SLARequired = slaRequired;
				this.TrackSLA = trackSLA;
				this.RequestBillingType = billingType;
				this.EnableResDemand = enableResDemand;
				this.ResDemandMandatory = resDemandMandatory;
				this.BillingTypeDescription = billingTypeDescription;
			}

			/// <summary>
			/// Used by the lookup, blank-row and support fetches. The SLA and resource-demand flags
			/// stay false, RequestBillingType stays 0, and BillingTypeDescription stays null.
			/// </summary>
			public RequestTypeResult(string code, string requestType, bool availToGuest)
			{
				this.Code = code;
				this.RequestType = requestType;
				this.AvailToGuest = availToGuest;
			}
		}
	}
}
