/*
 * Loads read-only lists of workgroup id and display-name pairs from SQL Server, with each list
 * built by one of several queries. Every public static factory wraps its arguments in a criteria
 * object and calls DataPortal.Fetch. CSLA then runs the DataPortal_Fetch overload whose parameter
 * type matches that criteria, so each criteria class exists to select one query. Each fetch
 * unlocks the list, runs parameterized SQL text or a stored procedure, adds one pair per result
 * row in reader order, then locks the list again. Two fetches read values from
 * ApplicationContext.GlobalContext, so those entries must be set before the call.
 */
#region

using System;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;


#endregion
namespace Albezo.CommonServices.Shared.NameValueLists
{
/// <summary>
    /// Name/value list of workgroup ids and names
    /// </summary>
    [Serializable()]
    public class WorkgroupNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Factory Methods

        /// <summary>
        /// Returns a workgroup name list value given a workgroup id
        /// </summary>
        public static WorkgroupNameValueList GetWorkgroupByWorkgroupId(Guid workgroupId)
        {
            // Wraps the id in CSLA's generic SingleCriteria, so the overload taking
            // SingleCriteria<WorkgroupNameValueList, Guid> runs. The result holds zero pairs when
            // no row has that id.
            return DataPortal.Fetch<WorkgroupNameValueList>(new SingleCriteria<WorkgroupNameValueList, System.Guid>(workgroupId));
        }

        /// <summary>
        /// Returns a workgroup name list value given a resource id
        /// </summary>
        public static WorkgroupNameValueList GetResourceWorkgroup(Guid resourceId)
        {
            // The criteria type alone selects the membership query. The list can hold several
            // pairs when the resource belongs to several workgroups.
            return DataPortal.Fetch<WorkgroupNameValueList>(new CriteriaGetResourceWorkgroup(resourceId));
        }

        /// <summary>
        /// Returns a workgroup name list value given the first letter(s) of a 
        /// workgroup name.  The search string can contain full words in order to perform a
        /// search for workgroups that contain more than one word in the name.
        /// </summary>
        public static WorkgroupNameValueList GetWorkgroupsByInputLetter(string searchString, int maxRecords)
        {
            // searchString reaches SQL LIKE unchanged, so the caller supplies any % wildcards and
            // escapes a literal %, _ or [ with '|'. The list can hold up to maxRecords + 1 pairs.
            return DataPortal.Fetch<WorkgroupNameValueList>(new CriteriaGetWorkgroupsByInputLetter(searchString, maxRecords));
        }

        /// <summary>
        /// Returns a list of Workgroups for Team/Workgroup tab in management console
        /// </summary>
        public static WorkgroupNameValueList GetWorkgroupsByGlobalWorkgroupId(Guid globalWorkgroupId, string searchString)
        {
            // An empty searchString returns every top-level, non-deleted workgroup under the
            // global workgroup. A non-empty one narrows that set through the name and member
            // matches built in the fetch.
            return DataPortal.Fetch<WorkgroupNameValueList>(new CriteriaGetWorkgroupsByGlobalWorkgroupId(globalWorkgroupId, searchString));
        }

        /// <summary>
        /// Returns a list of Workgroups for Team/Workgroup tab in management console
        /// </summary>
        public static WorkgroupNameValueList GetWorkgroupsByParentWorkgroupId(Guid parentWorkgroupId, string searchString)
        {
            // An empty searchString returns every non-deleted direct child of the parent
            // workgroup. The fetch reads server settings from GlobalContext, so they must be
            // loaded first.
            return DataPortal.Fetch<WorkgroupNameValueList>(new CriteriaGetWorkgroupsByParentWorkgroupId(parentWorkgroupId, searchString));
        }

        /// <summary>
        /// Returns a list of selected Workgroups for a request template
        /// </summary>
        public static WorkgroupNameValueList GetRequestTemplateWorkgroupsSelected(Guid requestTemplateId)
        {
            // Only the Key of each pair is filled; every Value is an empty string.
            return DataPortal.Fetch<WorkgroupNameValueList>(new CriteriaGetRequestTemplateWorkgroupsSelected(requestTemplateId));
        }

