/*
 * Loads read-only lists of global workgroups, each pair keyed by a Guid with a name as its value,
 * for binding to list controls. Each public static factory puts its arguments into a criteria
 * object and hands it to the CSLA data portal. The portal then runs the DataPortal_Fetch overload
 * whose parameter type matches that object. Every fetch turns off list-changed events and unlocks
 * the list, runs one SQL statement or stored procedure, and adds one pair per row. It then locks
 * the list and turns events back on. The nested criteria classes hold the arguments as registered
 * CSLA properties so they can travel through the portal.
 */
using System;
using System.Text;
using System.Data;
using System.Data.Common;
using Csla.Serialization;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Csla;

namespace Albezo.CommonServices.Shared.NameValueLists {
	/// <summary>
	/// Returns GlobalWorkgroups filtered
	/// on a partial search string.
	/// </summary>
	/// <remarks>
	/// This is a collection of GlobalWorkgroup objects
	/// such that it can be bound to a list control.
	/// </remarks>
	[Serializable()]
	public class GlobalWorkgroupNameValueList : CPNameValueListBase<Guid, string>
	{

		#region Factory Method

		/// <summary>
		/// Searches on global workgroup names, workgroup full names and member resource full names.
		/// The string goes into LIKE unchanged, so the caller supplies any % or _ wildcards and
		/// escapes literal ones with '|'. An empty string returns every non-deleted global
		/// workgroup, and a null string fails when the fetch reads its Length.
		/// </summary>
		public static GlobalWorkgroupNameValueList GetGlobalWorkgroups(string SearchString)
		{
			// SingleCriteria over string routes to the string overload. The Guid-typed
			// SingleCriteria further down is a different closed generic type, so it reaches a
			// different overload.
			return Csla.DataPortal.Fetch<GlobalWorkgroupNameValueList>(new Csla.SingleCriteria<GlobalWorkgroupNameValueList, string>(SearchString));
		}

        /// <summary>
        /// Passes searchString to LIKE unchanged and caps the result at maxRecords plus one row.
        /// </summary>
        public static GlobalWorkgroupNameValueList GetWorkgroupsByInputLetter(string searchString, Int32 maxRecords)
        {
            return Csla.DataPortal.Fetch<GlobalWorkgroupNameValueList>(new CriteriaGetGlobalWorkgroupsByInputLetter(searchString, maxRecords));
        }

		/// <summary>
		/// Returns only the global workgroup ids assigned to a request template, each paired with
		/// an empty name.
		/// </summary>
		public static GlobalWorkgroupNameValueList GetRequestTemplateGlobalWorkgroupsSelected(System.Guid requestTemplateId)
		{
			return Csla.DataPortal.Fetch<GlobalWorkgroupNameValueList>(new Csla.SingleCriteria<GlobalWorkgroupNameValueList, Guid>(requestTemplateId));
		}


		/// <summary>
		/// Prefix match: the fetch appends '%' to SearchString in SQL, so callers pass plain text.
		/// An empty string returns every group that FT_GetAdministeredGWG yields for resId.
		/// </summary>
		public static GlobalWorkgroupNameValueList GetGlobalWorkgroupsForUserSetup(string SearchString, System.Guid resId)
		{
			return Csla.DataPortal.Fetch<GlobalWorkgroupNameValueList>(new CriteriaUserSetup(SearchString, resId));
		}

		/// <summary>
		/// Substring match on global workgroup names or workgroup full names, limited to groups
		/// reached through resId or granted to userId.
		/// </summary>
		public static GlobalWorkgroupNameValueList GetGlobalWorkgroupsForSecurityAccess(string SearchString, System.Guid resId, System.Guid userId)
		{
			return Csla.DataPortal.Fetch<GlobalWorkgroupNameValueList>(new CriteriaSecurityAccess(SearchString, resId, userId));
		}

		/// <summary>
		/// Lists the global workgroups of the resource's non-historical memberships.
		/// </summary>
		public static GlobalWorkgroupNameValueList GetResourceGlobalWorkgroup(System.Guid resourceId)
		{
			return Csla.DataPortal.Fetch<GlobalWorkgroupNameValueList>(new CriteriaGetResourceGlobalWorkgroup(resourceId));
		}

