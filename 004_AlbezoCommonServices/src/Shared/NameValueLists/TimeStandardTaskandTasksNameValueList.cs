/*
 * Loads one resource's time entries over a date range from the SelectStandardTaskandTasks stored
 * procedure into a read-only list keyed by each entry's time id. GetList wraps its five arguments
 * in a CriteriaGetStandardTaskandTasks and passes it to the CSLA data portal, which calls
 * DataPortal_Fetch. The fetch binds the criteria to the procedure and reads every returned row.
 * For each row it stores a Result with project name, task name, weekday number, date and hours.
 * The caption and metric strings go straight to the procedure, and this class does not interpret
 * them.
 */
using System;
using System.Data;
using System.Data.Common;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	#region Business Methods
    
    /// <summary>
    /// Serializable so the loaded list and its Result values can travel back through the data
    /// portal.
    /// </summary>
    [Serializable()]
	public class TimeStandardTaskandTasksNameValueList : CPNameValueListBase<Guid, TimeStandardTaskandTasksNameValueList.Result>
	{
		#region Factory Methods
        /// <summary>
        /// Fetches the standard tasks and tasks with their time entries for a resource and date range.
        /// </summary>
        /// <returns>A list of time entries keyed by time id</returns>
        public static TimeStandardTaskandTasksNameValueList GetList(Guid resourceid, DateTime starttime, DateTime endtime, string nonprojectcaption, string planindaymetric)
        {
            // The arguments are passed in the order the criteria constructor expects: resource,
            // start, end, caption, metric.
            return DataPortal.Fetch<TimeStandardTaskandTasksNameValueList>(new CriteriaGetStandardTaskandTasks(resourceid, starttime, endtime, nonprojectcaption, planindaymetric));
        }

        #endregion //Factory Methods

		#region Data Access

		/// <summary>
		/// Runs under the data portal; the list accepts writes only while the load is in progress.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetStandardTaskandTasks criteria)
		{

			// Turned off so no ListChanged event is raised for each row as it is added; it is
			// turned back on after the list is relocked.
			RaiseListChangedEvents = false;

            IsReadOnly = false;

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase database = CPUtilities.CreateDatabase();

            using (DbCommand objCommand = CPUtilities.GetStoredProcCommand(database, "SelectStandardTaskandTasks"))
            {
                // The procedure names its resource parameter @UserId, and it receives the
                // criteria's ResourceID.
                database.AddInParameter(objCommand, "@UserId", DbType.Guid, criteria.ResourceID);
                // Both dates are sent as DateTime values; the procedure decides how the range
                // bounds are applied.
                database.AddInParameter(objCommand, "@StartDate", DbType.DateTime, criteria.StartTime);
                database.AddInParameter(objCommand, "@EndDate", DbType.DateTime, criteria.EndTime);
                // The caption and metric text go to the procedure as plain string parameters.
                database.AddInParameter(objCommand, "@NonProjectCaption", DbType.String, criteria.NonProjectCaption);
                database.AddInParameter(objCommand, "@PlanInDayMetric", DbType.String, criteria.PlanInDayMetric);

                // Columns are read by name, so their order in the procedure output does not
                // matter, but Timeid, Pname, Taname, Weekday, Timedate and Hours must all be
                // present.
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(objCommand)))
                {
                    while (dr.Read())
                    {
                        // Timeid is read twice, for the key and for Result.TimeID, so both hold
                        // the same Guid; Pname and Taname become ProjectName and TaskName.
                        Add(new NameValuePair(dr.GetGuid("Timeid"), new Result(dr.GetGuid("Timeid"),
                            dr.GetString("Pname"), dr.GetString("Taname"), dr.GetInt32("Weekday"), dr.GetDateTime("Timedate"), dr.GetDecimal("Hours"))));
                    }
                }
            }

            // Relocks the list, so callers get it back as a read-only collection.
            IsReadOnly = true;

			RaiseListChangedEvents = true;
		}

        #endregion //Data Access

        #region Constructor

        /// <summary>
        /// The data portal needs this public parameterless constructor to create the list before it
        /// calls DataPortal_Fetch.
        /// </summary>
        public TimeStandardTaskandTasksNameValueList() { }

        #endregion //Constructor

        #region Child Classes

        /// <summary>
        /// Criteria for the fetch; its values live in CSLA managed fields that are read and written
        /// with ReadProperty and LoadProperty, which skip authorization rules.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetStandardTaskandTasks : CPCriteriaBase<CriteriaGetStandardTaskandTasks>
        {
            public static readonly PropertyInfo<Guid> ResourceIDProperty = RegisterProperty<Guid>(c => c.ResourceID);
            internal Guid ResourceID
            {
                get { return ReadProperty(ResourceIDProperty); }
                set { LoadProperty(ResourceIDProperty, value); }
            }

            public static readonly PropertyInfo<DateTime> StartTimeProperty = RegisterProperty<DateTime>(c => c.StartTime);
            internal DateTime StartTime
            {
                get { return ReadProperty(StartTimeProperty); }
                set { LoadProperty(StartTimeProperty, value); }
            }

            public static readonly PropertyInfo<DateTime> EndTimeProperty = RegisterProperty<DateTime>(c => c.EndTime);
            internal DateTime EndTime
            {
                get { return ReadProperty(EndTimeProperty); }
                set { LoadProperty(EndTimeProperty, value); }
            }

            public static readonly PropertyInfo<string> NonProjectCaptionProperty = RegisterProperty<string>(c => c.NonProjectCaption);
            internal string NonProjectCaption
            {
                get { return ReadProperty(NonProjectCaptionProperty); }
                set { LoadProperty(NonProjectCaptionProperty, value); }
            }

            public static readonly PropertyInfo<string> PlanInDayMetricProperty = RegisterProperty<string>(c => c.PlanInDayMetric);
            internal string PlanInDayMetric
            {
                get { return ReadProperty(PlanInDayMetricProperty); }
                set { LoadProperty(PlanInDayMetricProperty, value); }
            }
            /// <summary>
            /// Leaves every field unset; GetList uses the five-argument constructor instead.
            /// </summary>
            internal CriteriaGetStandardTaskandTasks()
            { 
            
            }
            /// <summary>
            /// Stores the arguments without checking them, so a start later than the end reaches
            /// the procedure as given.
            /// </summary>
            internal CriteriaGetStandardTaskandTasks(Guid resourceid, DateTime starttime, DateTime endtime, string nonprojectcaption, string planindaymetric)
            {
                ResourceID = resourceid;
                StartTime = starttime;
                EndTime = endtime;
                NonProjectCaption = nonprojectcaption;
                PlanInDayMetric = planindaymetric;
            }
        }

        /// <summary>
        /// One time entry as the procedure returns it; consumers can only read it because every
        /// setter is private.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Business Methods

            /// <summary>
            /// Id of the time entry
            /// </summary>
            public static readonly PropertyInfo<Guid> TimeIDProperty = RegisterProperty<Guid>(c => c.TimeID);
            public Guid TimeID
            {
                get { return GetProperty(TimeIDProperty); }
                private set { LoadProperty(TimeIDProperty, value); }
            }

            /// <summary>
            /// Name of the project
            /// </summary>
            public static readonly PropertyInfo<string> ProjectNameProperty = RegisterProperty<string>(c => c.ProjectName);
            public string ProjectName
            {
                get { return GetProperty(ProjectNameProperty); }
                private set { LoadProperty(ProjectNameProperty, value); }
            }

            /// <summary>
            /// Name of the task
            /// </summary>
            public static readonly PropertyInfo<string> TaskNameProperty = RegisterProperty<string>(c => c.TaskName);
            public string TaskName
            {
                get { return GetProperty(TaskNameProperty); }
                private set { LoadProperty(TaskNameProperty, value); }
            }

            /// <summary>
            /// Day of the week
            /// </summary>
            public static readonly PropertyInfo<int> WeekdayProperty = RegisterProperty<int>(c => c.Weekday);
            /// <summary>
            /// Comes from the procedure's Weekday column as an integer; the procedure decides how
            /// days are numbered.
            /// </summary>
            public int Weekday
            {
                get { return GetProperty(WeekdayProperty); }
                private set { LoadProperty(WeekdayProperty, value); }
            }

            /// <summary>
            /// Date of the time entry
            /// </summary>
            public static readonly PropertyInfo<DateTime> TimeDateProperty = RegisterProperty<DateTime>(c => c.TimeDate);
            public DateTime TimeDate
            {
                get { return GetProperty(TimeDateProperty); }
                private set { LoadProperty(TimeDateProperty, value); }
            }

            /// <summary>
            /// Hours of the time entry
            /// </summary>
            public static readonly PropertyInfo<decimal> HoursProperty = RegisterProperty<decimal>(c => c.Hours);
            /// <summary>
            /// A decimal read from the Hours column, so fractional hours such as 7.5 keep their
            /// exact value.
            /// </summary>
            public decimal Hours
            {
                get { return GetProperty(HoursProperty); }
                private set { LoadProperty(HoursProperty, value); }
            }

            #endregion //Business Methods

			#region Constructors
            /// <summary>
            /// Constructor 
            /// </summary>
            public Result()
            { }

            /// <summary>
            /// Result constructor
            /// </summary>
            /// <param name="timeid">Id of the time entry</param>
            /// <param name="projectname">Project Name String to Fill</param>
            /// <param name="taskname">Task Name String to Fill</param>
            /// <param name="weekday">Day of the week</param>
            /// <param name="timedate">Date of the time entry</param>
            /// <param name="hours">Hours of the time entry</param>
            public Result(Guid timeid,string projectname,string taskname, int weekday, DateTime timedate, decimal hours)
            {
                // This constructor is the only code that sets values; the parameterless one leaves
                // every property at its default.
                TimeID = timeid;
                ProjectName = projectname;
                TaskName = taskname;
                Weekday = weekday;
                TimeDate = timedate;
                Hours = hours;
            }
            #endregion //Constructors
        }

        #endregion //Child Classes
	}
	#endregion //Business Methods
}