        /// <summary>
        /// Returns a list of workgroups that meet the FeaturedResource criteria
        /// </summary>
        public static WorkgroupNameValueList GetWorkgroupsForFeaturedResource(Guid gParentID, string sParentType, string sFeatures, string sNameSearch)
        {
            // Runs a stored procedure and also passes the logged-in user taken from GlobalContext,
            // so that entry must hold a Guid string.
            return DataPortal.Fetch<WorkgroupNameValueList>(new CriteriaGetWorkgroupsForFeatureResource(gParentID, sParentType, sFeatures, sNameSearch));
        }


        /// <summary>
        /// Returns a workgroup name list value given the first letter(s) of a 
        /// workgroup'S NAME or GLOBALWORKGROUP NAME.  The search string can contain full words in order to perform a
        /// search for workgroups that contain more than one word in the name.
        /// </summary>
        public static WorkgroupNameValueList GetWorkgroupsWithGWNameByInputLetter(string searchString, int maxRecords)
        {
            // Same pattern and row limit as GetWorkgroupsByInputLetter, but each Value also
            // carries the global workgroup name in parentheses.
            return DataPortal.Fetch<WorkgroupNameValueList>(new CriteriaGetWorkgroupsWithGWNameByInputLetter(searchString, maxRecords));
        }


        #endregion

        #region Data Access - Criteria

        /// <summary>
        /// Criteria for the resource-membership fetch; its type, not its data, routes
        /// DataPortal.Fetch to the matching overload. The new modifier hides any inherited member
        /// with the same name.
        /// </summary>
        [Serializable()]
        protected internal new class CriteriaGetResourceWorkgroup : CPCriteriaBase<CriteriaGetResourceWorkgroup>
        {
            #region Properties
            /// <summary>
            /// Registers CSLA property metadata; the lambda only names the property, so a rename of
            /// ResourceId keeps the registration in step.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                // ReadProperty and LoadProperty access the managed field directly, without
                // authorization or rule checks.
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            #endregion

            #region Constructor

            /// <summary>
            /// A parameterless constructor lets the object be created without arguments, with its
            /// properties loaded afterwards.
            /// </summary>
            internal CriteriaGetResourceWorkgroup()
            {
                //nothin happens here, move along
            }

            internal CriteriaGetResourceWorkgroup(System.Guid resourceId)
            {
                ResourceId = resourceId;
            }

            #endregion
        }