		/// <summary>
		/// No resource id is passed here because the criteria constructor reads it from the CSLA
		/// global context. LoggedInUser must hold a GUID string there before this call.
		/// </summary>
		public static GlobalWorkgroupNameValueList GetGlobalWorkgroupsForFeaturedResource(string sFeature, string sSearchName)
		{

			return Csla.DataPortal.Fetch<GlobalWorkgroupNameValueList>(new CriteriaForFeatureResource(sFeature, sSearchName));
		}
        #endregion

		#region Data Access Code

		#region DataPortal_Fetch Methods

		/// <summary>
		/// With an empty search the statement is just the non-deleted GlobalWorkgroup rows ordered
		/// by name. Otherwise an inner join to a UNION of ids matched on group name, workgroup full
		/// name or member resource full name keeps only groups with at least one hit. UNION drops
		/// repeated ids, so the join does not multiply rows.
		/// </summary>
		protected void DataPortal_Fetch(Csla.SingleCriteria<GlobalWorkgroupNameValueList, string> criteria)
		{
			// Events stay off and the list stays writable while rows are added. Both are restored
			// at the end, which leaves the result read-only to callers.
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder stmt = new StringBuilder();
           
			stmt.Append("SELECT DISTINCT g.GlobalWorkgroupid, g.Name as Name ");
			stmt.Append(" FROM dbo.GlobalWorkgroup g WITH (NOLOCK) ");

			if (criteria.Value.Length > 0)
			{
				stmt.Append(" INNER JOIN ( ");
				// names inside the group
				stmt.Append(" SELECT g.GlobalWorkgroupId ");
				stmt.Append(" FROM   dbo.GlobalWorkgroup g WITH (NOLOCK) ");
				stmt.Append(" WHERE  g.Deleted = 0x0 ");
				stmt.Append(" 	    AND Name LIKE @SearchString ESCAPE '|' ");
				stmt.Append(" UNION  ");
				// names inside the individual workgroups			
				stmt.Append(" SELECT w.GlobalWorkgroupId ");
				stmt.Append(" FROM   dbo.Workgroup w WITH (NOLOCK) ");
				stmt.Append(" WHERE  w.Deleted = 0x0 ");
				stmt.Append(" 	    AND w.FullName LIKE @SearchString  ESCAPE '|' ");
				stmt.Append(" UNION  ");
				// names inside the resources
				stmt.Append(" SELECT wm.GlobalWorkgroupId ");
				stmt.Append(" FROM   dbo.WorkgroupMember wm WITH (NOLOCK) ");
				stmt.Append(" 	    INNER JOIN dbo.Workgroup w WITH (NOLOCK) ON wm.WorkgroupId = w.WorkgroupId ");
				stmt.Append(" 	    INNER JOIN dbo.Resources r WITH (NOLOCK) ON wm.ResourceId = r.ResourceId ");
				// Only current memberships count: Historical must be 0x0, and both the workgroup
				// and the resource must be undeleted.
				stmt.Append(" 			AND wm.Historical = 0x0 ");
				stmt.Append(" WHERE  w.Deleted = 0x0 ");
				stmt.Append(" 	    AND r.Deleted = 0x0 ");
				stmt.Append(" 	    AND r.FullName LIKE @SearchString  ESCAPE '|' ");
				stmt.Append("    ) s ON s.GlobalWorkgroupId = g.GlobalWorkgroupId ");
			}

			// Applies in both shapes of the statement, so a deleted global workgroup is left out
			// even when one of its workgroups or members matches.
			stmt.Append(" WHERE g.Deleted = 0x0 ");
			stmt.Append(" ORDER BY Name ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, stmt.ToString()))
            {
                // The parameter is added only when the SQL references it, under the same condition
                // that built the join.
                if (criteria.Value.Length > 0)
                {
                    db.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.Value);
                }

                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        // The key is the group id and the value is its name. Rows arrive sorted by
                        // name and are appended in that order.
                        this.Add(new NameValuePair(dataReader.GetGuid("GlobalWorkgroupId"), dataReader.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;

		}

        protected void DataPortal_Fetch(CriteriaGetGlobalWorkgroupsByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder stmt = new StringBuilder();
            // TOP (@MaxRecords + 1) asks for one row past the cap. With maxRecords 10 the list
            // holds at most 11 pairs, so a Count above maxRecords shows that more matches exist. A
            // sum below zero is rejected by SQL Server.
            stmt.Append("SELECT   TOP ( @MaxRecords ");
            stmt.Append("                 + 1 ) * ");
            stmt.Append("FROM     (SELECT GlobalWorkgroupId, Name ");
            stmt.Append("          FROM   GlobalWorkgroup WITH (NOLOCK) ");
            stmt.Append("          WHERE  Deleted = 0x0 ");
            // Only the global workgroup's own name is matched here, with no workgroup or member
            // lookup, and the pattern is used exactly as given.
            stmt.Append("                 AND Name LIKE @SearchString ESCAPE '|' ) AS tbl ");
            stmt.Append("ORDER BY Name");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, stmt.ToString()))
            {
                db.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.InputString);
                db.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        this.Add(new NameValuePair(dataReader.GetGuid("GlobalWorkgroupId"), dataReader.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

		/// <summary>
		/// Reads RequestTemplateAssignments rather than GlobalWorkgroup and keeps rows of type
		/// 'GWG'. No names are joined in, so every value is string.Empty and only the keys carry
		/// data.
		/// </summary>
		protected void DataPortal_Fetch(Csla.SingleCriteria<GlobalWorkgroupNameValueList, Guid> criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder stmt = new StringBuilder();

			stmt.Append("SELECT  AssignmentId ");
			stmt.Append("FROM    RequestTemplateAssignments WITH (NOLOCK) ");
			stmt.Append("WHERE   RequestTemplateId = @RequestTemplateId ");
			stmt.Append("        AND AssignmentType = 'GWG'");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, stmt.ToString()))
            {
                db.AddInParameter(dbCommand, "@RequestTemplateId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        this.Add(new NameValuePair(dataReader.GetGuid("AssignmentId"), string.Empty));
                    }
                }
            }

            this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		protected void DataPortal_Fetch(CriteriaUserSetup criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder stmt = new StringBuilder();
			stmt.Append("SELECT DISTINCT g.GlobalWorkgroupId, g.Name ");
			stmt.Append("FROM GlobalWorkgroup g with(nolock) ");
			stmt.Append("INNER JOIN Workgroup w with(nolock) ON g.Globalworkgroupid = w.GlobalWorkgroupid AND W.Deleted=0x0 ");
			stmt.Append("INNER JOIN dbo.FT_GetAdministeredGWG(@ResourceId, 0x1) f ON g.Globalworkgroupid = f.GlobalWorkgroupid ");
			stmt.Append("WHERE g.Deleted=0x0 ");
			if (criteria.InputString.Length > 0)
			{
				// The '%' is appended in SQL, so 'Sal' matches names starting with Sal. A '%'
				// typed by the caller still acts as a wildcard unless escaped with '|'.
				stmt.Append("AND g.Name like @SearchString + '%' ESCAPE '|' ");
			}
			stmt.Append("ORDER BY g.Name ");


            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, stmt.ToString()))
            {

                if (criteria.InputString.Length > 0)
                {
                    db.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.InputString);
                }
                // @ResourceId is always added because the function call appears in every shape of
                // the statement.
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {

                    while (dataReader.Read())
                    {

                        this.Add(new NameValuePair(dataReader.GetGuid("GlobalWorkgroupId"), dataReader.GetString("Name")));
                    }

                }
            }

