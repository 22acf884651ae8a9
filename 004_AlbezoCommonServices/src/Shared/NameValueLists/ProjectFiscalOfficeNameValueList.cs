/*
 * Loads read-only lists of rows keyed by Guid. One kind lists billing offices with their
 * fiscal-period date range and a flag for whether they are linked to a project. The other lists
 * per-fiscal-year planned, actual and remaining hours, days and FTE figures. Each static factory
 * wraps its arguments in its own criteria object and calls DataPortal.Fetch, which CSLA routes to
 * the DataPortal_Fetch overload whose parameter type matches that criteria. Both fetch methods
 * unlock the list, add one NameValuePair per reader row and lock it again, filling the same
 * ProjectFiscalOfficeResult type through different constructors.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using System;
    using System.Data.Common;
    using System.Data.SqlClient;

    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;

    using Csla;

    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

    [Serializable( )]
    public class ProjectFiscalOfficeNameValueList : CPNameValueListBase<Guid, ProjectFiscalOfficeNameValueList.ProjectFiscalOfficeResult>
    {
        /// <summary>
        /// Returns the billing-office list. The fetch overload taking
        /// CriteriaGetProjectFiscalOffice shows how subProject and taskId choose between its two
        /// queries, and how search and billingOfficeId narrow the second one.
        /// </summary>
        public static ProjectFiscalOfficeNameValueList GetProjectFiscalOffice( Guid taskId, System.Guid projectId, bool subProject, string search, Guid billingOfficeId )
        {
            return DataPortal.Fetch<ProjectFiscalOfficeNameValueList>( new CriteriaGetProjectFiscalOffice( taskId, projectId, subProject, search, billingOfficeId ) );
        }

        public static ProjectFiscalOfficeNameValueList GetProjectFiscalData( System.Guid entityId, string sType, System.Guid userId, string pnd )
        {
            return DataPortal.Fetch<ProjectFiscalOfficeNameValueList>( new CriteriaGetProjectFiscalData( entityId, sType, userId, pnd ) );
        }
        protected void DataPortal_Fetch( CriteriaGetProjectFiscalOffice criteria )
        {
            // The list is made writable and its change events are silenced while rows are added.
            // Both settings are restored at the end, so listeners see one finished read-only list
            // rather than an event per row.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var database = CPUtilities.CreateDatabase( );

            string spName;
            // The task-based query runs only when subProject is true and taskId is non-empty. For
            // example, subProject true with Guid.Empty falls through to the project-and-search
            // query below.
            if ( criteria.SubProject && !criteria.TaskId.Equals(Guid.Empty)) {
                // Returns the offices already recorded in ProjectFiscalOffice for the project that
                // owns @taskId. Each row has the earliest start and latest end among that office's
                // non-deleted fiscal periods in non-deleted fiscal years. The inner join from
                // Project to PFO.ProjectId means ProjectId is never null here, so Selected is 1 on
                // every row.
                spName = "SELECT PFO.FPBillingOfficeId as boId, BO.Description, Min(FP.StartDate) AS StartDate, Max(FP.EndDate) AS EndDate, " +
                         "CASE LEN(ISNULL(CAST(PFO.ProjectId AS VARCHAR(36)), '')) WHEN 0 THEN 0 ELSE 1 END AS Selected " +
                         "FROM  ProjectFiscalOffice PFO  WITH (NOLOCK) INNER JOIN BillingOffice BO  WITH (NOLOCK) ON PFO.FPBillingOfficeId = BO.BillingOfficeId " +
                         "INNER JOIN FiscalYear FY  WITH (NOLOCK) ON BO.BillingOfficeID = FY.BillingOfficeID AND FY.Deleted = 0x0 " +
                         "INNER JOIN FiscalPeriod FP  WITH (NOLOCK) ON FY.FiscalYearId = FP.FiscalYearId AND FP.Deleted = 0x0 " +
                         "INNER JOIN Project P  WITH (NOLOCK) ON P.ProjectId = PFO.ProjectId " +
                         "INNER JOIN Tasks T  WITH (NOLOCK) ON T.ProjectId = P.ProjectId AND T.TaskId = @taskId " +
                         "GROUP BY PFO.FPBillingOfficeId, BO.Description, PFO.ProjectId ";
            }
            else {
                // Lists each non-deleted billing office whose description starts with the search
                // text, with the range of its non-deleted fiscal periods. The left join keeps
                // offices not yet tied to @projectId and gives them Selected 0. Offices that have
                // a ProjectFiscalOffice row for that project get Selected 1.
                spName = "SELECT BO.BillingOfficeId as boId, BO.Description, Min(FP.StartDate) AS StartDate, " +
                         "Max(FP.EndDate) AS EndDate, CASE LEN(ISNULL(CAST(PFO.ProjectId AS VARCHAR(36)), '')) WHEN 0 THEN 0 ELSE 1 END AS Selected " +
                         "FROM BillingOffice BO  WITH (NOLOCK) " +
                         "INNER JOIN FiscalPeriod FP  WITH (NOLOCK) ON BO.BillingOfficeId = FP.BillingOfficeId AND FP.Deleted = 0x0 " +
                         "INNER JOIN  " +
                         "       (SELECT billingofficeid,  " +
                         "         CASE WHEN  " +
                         "             SUM(ROUND(CAST(DATEDIFF(hh, StartDate, DATEADD(mi,59, DATEADD(hh, 23,EndDate))) AS float)/24,0)) =  " +
                         "             ROUND(CAST(DATEDIFF(hh, MIN(StartDate), DATEADD(mi,59, DATEADD(hh, 23,max(EndDate)))) AS float)/24,0)  " +
                         "         THEN 0x0 ELSE 0x1  " +
                         "         END AS HasGap  " +
                         "         FROM fiscalyear WITH (NOLOCK) where deleted = 0x0  " +
                         "         GROUP BY billingofficeid) t  " +
                         " ON BO.BillingOfficeId=t.BillingOfficeId and t.HasGap = 0x0  " +
                         "Left outer Join ProjectFiscalOffice PFO  WITH (NOLOCK) ON PFO.FPBillingOfficeId = BO.BillingOfficeId " +
                         "AND PFO.ProjectId = @projectId WHERE BO.Deleted = 0x0 AND BO.Description LIKE @search + '%' ";

                // A non-empty billingOfficeId narrows the result to that one office, while
                // Guid.Empty leaves all matching offices. The clause has to be appended before the
                // GROUP BY text that follows.
                if ( !criteria.BillingOfficeId.Equals( Guid.Empty ) )
                {
                    spName += "AND BO.BillingOfficeId = @billingOfficeId ";
                }
                spName += "GROUP BY BO.BillingOfficeId, BO.Description, PFO.ProjectId ORDER BY BO.Description";
            }

            // The same command object serves whichever query text was built above.
            using ( var dbCommand = CPUtilities.GetSqlStringCommand( database, spName ) )
            {
                // All four parameters are bound whichever branch built the SQL text.
                database.AddInParameter( dbCommand, "@taskId", System.Data.DbType.Guid, criteria.TaskId );
                database.AddInParameter( dbCommand, "@projectId", System.Data.DbType.Guid, criteria.ProjectId );
                database.AddInParameter( dbCommand, "@search", System.Data.DbType.String, criteria.Search );
                database.AddInParameter( dbCommand, "@billingOfficeId", System.Data.DbType.Guid, criteria.BillingOfficeId );

                using ( var dr = new CPSafeDataReader( database.ExecuteReader( dbCommand ) ) )
                {
                    while ( dr.Read( ) )
                    {
                        // boId becomes both the list key and the result's boId. The integer
                        // Selected column is turned into the bool selected by the constructor.
                        this.Add( new NameValuePair( dr.GetGuid( "boId" ), new ProjectFiscalOfficeResult( dr.GetGuid( "boId" ), dr.GetString( "Description" ), dr.GetDateTime( "startDate" ), dr.GetDateTime( "endDate" ), dr.GetInt32( "selected" ) ) ) );
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Reads per-fiscal-year rows from the stored procedure. It uses the same unlock, add and
        /// relock sequence as the billing-office fetch.
        /// </summary>
        protected void DataPortal_Fetch( CriteriaGetProjectFiscalData criteria )
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var database = CPUtilities.CreateDatabase( );

            using ( var dbCommand = CPUtilities.GetStoredProcCommand( database, "GetProjectFiscalData" ) )
            {
                database.AddInParameter( dbCommand, "@EntityId", System.Data.DbType.Guid, criteria.EntityId );
                database.AddInParameter( dbCommand, "@Type", System.Data.DbType.String, criteria.Type );
                database.AddInParameter( dbCommand, "@UserId", System.Data.DbType.Guid, criteria.UserId );
                database.AddInParameter( dbCommand, "@PNDSetting", System.Data.DbType.String, criteria.PND );

                using ( var dr = new CPSafeDataReader( database.ExecuteReader( dbCommand ) ) )
                {
                    while ( dr.Read( ) )
                    {
                        // Rows are keyed on FiscalYearId. The thirteen-argument constructor leaves
                        // boId, desc and selected at their defaults, so consumers of this list
                        // read FiscalYearId, Name, the nine figures and the two dates.
                        this.Add( new NameValuePair( dr.GetGuid( "FiscalYearId" ), new ProjectFiscalOfficeResult( dr.GetGuid( "FiscalYearId" ), dr.GetString( "Name" ),
                            dr.GetDecimal( "PlannedHours" ), dr.GetDecimal( "ActualHours" ), dr.GetDecimal( "RemainingHours" ),
                            dr.GetDecimal( "PlannedDays" ), dr.GetDecimal( "ActualDays" ), dr.GetDecimal( "RemainingDays" ),
                            dr.GetDecimal( "PlannedFTE" ), dr.GetDecimal( "ActualFTE" ), dr.GetDecimal( "RemainingFTE" ),
                            dr.GetDateTime( "StartDate" ), dr.GetDateTime( "EndDate" ) ) ) );
                    }
                }
            }
            // Relocks the list only after every reader row has been added.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #region Criteria
        /// <summary>
        /// Criteria for the billing-office fetch. Its properties use CSLA's ReadProperty and
        /// LoadProperty, which get and store the registered values without running authorization or
        /// business rules.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetProjectFiscalOffice : CPCriteriaBase<CriteriaGetProjectFiscalOffice>
        {
            public static readonly PropertyInfo<Guid> TaskIdProperty = RegisterProperty<Guid>( c => c.TaskId );
            internal Guid TaskId
            {
                get { return ReadProperty( TaskIdProperty ); }
                set { LoadProperty( TaskIdProperty, value ); }
            }

            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>( c => c.ProjectId );
            internal Guid ProjectId
            {
                get { return ReadProperty( ProjectIdProperty ); }
                set { LoadProperty( ProjectIdProperty, value ); }
            }

            public static readonly PropertyInfo<bool> SubProjectProperty = RegisterProperty<bool>( c => c.SubProject );
            internal bool SubProject
            {
                get { return ReadProperty( SubProjectProperty ); }
                set { LoadProperty( SubProjectProperty, value ); }
            }

            public static readonly PropertyInfo<string> SearchProperty = RegisterProperty<string>( c => c.Search );
            internal string Search
            {
                get { return ReadProperty( SearchProperty ); }
                set { LoadProperty( SearchProperty, value ); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>( c => c.BillingOfficeId );
            internal Guid BillingOfficeId
            {
                get { return ReadProperty( BillingOfficeIdProperty ); }
                set { LoadProperty( BillingOfficeIdProperty, value ); }
            }

            internal CriteriaGetProjectFiscalOffice( )
            {
            }

            /// <summary>
            /// Stores the factory's arguments unchanged; an empty taskId or billingOfficeId is a
            /// meaningful value that the fetch tests against Guid.Empty.
            /// </summary>
            internal CriteriaGetProjectFiscalOffice( Guid taskId, Guid projectId, bool subProject,
                string search, Guid billingOfficeId )
            {
                this.TaskId = taskId;
                this.ProjectId = projectId;
                this.SubProject = subProject;
                this.Search = search;
                this.BillingOfficeId = billingOfficeId;
            }
        }
        #endregion

        /// <summary>
        /// Criteria for the stored-procedure fetch. Type and PND are plain strings handed to the
        /// procedure as they are, and nothing is checked here.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetProjectFiscalData : CPCriteriaBase<CriteriaGetProjectFiscalData>
        {
            public static readonly PropertyInfo<Guid> EntityIdProperty = RegisterProperty<Guid>( c => c.EntityId );
            internal Guid EntityId
            {
                get { return ReadProperty( EntityIdProperty ); }
                set { LoadProperty( EntityIdProperty, value ); }
            }

            public static readonly PropertyInfo<String> TypeProperty = RegisterProperty<string>( c => c.Type );
            internal String Type
            {
                get { return ReadProperty( TypeProperty ); }
                set { LoadProperty( TypeProperty, value ); }
            }

            public static readonly PropertyInfo<String> PNDProperty = RegisterProperty<string>( c => c.PND );
            internal String PND
            {
                get { return ReadProperty( PNDProperty ); }
                set { LoadProperty( PNDProperty, value ); }
            }

            public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>( c => c.UserId );
            internal Guid UserId
            {
                get { return ReadProperty( UserIdProperty ); }
                set { LoadProperty( UserIdProperty, value ); }
            }

            internal CriteriaGetProjectFiscalData() { }
            internal CriteriaGetProjectFiscalData( Guid entityId, string type, Guid userId, string pnd ) {
                this.EntityId = entityId;
                this.Type = type;
                this.UserId = userId;
                this.PND = pnd;
            }
        }


        /// <summary>
        /// Result row shared by both fetches. The first constructor sets boId, desc, startDate,
        /// endDate and selected. The second sets FiscalYearId, Name, the nine hour, day and FTE
        /// figures, and the two dates. Only startDate and endDate are filled by both.
        /// </summary>
        [Serializable]
        public class ProjectFiscalOfficeResult
        {
            public Guid boId { get; set; }

            public string desc { get; set; }

            public DateTime startDate { get; set; }

            public DateTime endDate { get; set; }

            public bool selected { get; set; }

            public System.Guid FiscalYearId { get; set; }

            public string Name { get; set; }

            public decimal PlannedHours { get; set;}

            public decimal ActualHours {get; set;}

            public decimal RemainingHours { get; set; }

            public decimal PlannedDays { get; set; }

            public decimal ActualDays { get; set; }

            public decimal RemainingDays { get; set; }

            public decimal PlannedFTE { get; set; }

            public decimal ActualFTE { get; set; }

            public decimal RemainingFTE { get; set; }

            public ProjectFiscalOfficeResult( Guid boId, string desc, DateTime startDate, DateTime endDate, int selected )
            {
                this.boId = boId;
                this.desc = desc;
                this.startDate = startDate;
                this.endDate = endDate;
                // Any non-zero value counts as selected, so 1 gives true and 0 gives false.
                this.selected = ( selected == 0 ) ? false : true;
            }
            public ProjectFiscalOfficeResult( Guid fiscalYearId, string name, decimal plannedHours, decimal actualHours,
                decimal remainingHours, decimal plannedDays, decimal actualDays, decimal remainingDays, decimal plannedFTE, decimal actualFTE,
                decimal remainingFTE, DateTime startDate, DateTime endDate )
            {
                FiscalYearId = fiscalYearId;
                Name = name;
                PlannedHours = plannedHours;
                ActualHours = actualHours;
                RemainingHours = remainingHours;
                PlannedDays = plannedDays;
                ActualDays = actualDays;
                RemainingDays = remainingDays;
                PlannedFTE = plannedFTE;
                ActualFTE = actualFTE;
                RemainingFTE = remainingFTE;
                // The dates go into the same startDate and endDate properties that the
                // billing-office constructor fills.
                this.startDate = startDate;
                this.endDate = endDate;
            }
        }
    }
}