        /// <summary>
        /// Carries the LIKE pattern and the row limit for the name search.
        /// </summary>
        [Serializable()]
        protected internal new class CriteriaGetWorkgroupsByInputLetter : CPCriteriaBase<CriteriaGetWorkgroupsByInputLetter>
        {
            #region Properties
            public static readonly PropertyInfo<System.String> SearchStringProperty = RegisterProperty<System.String>(c => c.SearchString);
            internal System.String SearchString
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

            #endregion

            #region Constructor
            internal CriteriaGetWorkgroupsByInputLetter()
            {
                //nothin happens here, move along
            }

            /// <summary>
            /// After constructor, before InitializeAttributes
            /// </summary>
            /// <param name="searchString">letter(s) to be searched for</param>
            /// <param name="maxRecords">declares how many records to be retreives</param>
            internal CriteriaGetWorkgroupsByInputLetter(System.String searchString, System.Int32 maxRecords)
            {
                // Values are stored as given; null or empty input is not checked here.
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
            #endregion
        }



        /// <summary>
        /// Criteria for the top-level workgroup search inside one global workgroup; an empty
        /// SearchString switches the fetch to its unfiltered form.
        /// </summary>
        [Serializable()]
        protected internal new class CriteriaGetWorkgroupsByGlobalWorkgroupId : CPCriteriaBase<CriteriaGetWorkgroupsByGlobalWorkgroupId>
        {
            #region Properties
            public static readonly PropertyInfo<System.Guid> GlobalWorkgroupIdProperty = RegisterProperty<System.Guid>(c => c.GlobalWorkgroupId);
            internal System.Guid GlobalWorkgroupId
            {
                get { return ReadProperty(GlobalWorkgroupIdProperty); }
                set { LoadProperty(GlobalWorkgroupIdProperty, value); }
            }

            public static readonly PropertyInfo<System.String> SearchStringProperty = RegisterProperty<System.String>(c => c.SearchString);
            internal System.String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            #endregion

            #region Constructor
            internal CriteriaGetWorkgroupsByGlobalWorkgroupId()
            {
                //nothin happens here, move along
            }

            /// <summary>
            /// After constructor, before InitializeAttributes
            /// </summary>
            /// <param name="globalWorkgroupId">globalWorkgroupId</param>
            /// <param name="searchString">letter(s) to be searched for</param>
            internal CriteriaGetWorkgroupsByGlobalWorkgroupId(Guid globalWorkgroupId, System.String searchString)
            {
                GlobalWorkgroupId = globalWorkgroupId;
                SearchString = searchString;
            }
            #endregion
        }

        /// <summary>
        /// Criteria for listing direct children of one workgroup. SearchString must not be null,
        /// because the fetch reads its Length.
        /// </summary>
        [Serializable()]
        protected internal new class CriteriaGetWorkgroupsByParentWorkgroupId : CPCriteriaBase<CriteriaGetWorkgroupsByParentWorkgroupId>
        {
            #region Properties
            public static readonly PropertyInfo<System.Guid> ParentWorkgroupIdProperty = RegisterProperty<System.Guid>(c => c.ParentWorkgroupId);
            internal System.Guid ParentWorkgroupId
            {
                get { return ReadProperty(ParentWorkgroupIdProperty); }
                set { LoadProperty(ParentWorkgroupIdProperty, value); }
            }

            public static readonly PropertyInfo<System.String> SearchStringProperty = RegisterProperty<System.String>(c => c.SearchString);
            internal System.String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            #endregion

            #region Constructor
            internal CriteriaGetWorkgroupsByParentWorkgroupId()
            {
                //nothin happens here, move along
            }
            
            internal CriteriaGetWorkgroupsByParentWorkgroupId(Guid parentWorkgroupId, string searchString)
            {
                ParentWorkgroupId = parentWorkgroupId;
                SearchString = searchString;
            }
            #endregion
        }

        /// <summary>
        /// Holds only the request template id whose workgroup assignments are read.
        /// </summary>
        [Serializable()]
        protected internal new class CriteriaGetRequestTemplateWorkgroupsSelected : CPCriteriaBase<CriteriaGetRequestTemplateWorkgroupsSelected>
        {
            #region Properties
            public static readonly PropertyInfo<System.Guid> RequestTemplateIdProperty = RegisterProperty<System.Guid>(c => c.RequestTemplateId);
            internal System.Guid RequestTemplateId
            {
                get { return ReadProperty(RequestTemplateIdProperty); }
                set { LoadProperty(RequestTemplateIdProperty, value); }
            }
            #endregion

            #region Constructor

            internal CriteriaGetRequestTemplateWorkgroupsSelected()
            {
                //nothin happens here, move along
            }

            internal CriteriaGetRequestTemplateWorkgroupsSelected(Guid requestTemplateId)
            {
                RequestTemplateId = requestTemplateId;
            }

            #endregion
        }

        /// <summary>
        /// Four values passed one to one to the GetWkgForFeaturedResource stored procedure
        /// parameters.
        /// </summary>
        [Serializable()]
        protected internal new class CriteriaGetWorkgroupsForFeatureResource : CPCriteriaBase<CriteriaGetWorkgroupsForFeatureResource>
        {
            #region Properties
            public static readonly PropertyInfo<System.Guid> ParentIDProperty = RegisterProperty<System.Guid>(c => c.ParentID);
            internal System.Guid ParentID
            {
                get { return ReadProperty(ParentIDProperty); }
                set { LoadProperty(ParentIDProperty, value); }
            }

            public static readonly PropertyInfo<System.String> ParentTypeProperty = RegisterProperty<System.String>(c => c.ParentType);
            internal System.String ParentType
            {
                get { return ReadProperty(ParentTypeProperty); }
                set { LoadProperty(ParentTypeProperty, value); }
            }

            public static readonly PropertyInfo<System.String> FeaturesProperty = RegisterProperty<System.String>(c => c.Features);
            internal System.String Features
            {
                get { return ReadProperty(FeaturesProperty); }
                set { LoadProperty(FeaturesProperty, value); }
            }

            public static readonly PropertyInfo<System.String> NameSearchProperty = RegisterProperty<System.String>(c => c.NameSearch);
            internal System.String NameSearch
            {
                get { return ReadProperty(NameSearchProperty); }
                set { LoadProperty(NameSearchProperty, value); }
            }


            #endregion

            #region Constructor

            internal CriteriaGetWorkgroupsForFeatureResource()
            {
                //nothin happens here, move along
            }

            /// <summary>
            /// Calls base() explicitly, which is the same call the other criteria constructors make
            /// implicitly.
            /// </summary>
            internal CriteriaGetWorkgroupsForFeatureResource(System.Guid gParentID, System.String sParentType, System.String sFeatures, System.String sNameSearch)
                : base()
            {
                ParentID = gParentID;
                ParentType = sParentType;
                Features = sFeatures;
                NameSearch = sNameSearch;
            }

            #endregion
        }

/// <summary>
        /// This internal object is used to get the data retrieved from the WorkgroupWithGWNameSearch function in sql server
        /// it will ape the CriteriaGetWorkGoupsByInputLetter but it will also include the Global Workgroup name
        /// </summary>
        [Serializable()]
        protected internal new class CriteriaGetWorkgroupsWithGWNameByInputLetter : CPCriteriaBase<CriteriaGetWorkgroupsWithGWNameByInputLetter>
        {
            #region Properties
            /// <summary>
            /// Holds the same two values as CriteriaGetWorkgroupsByInputLetter. A separate type is
            /// needed so DataPortal.Fetch picks the global-name query.
            /// </summary>
            public static readonly PropertyInfo<System.String> SearchStringProperty = RegisterProperty<System.String>(c => c.SearchString);
            internal System.String SearchString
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

            #endregion

            #region Constructor
            internal CriteriaGetWorkgroupsWithGWNameByInputLetter()
            {
                //nothin happens here, move along
            }

            /// <summary>
            /// After constructor, before InitializeAttributes
            /// </summary>
            /// <param name="searchString">letter(s) to be searched for</param>
            /// <param name="maxRecords">declares how many records to be retreives</param>
            internal CriteriaGetWorkgroupsWithGWNameByInputLetter(System.String searchString, System.Int32 maxRecords)
            {
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
            #endregion
        }


        #endregion

        #region Data Access - Database Access
        /// <summary>
        /// Unlike the searches, this query has no Deleted filter, so a deleted workgroup is still
        /// returned by its id.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<WorkgroupNameValueList, System.Guid> criteria)
        {
            // Event raising is turned off so bound controls see no change per added row.
            // IsReadOnly must be false because the list refuses Add while read-only. Both flags
            // are restored only after the reader is closed.
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sbGetStaff = new StringBuilder();

            sbGetStaff.Append("SELECT   WorkgroupId, ");
            sbGetStaff.Append("         Name ");
            sbGetStaff.Append("FROM     Workgroup WITH (NOLOCK) ");
            sbGetStaff.Append("WHERE    WorkgroupId = @WorkgroupId");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sbGetStaff.ToString()))
            {
                // The id is sent as the @WorkgroupId parameter rather than written into the SQL
                // text.
                db.AddInParameter(command, "@WorkgroupId", DbType.Guid, criteria.Value);

                // CPSafeDataReader wraps the raw reader and exposes lookup by column name. The
                // using block disposes it before the list is locked again.
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        Add(new NameValueListBase<Guid, string>.NameValuePair(
                                reader.GetGuid("WorkgroupId"),
                                reader.GetString("Name")));
                    }
                }
            }
            // Locks the list again so callers receive it read-only; this must come after every
            // Add.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetResourceWorkgroup criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sbGetStaff = new StringBuilder();

            sbGetStaff.Append("SELECT      w.WorkgroupId, ");
            sbGetStaff.Append("            w.Name ");
            sbGetStaff.Append("FROM        Workgroup w WITH (NOLOCK) ");
            sbGetStaff.Append("INNER JOIN  WorkgroupMember wm WITH (NOLOCK) ON w.WorkgroupId = wm.WorkgroupId ");
            // Comparing Historical with 0x0 keeps only current memberships. Both filters sit in
            // the ON clause, which for an inner join has the same effect as a WHERE. The workgroup
            // itself is not checked for Deleted here.
            sbGetStaff.Append("            AND wm.Historical = 0x0 ");
            sbGetStaff.Append("            AND wm.ResourceId = @ResourceId");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sbGetStaff.ToString()))
            {
                db.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        Add(new NameValueListBase<Guid, string>.NameValuePair(
                                reader.GetGuid("WorkgroupId"),
                                reader.GetString("Name")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetWorkgroupsByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sbGetStaff = new StringBuilder();

            // TOP applies after ORDER BY Name, so the rows are the first MaxRecords + 1 matches in
            // name order. For example, MaxRecords 5 returns at most 6 pairs. The derived table
            // only holds the filter and adds no columns.
            sbGetStaff.Append("SELECT   TOP ( @MaxRecords ");
            sbGetStaff.Append("                 + 1 ) * ");
            sbGetStaff.Append("FROM     (SELECT WorkgroupId, Name ");
            sbGetStaff.Append("          FROM   Workgroup WITH (NOLOCK) ");
            sbGetStaff.Append("          WHERE  Deleted = 0x0 ");
            // ESCAPE '|' makes a pipe before %, _ or [ match that character literally. For
            // example, "50|%%" matches names starting with "50%".
            sbGetStaff.Append("                 AND Name LIKE @SearchString ESCAPE '|' ) AS tbl ");
            sbGetStaff.Append("ORDER BY Name");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sbGetStaff.ToString()))
            {
                // Passed exactly as given; no wildcard is appended here.
                db.AddInParameter(command, "@SearchString", DbType.String, criteria.SearchString);
                db.AddInParameter(command, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        Add(new NameValueListBase<Guid, string>.NameValuePair(
                                reader.GetGuid("WorkgroupId"),
                                reader.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }


        protected void DataPortal_Fetch(CriteriaGetWorkgroupsByGlobalWorkgroupId criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sbGetStaff = new StringBuilder();
           
           
            // DISTINCT keeps each id once. FullName is aliased WorkgroupName, which both the
            // reader and the ORDER BY use.
            sbGetStaff.Append(" SELECT DISTINCT w.WorkgroupId ");
            sbGetStaff.Append("        , w.FullName 'WorkgroupName' ");
            sbGetStaff.Append(" FROM   Workgroup w WITH (NOLOCK) ");

            // With an empty string the join is skipped, and the query lists all non-deleted
            // top-level workgroups of the global workgroup.
            if (criteria.SearchString.Length > 0)
            {
                // The derived table s is a UNION of four id sets, and the inner join keeps only
                // outer rows whose id is in it. UNION also drops ids repeated across branches.
                sbGetStaff.Append(" INNER JOIN ( ");

                // First branch: workgroups in this global workgroup whose own FullName matches.
                sbGetStaff.Append("        SELECT  w.WorkgroupId ");
                sbGetStaff.Append("        FROM    dbo.Workgroup w WITH (NOLOCK) ");
                sbGetStaff.Append("        WHERE   w.GlobalWorkgroupId = @GlobalWorkgroupId ");
                sbGetStaff.Append("                AND w.FullName LIKE @SearchString ESCAPE '|' ");

                sbGetStaff.Append("        UNION  ");

                // Second branch: parents, through WorkgroupRelation, of matching workgroups. A
                // top-level workgroup therefore appears when only one of its children matches.
                sbGetStaff.Append("        SELECT  wr.ParentWorkgroupId AS 'WorkgroupId'  ");
                sbGetStaff.Append("        FROM    dbo.Workgroup w WITH (NOLOCK) ");
                sbGetStaff.Append("        \t    INNER JOIN WorkgroupRelation wr WITH (NOLOCK) ON wr.ChildWorkgroupId = w.WorkgroupId ");
                sbGetStaff.Append("        WHERE   w.GlobalWorkgroupId = @GlobalWorkgroupId ");
                sbGetStaff.Append("                AND w.FullName LIKE @SearchString ESCAPE '|' ");

                sbGetStaff.Append("        UNION   ");

                // Third branch: parents of workgroups that have a current, non-deleted member
                // whose FullName matches. A search by a person's name thus surfaces the workgroup
                // above that person's workgroup.
                sbGetStaff.Append("        SELECT  wr.ParentWorkgroupId AS 'WorkgroupId' ");
                sbGetStaff.Append("        FROM    dbo.Workgroup w WITH (NOLOCK) ");
                sbGetStaff.Append("        \t    INNER JOIN dbo.WorkgroupMember wm WITH (NOLOCK)  ON w.WorkgroupId = wm.WorkgroupId ");
                sbGetStaff.Append("        \t        AND wm.Historical = 0x0 ");
                sbGetStaff.Append("        \t    INNER JOIN WorkgroupRelation wr WITH (NOLOCK) ON wr.ChildWorkgroupId = w.WorkgroupId ");
                sbGetStaff.Append("        \t    INNER JOIN Resources r WITH (NOLOCK) ON wm.ResourceId = r.ResourceId ");
                sbGetStaff.Append("        \t\t\tAND r.Deleted = 0x0 ");
                sbGetStaff.Append("        WHERE   r.FullName LIKE @SearchString ESCAPE '|' ");
                sbGetStaff.Append("        \t    AND w.GlobalWorkgroupId = @GlobalWorkgroupId ");

                sbGetStaff.Append("        UNION   ");

                // Fourth branch: workgroups that directly have such a matching current member.
                sbGetStaff.Append("        SELECT  w.WorkgroupId AS 'WorkgroupId'  ");
                sbGetStaff.Append("        FROM    dbo.Workgroup w WITH (NOLOCK) ");
                sbGetStaff.Append("        \t    INNER JOIN dbo.WorkgroupMember wm WITH (NOLOCK) ON w.WorkgroupId = wm.WorkgroupId ");
                sbGetStaff.Append("        \t\t\tAND wm.Historical = 0x0 ");
                sbGetStaff.Append("        \t    INNER JOIN Resources r WITH (NOLOCK) ON wm.ResourceId = r.ResourceId ");
                sbGetStaff.Append("        \t\t\tAND r.Deleted = 0x0 ");
                sbGetStaff.Append("        WHERE   r.FullName LIKE @SearchString ESCAPE '|' ");
                sbGetStaff.Append("        \t    AND w.GlobalWorkgroupId = @GlobalWorkgroupId ");

                sbGetStaff.Append(" ) s ON w.WorkgroupId = s.WorkgroupId ");
            }


            // This outer filter applies to every branch: only non-deleted rows in the same global
            // workgroup with a NULL Parent remain. For example, child "Night Shift" matches
            // "Night%". Branch one yields it but drops it because it has a Parent. Branch two
            // yields its parent, which stays if that parent is top-level.
            sbGetStaff.Append(" WHERE  w.Deleted = 0x0 AND w.GlobalWorkgroupid = @GlobalWorkgroupId ");
            sbGetStaff.Append("         AND w.Parent IS NULL ");
            sbGetStaff.Append("ORDER BY WorkgroupName");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sbGetStaff.ToString()))
            {
                db.AddInParameter(command, "@GlobalWorkgroupId", DbType.Guid, criteria.GlobalWorkgroupId);
                // Added whether or not the search join was built. The parent-workgroup fetch
                // instead adds it only when its join is present.
                db.AddInParameter(command, "@SearchString", DbType.String, criteria.SearchString);
                

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        Add(new NameValueListBase<Guid, string>.NameValuePair(
                                reader.GetGuid("WorkgroupId"),
                                reader.GetString("WorkgroupName")));
                        
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }


        protected void DataPortal_Fetch(CriteriaGetWorkgroupsByParentWorkgroupId criteria)
        {
            // Reads server settings stored in GlobalContext. If the key is absent the cast yields
            // null, and reading AlternateNameSeparator below throws.
            ServerSettingsInfo ssBO = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];
            
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            
                StringBuilder sbGetStaff = new StringBuilder();

            // Same output shape as the global-workgroup search: WorkgroupId plus FullName as
            // WorkgroupName, ordered by that name.
            sbGetStaff.Append("SELECT  DISTINCT w.WorkgroupId ");
            sbGetStaff.Append("        , w.FullName AS WorkgroupName ");
            sbGetStaff.Append("FROM    dbo.Workgroup w WITH (NOLOCK) ");

            if (criteria.SearchString.Length > 0)
            {
                // The subquery unions two sets of children of the parent. One set is children
                // whose Name or AlternateName matches. The other is children with a current,
                // non-deleted member whose FullName matches.
                sbGetStaff.Append(" INNER JOIN ");
                sbGetStaff.Append("(");
                sbGetStaff.Append("    SELECT  w.workgroupId");
                sbGetStaff.Append("    FROM    WorkgroupRelation wr WITH (NOLOCK) ");
                sbGetStaff.Append(" \t        INNER JOIN Workgroup w WITH (NOLOCK) ON wr.ChildWorkgroupId = w.WorkgroupId ");
                // Children are found through WorkgroupRelation here, but the outer WHERE tests the
                // Workgroup parent column. A child is returned only when both point at the same
                // parent.
                sbGetStaff.Append("    WHERE   wr.ParentWorkgroupId = @ParentWorkgroupId ");
                sbGetStaff.Append(" \t        AND ( w.Name LIKE @SearchString ESCAPE '|' OR w.AlternateName LIKE @SearchString ESCAPE '|') ");
                sbGetStaff.Append("    UNION ");
                sbGetStaff.Append("    SELECT  wm.workgroupId ");
                sbGetStaff.Append(" \tFROM    WorkgroupRelation wr WITH (NOLOCK) ");
                sbGetStaff.Append(" \t        INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wr.ChildWorkgroupId = wm.WorkgroupId ");
                sbGetStaff.Append(" \t            AND wm.Historical = 0x0 ");
                sbGetStaff.Append(" \t        INNER JOIN Resources r WITH (NOLOCK) ON wm.ResourceId = r.ResourceId ");
                sbGetStaff.Append(" \tWHERE   wr.ParentWorkgroupID = @ParentWorkgroupId ");
                sbGetStaff.Append(" \t        AND r.Deleted = 0x0 ");
                sbGetStaff.Append(" \t        AND r.FullName LIKE @SearchString ESCAPE '|' ");
                sbGetStaff.Append(" ) s ON w.WorkgroupId = s.WorkgroupId ");
            }

            // Without a search, this filter alone selects the direct, non-deleted children.
            sbGetStaff.Append("WHERE w.Deleted = 0x0 AND w.parent = @ParentWorkgroupId ");
            sbGetStaff.Append("ORDER BY WorkgroupName ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sbGetStaff.ToString()))
            {
                db.AddInParameter(command, "@ParentWorkgroupId", DbType.Guid, criteria.ParentWorkgroupId);
                // The delimiter can be changed via admin settings, so it is passed in.
                db.AddInParameter(command, "@NameSep", DbType.String, ssBO.AlternateNameSeparator);

                // @SearchString is added only when the join that uses it was appended, so the same
                // Length check guards both places.
                if (criteria.SearchString.Length > 0)
                {
                    db.AddInParameter(command, "@SearchString", DbType.String, criteria.SearchString);
                }

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        Add(new NameValueListBase<Guid, string>.NameValuePair(
                                reader.GetGuid("WorkgroupId"),
                                reader.GetString("WorkgroupName")));
                        
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetRequestTemplateWorkgroupsSelected criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sbGetStaff = new StringBuilder();

            // Reads assignment ids rather than workgroup rows, limited to the AssignmentType
            // literal 'WKG'. Nothing joins to Workgroup, so no name or Deleted check applies.
            sbGetStaff.Append("SELECT  AssignmentId ");
            sbGetStaff.Append("FROM    RequestTemplateAssignments WITH (NOLOCK) ");
            sbGetStaff.Append("WHERE   RequestTemplateId = @RequestTemplateId ");
            sbGetStaff.Append("        AND AssignmentType = 'WKG' ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sbGetStaff.ToString()))
            {
                db.AddInParameter(command, "@RequestTemplateId", DbType.Guid, criteria.RequestTemplateId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        // Value is string.Empty because the query returns no name; only Key
                        // carries data.
                        Add(new NameValueListBase<Guid, string>.NameValuePair(
                                reader.GetGuid("AssignmentId"),
                                string.Empty));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetWorkgroupsForFeatureResource criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            // The stored procedure does the row selection. This method only supplies parameters
            // and maps the WorkgroupId and FullName columns.
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "GetWkgForFeaturedResource"))
            {

                db.AddInParameter(command, "@ParentId", DbType.Guid, criteria.ParentID);
                db.AddInParameter(command, "@ParentType", DbType.String, criteria.ParentType);
                db.AddInParameter(command, "@FeatureCode", DbType.String, criteria.Features);
                db.AddInParameter(command, "@NameSearch", DbType.String, criteria.NameSearch);
                // The logged-in user is read from GlobalContext and parsed with new Guid. A
                // missing entry or a non-Guid string throws before the query runs.
                db.AddInParameter(command, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        Add(new NameValueListBase<Guid, string>.NameValuePair(reader.GetGuid("WorkgroupId"), reader.GetString("FullName")));
                    }
                }
            }


            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetWorkgroupsWithGWNameByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sbGetStaff = new StringBuilder();

            // TOP applies after ORDER BY on the composed name, so the limit keeps the first
            // MaxRecords + 1 entries by that display string.
            sbGetStaff.Append("SELECT   TOP  (@MaxRecords + 1) * ");
            // Builds the display value from the workgroup Name, a space, and the global workgroup
            // Name in parentheses. For example, "Cardiology" and "North" give "Cardiology
            // (North)".
            sbGetStaff.Append("FROM     (SELECT W.WorkgroupId, W.Name + ' (' + GW.Name + ')' AS WorkgroupName ");
            sbGetStaff.Append("          FROM  Workgroup W WITH (NOLOCK) ");
            sbGetStaff.Append("          INNER JOIN GlobalWorkgroup GW WITH (NOLOCK) ON W.GlobalWorkgroupId = GW.GlobalWorkgroupId ");
            // Both the workgroup and its global workgroup must be non-deleted. The inner join also
            // drops workgroups that have no matching global workgroup row.
            sbGetStaff.Append("          WHERE W.Deleted = 0x0 AND GW.Deleted = 0x0 ");
            // Matching uses the workgroup FullName, not the composed string, so typing part of the
            // global workgroup name alone does not match.
            sbGetStaff.Append("                AND W.FullName LIKE @SearchString ESCAPE '|' ");
            sbGetStaff.Append("    ) AS tbl ");
            sbGetStaff.Append("ORDER BY WorkgroupName");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sbGetStaff.ToString()))
            {
                db.AddInParameter(command, "@SearchString", DbType.String, criteria.SearchString);
                db.AddInParameter(command, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        Add(new NameValueListBase<Guid, string>.NameValuePair(
                                reader.GetGuid("WorkgroupId"),
                                reader.GetString("WorkgroupName"))); //WorkgroupName IS Concatenated with GlobalWorkgroupName
                    }
                }
            }

            // Locks the list only after every row is added, as in the other fetches.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