            this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

        protected void DataPortal_Fetch(CriteriaSecurityAccess criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder sbStmt = new StringBuilder();
			
			sbStmt.AppendFormat(" SELECT	DISTINCT G.Globalworkgroupid ");
			sbStmt.AppendFormat(" 		    , G.Name ");
			sbStmt.AppendFormat(" FROM	    Globalworkgroup G WITH (NOLOCK) ");
			sbStmt.AppendFormat(" 		    INNER JOIN Workgroup W WITH (NOLOCK) ON G.GlobalWorkgroupId = W.GlobalWorkgroupId ");
			sbStmt.AppendFormat(" 			    AND W.Deleted = 0x0 ");
			sbStmt.AppendFormat(" 		    INNER JOIN dbo.FT_GetAdministeredWorkGroup(@ResourceId) F ON G.GlobalWorkgroupId = F.GlobalWorkgroupId ");
			sbStmt.AppendFormat(" WHERE    G.Deleted = 0x0 ");

			if (criteria.InputString.Length > 0)
			{
				// Matches anywhere in the text because '%' is added on both sides, so 'ops' finds
				// 'DevOps Team'. Either the group name or the full name of any of its undeleted
				// workgroups may match.
				sbStmt.AppendFormat(" 		    AND ( G.Name LIKE '%' + @SearchString + '%' ESCAPE '|' ");
				sbStmt.AppendFormat(" 		    OR W.FullName LIKE '%' + @SearchString + '%' ESCAPE '|' ) ");
			}

			sbStmt.AppendFormat(" UNION ");

			sbStmt.AppendFormat(" SELECT	DISTINCT G.Globalworkgroupid ");
			sbStmt.AppendFormat(" 		    , G.Name ");
			sbStmt.AppendFormat(" FROM	    Globalworkgroup G WITH (NOLOCK) ");
			sbStmt.AppendFormat(" 		    INNER JOIN Workgroup W WITH (NOLOCK) ON G.Globalworkgroupid = W.Globalworkgroupid ");
			sbStmt.AppendFormat(" 			    AND W.Deleted = 0x0 ");
			sbStmt.AppendFormat(" 		    INNER JOIN WorkgroupAccessResources R WITH (NOLOCK) ON R.Workgroupid = W.Workgroupid ");
			sbStmt.AppendFormat(" 			    AND R.Workgroupaccessresourceid = @UserId ");
			sbStmt.AppendFormat(" WHERE	G.Deleted = 0x0 ");

			if (criteria.InputString.Length > 0)
			{
				sbStmt.AppendFormat(" 		    AND ( G.Name LIKE '%' + @SearchString + '%' ESCAPE '|' ");
				sbStmt.AppendFormat(" 		    OR W.FullName LIKE '%' + @SearchString + '%' ESCAPE '|' ) ");
			}
			// In a UNION this ORDER BY sorts the combined result, not just the second branch.
			sbStmt.AppendFormat(" ORDER BY g.Name ");


            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sbStmt.ToString()))
            {
                // @SearchString is added even when empty. SQL Server accepts parameters that the
                // statement does not reference.
                db.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.InputString);
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(dbCommand, "@UserId", DbType.Guid, criteria.UserId);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        this.Add(new NameValuePair(dataReader.GetGuid("GlobalWorkgroupId"), dataReader.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// W here aliases Globalworkgroup, so Name is the global workgroup's name. Rows are neither
		/// de-duplicated nor filtered on Deleted, and each non-historical WorkgroupMember row
		/// yields one pair. One global workgroup can therefore appear once per membership.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetResourceGlobalWorkgroup criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

			StringBuilder sbStmt = new StringBuilder();
			sbStmt.AppendFormat("SELECT	Wm.GlobalWorkgroupId ");
			sbStmt.AppendFormat("		, W.Name ");
			sbStmt.AppendFormat("FROM	WorkgroupMember Wm WITH (NOLOCK) ");
			sbStmt.AppendFormat("		INNER JOIN Globalworkgroup W WITH (NOLOCK)ON Wm.GlobalWorkgroupId = W.GlobalWorkgroupId ");
			sbStmt.AppendFormat("WHERE	Wm.Resourceid = @ResourceId ");
			sbStmt.AppendFormat("		AND Wm.Historical = 0x0 ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sbStmt.ToString()))
            {
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        this.Add(new NameValuePair(dataReader.GetGuid("GlobalWorkgroupId"), dataReader.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}


		/// <summary>
		/// Leaves filtering to the GetGWkgForFeaturedResource stored procedure and maps its
		/// EntityID and EntityName columns. The list keeps the order in which the procedure returns
		/// rows.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaForFeatureResource criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "GetGWkgForFeaturedResource"))
            {
                // The feature code and name search pass through unchanged. ResourceId comes from
                // the criteria, which filled it from the global context when it was built.
                db.AddInParameter(dbCommand, "@FeatureCode", DbType.String, criteria.Features);
                db.AddInParameter(dbCommand, "@NameSearch", DbType.String, criteria.NameSearch);
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        this.Add(new NameValuePair(dataReader.GetGuid("EntityID"), dataReader.GetString("EntityName")));
                    }
                }
            }

            this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		#endregion

		#region Criteria

		/// <summary>
		/// Carries the search text and resource id for the user-setup fetch. Both are held as
		/// registered properties so the data portal can serialize them.
		/// </summary>
		[Serializable()]
		protected internal new class CriteriaUserSetup : CPCriteriaBase<CriteriaUserSetup>
		{
			public static readonly PropertyInfo<string> InputStringProperty = RegisterProperty<string>(c => c.InputString);
			internal string InputString
			{
				get { return ReadProperty(InputStringProperty); }
				set { LoadProperty(InputStringProperty, value); }
			}
			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

			#region Factory Methods

			internal CriteriaUserSetup() { }

			internal CriteriaUserSetup(string name, System.Guid resId)
			{
				InputString = name;
				ResourceId = resId;
			}
			#endregion
		}


        /// <summary>
        /// Holds the pattern and the cap for the input-letter fetch. MaxRecords is the requested
        /// maximum, and the query adds one to it.
        /// </summary>
        [Serializable()]
        protected internal new class CriteriaGetGlobalWorkgroupsByInputLetter : CPCriteriaBase<CriteriaGetGlobalWorkgroupsByInputLetter>
        {
            public static readonly PropertyInfo<String> InputStringProperty = RegisterProperty<String>(c => c.InputString);
            internal String InputString
            {
                get { return ReadProperty(InputStringProperty); }
                set { LoadProperty(InputStringProperty, value); }
            }
            public static readonly PropertyInfo<Int32> MaxRecordsProperty = RegisterProperty<Int32>(c => c.MaxRecords);
            internal Int32 MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #region Factory Methods

            internal CriteriaGetGlobalWorkgroupsByInputLetter()
            { /* Require use of factory methods */ }

            internal CriteriaGetGlobalWorkgroupsByInputLetter(String inputstring, Int32 maxRecords)
            { InputString = inputstring; MaxRecords = maxRecords; }
            #endregion
        }

        /// <summary>
        /// Holds the search text, the resource id for the FT_GetAdministeredWorkGroup branch and
        /// the user id matched against WorkgroupAccessResources.
        /// </summary>
        [Serializable()]
        protected internal new class CriteriaSecurityAccess : CPCriteriaBase<CriteriaSecurityAccess>
        {
            public static readonly PropertyInfo<string> InputStringProperty = RegisterProperty<string>(c => c.InputString);
            internal string InputString
            {
                get { return ReadProperty(InputStringProperty); }
                set { LoadProperty(InputStringProperty, value); }
            }
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);
            internal Guid UserId
            {
                get { return ReadProperty(UserIdProperty); }
                set { LoadProperty(UserIdProperty, value); }
            }

            #region Factory Methods

            internal CriteriaSecurityAccess() { }

            internal CriteriaSecurityAccess(string name, System.Guid resId, System.Guid userId)
            {
                InputString = name;
                ResourceId = resId;
                UserId = userId;
            }
            #endregion
        }

		/// <summary>
		/// Holds only the resource id whose memberships are listed.
		/// </summary>
		[Serializable()]
		protected internal new class CriteriaGetResourceGlobalWorkgroup : CPCriteriaBase<CriteriaGetResourceGlobalWorkgroup>
		{
			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}
			#region Factory Methods
			internal CriteriaGetResourceGlobalWorkgroup() { }

			internal CriteriaGetResourceGlobalWorkgroup(System.Guid resourceId)
			{
				ResourceId = resourceId;
			}
			#endregion
		}


		/// <summary>
		/// Holds the feature code, the name search and the resource id passed to the stored
		/// procedure.
		/// </summary>
		[Serializable()]
		protected internal new class CriteriaForFeatureResource : CPCriteriaBase<CriteriaForFeatureResource>
		{
			public static readonly PropertyInfo<string> FeaturesProperty = RegisterProperty<string>(c => c.Features);
			internal string Features
			{
				get { return ReadProperty(FeaturesProperty); }
				set { LoadProperty(FeaturesProperty, value); }
			}
			public static readonly PropertyInfo<string> NameSearchProperty = RegisterProperty<string>(c => c.NameSearch);
			internal string NameSearch
			{
				get { return ReadProperty(NameSearchProperty); }
				set { LoadProperty(NameSearchProperty, value); }
			}
			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}
			#region Factory Methods
			internal CriteriaForFeatureResource()
			{
				/* Require use of factory methods */
			}

			internal CriteriaForFeatureResource(string sFeature, string sSearchName)
			{
				Features = sFeature;
				NameSearch = sSearchName;
				// Reads LoggedInUser from the CSLA global context on the calling side, before the
				// portal is reached. A missing entry throws NullReferenceException, and text that
				// is not a GUID throws FormatException.
				ResourceId = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
			}
			#endregion
		}
		#endregion
		#endregion
	}
}
