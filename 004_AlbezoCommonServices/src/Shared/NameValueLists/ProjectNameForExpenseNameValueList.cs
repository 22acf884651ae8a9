/*
 * Builds a search list of projects in one engagement that a resource can charge expenses to. Each
 * project carries its billable and expense-override flags and its project work defaults.
 * GetExpenseProject packs the arguments into CriteriaGetExpenseProject, and DataPortal.Fetch hands
 * that to DataPortal_Fetch. DataPortal_Fetch assembles the SQL text, binds the parameters and adds
 * one ProjectForExpense per row, keyed by ProjectId. The list is writable only while rows are
 * being added.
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
    using Albezo.CommonServices.Shared;
    using System.Text;

    [Serializable( )]
    public class ProjectNameForExpenseNameValueList : CPNameValueListBase<Guid, ProjectNameForExpenseNameValueList.ProjectForExpense>
    {
        /// <summary>
        /// searchString is matched anywhere in the project's full name. At most maxRecords plus one
        /// rows come back. newExpense further limits the list to projects the expense function
        /// marks as enabled.
        /// </summary>
        public static ProjectNameForExpenseNameValueList GetExpenseProject( Guid engagementId, Guid resourceId, string searchString, Int16 maxRecords, bool newExpense )
        {
            return DataPortal.Fetch<ProjectNameForExpenseNameValueList>( new CriteriaGetExpenseProject( engagementId, resourceId, searchString, maxRecords, newExpense ) );
        }

        protected void DataPortal_Fetch( CriteriaGetExpenseProject criteria )
        {
            ServerSettingsInfo settings = (ServerSettingsInfo) Csla.ApplicationContext.GlobalContext[ "ServerSettingsInfo" ];

            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var database = CPUtilities.CreateDatabase( );

            StringBuilder spName = new StringBuilder();

            // DISTINCT drops duplicate rows if the joins yield the same project more than once.
            // TOP is applied after the ORDER BY on ProjectName, so the alphabetically first
            // matches are kept.
            spName.Append("SELECT DISTINCT top (@MaxRecords) Proj.ProjectId, Proj.FullName AS ProjectName, ");
            spName.Append("    Proj.Billable, ");
            spName.Append("    Proj.AllowExpenseOveride, ");
            spName.Append("    PWDe.WorkLocationGroupID, ");
            spName.Append("    PWDe.WorkLocationID, ");
            spName.Append("    PWDe.WorkCodeCategoryID, ");
            spName.Append("    PWDe.WorkCodeID, ");
            spName.Append("    PWDe.AllLocations, ");
            spName.Append("    PWDe.AllWorkCodes, ");
            spName.Append("    PWDe.AllowExpenseLocOverride, ");
            spName.Append("    PWDe.AllowNonProjectLocations ");
            spName.Append("FROM Project Proj  WITH (NOLOCK)  ");
            spName.Append("    INNER JOIN Engagement Enga  WITH (NOLOCK)  ON Enga.EngagementId = Proj.EngagementId AND Enga.Deleted = 0 ");
            // The table-valued function, given the resource, decides which projects are
            // expenseable; because the join is inner, a project it does not return is left out.
            spName.Append("    INNER JOIN dbo.FT_GetExpenseableProjects(@ResourceId)  exProj  on  Proj.ProjectId = exProj.ProjectId ");
            // The left join keeps projects that have no ProjectWorkDefaults row.
            spName.Append("    LEFT OUTER JOIN ProjectWorkDefaults PWDe  WITH (NOLOCK) ON PWDe.ProjectID=Proj.projectId ");
            spName.Append("WHERE Enga.EngagementId=@EngagementId ");
            // Matches the search text anywhere in the name, with '|' as the escape character. A
            // caller wanting a literal %, _ or [ must put '|' before it, so "50|%" matches names
            // containing "50%".
            spName.Append("AND Proj.FullName LIKE '%' + @SearchString + '%' ESCAPE '|' ");
            // Together with the Deleted = 0 test on the engagement join, only projects whose
            // ProjectStatus is 'A' in a non-deleted engagement are listed.
            spName.Append("AND Proj.ProjectStatus='A' ");
            // For a new expense, only projects whose enableProject flag from the function is set
            // are kept. Otherwise projects returned with the flag cleared are listed as well.
            if (criteria.NewExpense)
            {
                spName.Append("AND exProj.enableProject=0x1");
            }
            spName.Append("ORDER BY ProjectName");

            using ( var dbCommand = CPUtilities.GetSqlStringCommand( database, spName.ToString() ) )
            {
                database.AddInParameter( dbCommand, "@ResourceId", System.Data.DbType.Guid, criteria.ResourceId );
                database.AddInParameter( dbCommand, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId );
                database.AddInParameter( dbCommand, "@SearchString", System.Data.DbType.String, criteria.SearchString );
                // Asks for one row more than the caller's limit, so maxRecords 20 binds 21 and a
                // 21-row result shows more matches exist. The Int16 is widened to int before the
                // addition, so 32767 becomes 32768 without overflow.
                database.AddInParameter( dbCommand, "@MaxRecords", System.Data.DbType.Int32, criteria.MaxRecords + 1 );

                using ( var dr = new CPSafeDataReader( database.ExecuteReader( dbCommand ) ) )
                {
                    while ( dr.Read( ) )
                    {
                        // Reader columns are passed in the constructor's parameter order, which
                        // puts Billable and AllowExpenseOveride last even though the query selects
                        // them first.
                        this.Add( new NameValuePair( dr.GetGuid( "ProjectId" ), new ProjectForExpense( dr.GetGuid("ProjectId"),dr.GetString( "ProjectName"), dr.GetGuid("WorkLocationGroupID"), dr.GetGuid("WorkLocationID"), dr.GetGuid("WorkCodeCategoryID"), dr.GetGuid("WorkCodeID"), dr.GetBoolean("AllLocations"), dr.GetBoolean("AllWorkCodes"), dr.GetBoolean("AllowExpenseLocOverride"), dr.GetBoolean("AllowNonProjectLocations"), dr.GetBoolean("Billable"), dr.GetBoolean("AllowExpenseOveride") ) ) );
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #region Criteria
        /// <summary>
        /// Criteria for the expense-project fetch. MaxRecords is held as Int16, which caps the
        /// caller's limit at 32767.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseProject : CPCriteriaBase<CriteriaGetExpenseProject>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>( c => c.EngagementId );
            internal Guid EngagementId
            {
                get { return ReadProperty( EngagementIdProperty ); }
                set { LoadProperty( EngagementIdProperty, value ); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>( c => c.ResourceId );
            internal Guid ResourceId
            {
                get { return ReadProperty( ResourceIdProperty ); }
                set { LoadProperty( ResourceIdProperty, value ); }
            }

            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<string>( c => c.SearchString );
            internal String SearchString
            {
                get { return ReadProperty( SearchStringProperty ); }
                set { LoadProperty( SearchStringProperty, value ); }
            }

            public static readonly PropertyInfo<Int16> MaxRecordsProperty = RegisterProperty<Int16>( c => c.MaxRecords );
            internal Int16 MaxRecords
            {
                get { return ReadProperty( MaxRecordsProperty ); }
                set { LoadProperty( MaxRecordsProperty, value ); }
            }

            public static readonly PropertyInfo<bool> NewExpenseProperty = RegisterProperty<bool>(c => c.NewExpense);
            internal bool NewExpense
            {
                get { return ReadProperty(NewExpenseProperty); }
                set { LoadProperty(NewExpenseProperty, value); }
            }


            internal CriteriaGetExpenseProject( )
            {
            }

            /// <summary>
            /// Stores the factory's arguments unchanged; the search string reaches the LIKE pattern
            /// as given.
            /// </summary>
            internal CriteriaGetExpenseProject( Guid engagementId, Guid resourceId, String searchString, Int16 maxRecords, bool newExpense )
            {
                this.EngagementId = engagementId;
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
                this.NewExpense = newExpense;
            }
        }
        #endregion

        /// <summary>
        /// One expenseable project row. All twelve properties are set by its single constructor
        /// from one reader row.
        /// </summary>
        [Serializable]
        public class ProjectForExpense
        {
            public System.Guid ProjectId { get; set; }
            public string ProjectName { get; set; }
            public bool Billable { get; set; }
            public bool AllowExpenseOveride { get; set; }
            public System.Guid WorkLocationGroupID { get; set; }
            public System.Guid WorkLocationID { get; set; }
            public System.Guid WorkCodeCategoryID { get; set; }
            public System.Guid WorkCodeID { get; set; }
            public bool AllLocations { get; set; }
            public bool AllWorkCodes { get; set; }
            public bool AllowExpenseLocOverride { get; set; }
            public bool AllowNonProjectLocations { get; set; }
            /// <summary>
            /// Parameter names other than billable match the property names and hide them, so each
            /// assignment needs this. to reach the property.
            /// </summary>
            public ProjectForExpense( System.Guid ProjectId, string ProjectName, 
                System.Guid WorkLocationGroupID, System.Guid WorkLocationID , System.Guid WorkCodeCategoryID , System.Guid WorkCodeID , bool AllLocations , bool AllWorkCodes , bool AllowExpenseLocOverride ,bool AllowNonProjectLocations, bool billable, bool AllowExpenseOveride)
            {
                this.ProjectId = ProjectId;
                this.ProjectName = ProjectName;
                this.WorkLocationGroupID = WorkLocationGroupID;
                this.WorkLocationID = WorkLocationID;
                this.WorkCodeCategoryID = WorkCodeCategoryID;
                this.WorkCodeID = WorkCodeID;
                this.AllLocations = AllLocations;
                this.AllWorkCodes = AllWorkCodes;
                this.AllowExpenseLocOverride = AllowExpenseLocOverride;
                this.AllowNonProjectLocations = AllowNonProjectLocations;
                this.AllowExpenseOveride = AllowExpenseOveride;
                this.Billable = billable;
            }
        }
    }
}
