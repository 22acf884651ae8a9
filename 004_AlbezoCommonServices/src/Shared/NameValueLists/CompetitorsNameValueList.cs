/*
 * Loads read-only lists of competitors from SQL Server, keyed by competitor Guid, where each value
 * is a Result carrying the id, name, a tree level and a parent id. Each public static factory
 * wraps its arguments in a criteria object and calls DataPortal.Fetch, and CSLA dispatches to the
 * DataPortal_Fetch overload whose parameter type matches that criteria. Every fetch follows the
 * same sequence: unlock the list and silence change events, run a parameterised query, add one
 * pair per row, then relock and re-enable events. The search fetches filter by a LIKE pattern and
 * cap rows at MaxRecords + 1, while the full-list fetch has no cap.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{

	/// <summary>Provides users with the currently defined list of competitors in the system.</summary>
	[Serializable()]
	public class CompetitorsNameValueList : CPNameValueListBase<Guid, CompetitorsNameValueList.Result>
	{

        /// <summary>Fetches an instance of this object from the database.</summary>
        public static CompetitorsNameValueList GetList(bool bITD)	{

            // The bool is wrapped in SingleCriteria<bool> so the portal routes to the
            // DataPortal_Fetch overload taking that type, where it becomes the @bITD value
            // compared against each category's flag.
            return DataPortal.Fetch<CompetitorsNameValueList>(new SingleCriteria<bool>(bITD));
		}

        /// <summary>Fetches homonymous competitors by names</summary>
        public static CompetitorsNameValueList GetCompetitorsByInputLetter(bool itd, string searchString, int maxRecords)
        {
            // searchString reaches the LIKE clause unchanged, so any wildcard such as a trailing
            // '%' must already be in it; maxRecords 20 lets up to 21 rows come back.
            return DataPortal.Fetch<CompetitorsNameValueList>(new CriteriaGetCompetitorsByInputLetter(itd, searchString, maxRecords));
        }
        
        /// <summary>Gets project primary objectives by input letter</summary>
        public static CompetitorsNameValueList GetProjectPrimaryObjectiveByInputLetter(Guid projectId, string searchString
            , int maxRecords)
        {
            // Unlike the other searches this one takes no flag: the query fixes the category flag
            // at 1 and limits competitors to those listed as objectives of projectId.
            return DataPortal.Fetch<CompetitorsNameValueList>(new CriteriaGetProjectPrimaryObjectiveByInputLetter(projectId, searchString, maxRecords));
        }

        /// <summary>Gets Competitors by opportunity Id</summary>
        public static CompetitorsNameValueList GetOppCompetitorsByInputLetter(Guid opportunityId, bool bITD
            , string searchString, int maxRecords)
        {
            // Combines both filters: the competitor must be linked to opportunityId and belong to
            // a non-deleted category whose flag equals bITD, with the same name pattern and row
            // cap as the other searches.
            return DataPortal.Fetch<CompetitorsNameValueList>(new CriteriaGetOppCompetitorsByInputLetter(opportunityId, bITD, searchString, maxRecords));
        }

        /// <summary>Called by the server-side DataPortal to retrieve a list of rows from the database.</summary>
        protected void DataPortal_Fetch(SingleCriteria<bool> criteria)
        {
            // Events are silenced while rows load so bound consumers do not get a notification for
            // every Add.
            this.RaiseListChangedEvents = false;
            // The list is read-only after a fetch, so it must be unlocked before Add is allowed;
            // the lock is restored at the end.
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            // Every row gets a constant tree level of 1 and a NULL parent, so all results form one
            // flat level. DISTINCT collapses the repeats a competitor would produce when linked to
            // several qualifying categories.
            sb.Append("SELECT DISTINCT 1 tree_level, C.CompetitorId sPid, C.name Name, null parentId ");
            sb.Append("    FROM Competitors C, CompetitorCategory CC, CompetitorCategoryLink CCL ");
            // ISNULL maps a NULL category flag to 0, so with @bITD false, categories whose flag is
            // unset match as well as those set to 0.
            sb.Append("    WHERE  C.CompetitorId = CCL.CompetitorId and CCL.CategoryId = CC.CategoryId and ISNULL(CC.ITD, 0) = @bITD ");
            sb.Append("    AND C.Deleted=0 and CC.Deleted = 0 ");
            // Ordering by id after name gives a fixed order among competitors with identical
            // names.
            sb.Append("    ORDER BY C.name, C.competitorId ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                // The flag is sent as a typed parameter rather than written into the SQL text.
                database.AddInParameter(dbCommand, "@bITD", DbType.Boolean, criteria.Value);

                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (dr.Read())
                    {
                        // The competitor id is both the pair key and the CompetitorId inside the
                        // Result, so the key and the value's id always agree.
                        this.Add(new NameValuePair(dr.GetGuid("sPid"), new Result(dr.GetGuid("sPid"), dr.GetString("Name"), dr.GetInt32("tree_level"), dr.GetGuid("parentId"))));
                    }
                }
            }

            // Relocked before events are re-enabled, so the list is read-only again by the time
            // consumers can react.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>Fetches homonymous competitors by names</summary>
        protected void DataPortal_Fetch(CriteriaGetCompetitorsByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            // TOP (@MaxRecords + 1) asks for one row more than the limit, so a result holding
            // MaxRecords + 1 entries shows that more matches existed; for MaxRecords 10 up to 11
            // rows arrive. DISTINCT is applied before TOP, so the cap counts distinct competitors.
            sb.Append("SELECT DISTINCT TOP (@MaxRecords + 1) ");
            sb.Append("    1 tree_level, C.CompetitorId sPid, C.name Name, null parentId ");                        
            sb.Append("    FROM Competitors C, CompetitorCategory CC, CompetitorCategoryLink CCL ");
            sb.Append("    WHERE  C.CompetitorId = CCL.CompetitorId and CCL.CategoryId = CC.CategoryId and ISNULL(CC.ITD, 0) = @bITD ");
            sb.Append("    AND C.Deleted=0 and CC.Deleted = 0 ");
            // The pipe is declared the escape character, so a literal '%', '_' or '[' in a name
            // must be prefixed with '|'; for example '50|%%' matches names starting with "50%".
            sb.Append("    AND C.Name LIKE @SearchString ESCAPE '|' ");
            sb.Append("    ORDER BY C.name, C.competitorId ");
       
            using(DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(dbCommand, "@bITD", DbType.Boolean, criteria.ITD);
                // Bound as DbType.String; the text reaches LIKE exactly as given, with no
                // wildcards added here.
                database.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.SearchString);
                database.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using(CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while(dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("sPid"), new Result(dr.GetGuid("sPid"), dr.GetString("Name"), dr.GetInt32("tree_level"), dr.GetGuid("parentId"))));
                    }
                }
            }
            
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>Gets primary objectives by input letter</summary>
        protected void DataPortal_Fetch(CriteriaGetProjectPrimaryObjectiveByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT TOP (@MaxRecords + 1) ");
            sb.Append("    1 tree_level, C.CompetitorId sPid, C.Name Name, NULL ParentId ");                        
            // WITH (NOLOCK) reads without taking shared locks, so the query does not wait on
            // concurrent writers.
            sb.Append("FROM Competitors C WITH (NOLOCK) ");
            // A competitor qualifies only when its CompetitorId appears as an ObjectiveId of the
            // given project in ProjectObjectives.
            sb.Append("INNER JOIN ProjectObjectives PO WITH (NOLOCK) ON C.CompetitorId = PO.ObjectiveId ");
            sb.Append("      AND PO.ProjectId = @ProjectId ");
            sb.Append("INNER JOIN CompetitorCategoryLink CCL WITH (NOLOCK) ON C.CompetitorId = CCL.CompetitorId ");
            sb.Append("INNER JOIN CompetitorCategory CC WITH (NOLOCK) ON CCL.CategoryId = CC.CategoryId ");
            // With inner joins, putting the category conditions in the join keeps a competitor
            // only through a link to a non-deleted category whose flag is 1.
            sb.Append("      AND CC.ITD = 1 AND CC.Deleted = 0x0 ");
            sb.Append("WHERE C.Deleted = 0 ");
            sb.Append("      AND C.Name LIKE @SearchString ESCAPE '|' ");
            sb.Append("ORDER BY C.Name, C.CompetitorId ");
       
            using(DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(dbCommand, "@ProjectId", DbType.Guid, criteria.ProjectId);
                database.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.SearchString);
                database.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using(CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while(dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("sPid"), new Result(dr.GetGuid("sPid"), dr.GetString("Name"), dr.GetInt32("tree_level"), dr.GetGuid("ParentId"))));
                    }
                }
            }
            
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>Gets Competitors by Opportunity Id</summary>
        protected void DataPortal_Fetch(CriteriaGetOppCompetitorsByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT TOP (@MaxRecords + 1) ");
            sb.Append("    1 tree_level, C.CompetitorId sPid, C.Name Name, NULL ParentId ");                        
            sb.Append("FROM Competitors C WITH (NOLOCK) ");
            // Competitors are restricted to those linked to the opportunity through
            // OpportunityCompetitors.
            sb.Append("INNER JOIN OpportunityCompetitors PO WITH (NOLOCK) ON C.CompetitorId = PO.CompetitorId ");
            sb.Append("      AND PO.OpportunityId = @OpportunityId ");
            sb.Append("INNER JOIN CompetitorCategoryLink CCL WITH (NOLOCK) ON C.CompetitorId = CCL.CompetitorId ");
            sb.Append("INNER JOIN CompetitorCategory CC WITH (NOLOCK) ON CCL.CategoryId = CC.CategoryId ");
            // Here the flag comes from @ITD with no ISNULL, unlike the full-list and letter
            // searches, so a category with a NULL flag matches neither true nor false.
            sb.Append("      AND CC.ITD = @ITD AND CC.Deleted = 0x0 ");
            sb.Append("WHERE C.Deleted = 0 ");
            sb.Append("      AND C.Name LIKE @SearchString ESCAPE '|' ");
            sb.Append("ORDER BY C.Name, C.CompetitorId ");
       
            using(DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(dbCommand, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                database.AddInParameter(dbCommand, "@ITD", DbType.Boolean, criteria.ITD);
                database.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.SearchString);
                database.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using(CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while(dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("sPid"), new Result(dr.GetGuid("sPid"), dr.GetString("Name"), dr.GetInt32("tree_level"), dr.GetGuid("ParentId"))));
                    }
                }
            }
            
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        /// <summary>
        /// CriteriaGetCompetitorsByInputLetter
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetCompetitorsByInputLetter : CPCriteriaBase<CriteriaGetCompetitorsByInputLetter>
        {
            #region constructors

            /// <summary>Constructor</summary>
            internal CriteriaGetCompetitorsByInputLetter()
            {}

            /// <summary>Constructor</summary>
            internal CriteriaGetCompetitorsByInputLetter(bool itd, string searchString, int maxRecords)
            {
                // Values go through LoadProperty into registered CSLA properties, so they travel
                // with the criteria when the portal serializes it to the server.
                this.ITD = itd;
                SearchString = searchString;
                this.MaxRecords = maxRecords;
            }

            #endregion
            /// <summary>
            /// Registered once per type; the lambda names the property so CSLA can tie this field
            /// to ITD.
            /// </summary>
            public static readonly PropertyInfo<bool> ITDProperty = RegisterProperty<bool>(c => c.ITD);
            /// <summary>Gets and sets the ITD flag</summary>
            internal bool ITD
            {
                // ReadProperty and LoadProperty do not run CSLA authorization checks, so these
                // internal accessors work on the server without any permission rules.
                get { return ReadProperty(ITDProperty); }
                set { LoadProperty(ITDProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            /// <summary>Gets and sets the Search string</summary>
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c=> c.MaxRecords);
            /// <summary>Gets or sets the maximum record count.</summary>
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
        }  

        /// <summary>CriteriaGetProjectPrimaryObjectiveByInputLetter</summary>
        [Serializable]
        protected internal class CriteriaGetProjectPrimaryObjectiveByInputLetter : CPCriteriaBase<CriteriaGetProjectPrimaryObjectiveByInputLetter>
        {
            #region constructors

            /// <summary>Constructor</summary>
            internal CriteriaGetProjectPrimaryObjectiveByInputLetter()
            { }

            /// <summary>Constructor</summary>
            internal CriteriaGetProjectPrimaryObjectiveByInputLetter(Guid projectId, string searchString, int maxRecords)
            {
                // Same pattern as the letter search criteria, with ProjectId in place of the flag
                // that this query fixes itself.
                ProjectId = projectId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
            #endregion

            public static readonly PropertyInfo<Guid> ProjectIdProperty
                = RegisterProperty<Guid>(c => c.ProjectId);
            /// <summary>Gets and sets the project identifier</summary>
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty
                = RegisterProperty<string>(c => c.SearchString);
            /// <summary>Gets and sets the Search string</summary>
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty
                = RegisterProperty<int>(c => c.MaxRecords);
            /// <summary>Gets or sets the maximum record count.</summary>
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
        }

        /// <summary>CriteriaGetOppCompetitorsByInputLetter</summary>
        [Serializable]
        protected internal class CriteriaGetOppCompetitorsByInputLetter : CPCriteriaBase<CriteriaGetOppCompetitorsByInputLetter>
        {
            #region constructors

            /// <summary>Constructor</summary>
            internal CriteriaGetOppCompetitorsByInputLetter()
            { }

            /// <summary>Constructor</summary>
            internal CriteriaGetOppCompetitorsByInputLetter(Guid opportunityId, bool bITD, string searchString, int maxRecords)
            {
                OpportunityId = opportunityId;
                ITD = bITD;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
            #endregion

            public static readonly PropertyInfo<Guid> OpportunityIdProperty
                = RegisterProperty<Guid>(c => c.OpportunityId);
            /// <summary>Gets or Sets the OpportunityId</summary>
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> ITDProperty
                = RegisterProperty<bool>(c => c.ITD);
            /// <summary>Gets and sets the ITD flag</summary>
            internal bool ITD
            {
                get { return ReadProperty(ITDProperty); }
                set { LoadProperty(ITDProperty, value); }
            }
            public static readonly PropertyInfo<string> SearchStringProperty
                = RegisterProperty<string>(c => c.SearchString);
            /// <summary>Gets and sets the Search string</summary>
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty
                = RegisterProperty<int>(c => c.MaxRecords);
            /// <summary>Gets or sets the maximum record count.</summary>
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
        }

        /// <summary>
        /// Result
        /// </summary>
        [Serializable]
        public class Result 
            : CPReadOnlyBase<Result>
        {
            #region properties

            /// <summary>Gets a competitor identifier</summary>
            public static readonly PropertyInfo<Guid> CompetitorIdProperty = RegisterProperty<Guid>(c => c.CompetitorId);
            /// <summary>
            /// Read through GetProperty, which applies CSLA's read authorization, whereas TreeLevel
            /// and ParentId use ReadProperty, which does not; the setter is private so the
            /// constructor fills it.
            /// </summary>
            public Guid CompetitorId
            {
                get { return this.GetProperty(CompetitorIdProperty); }
                private set { this.LoadProperty(CompetitorIdProperty, value); }
            }

            /// <summary>Gets a competitor name</summary>
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public string Name
            {
                get { return this.GetProperty(NameProperty); }
                private set { this.LoadProperty(NameProperty, value); }
            }

            /// <summary>Gets and sets the tree level.</summary>
            public static readonly PropertyInfo<int> TreeLevelProperty = RegisterProperty<int>(c => c.TreeLevel);
            /// <summary>
            /// The setter is public, unlike CompetitorId and Name; every fetch in this class sets
            /// it to 1.
            /// </summary>
            public int TreeLevel
            {
                get { return ReadProperty(TreeLevelProperty); }
                set { LoadProperty(TreeLevelProperty, value); }
            }

            /// <summary>Gets or sets the parent identifier.</summary>
            public static readonly PropertyInfo<Guid> ParentIdProperty = RegisterProperty<Guid>(c => c.ParentId);
            /// <summary>
            /// Each fetch selects NULL for this column, so its value comes from how the reader's
            /// GetGuid treats a null column.
            /// </summary>
            public Guid ParentId
            {
                get { return ReadProperty(ParentIdProperty); }
                set { LoadProperty(ParentIdProperty, value); }
            }
            #endregion 

            #region constructors
            /// <summary>Constructor</summary>
            public Result()
            {
            }

            /// <summary>Constructor</summary>
            public Result(Guid competitorId, string name, int treeLevel, Guid parentId)
            {
                // The constructor is where CompetitorId and Name receive their values, through
                // their private setters.
                this.CompetitorId = competitorId;
                this.Name = name;
                this.TreeLevel = treeLevel;
                this.ParentId = parentId;
            }
            #endregion
        }
	}
}
