/*
 * Looks up a resource's non-working dates, or runs the non-working-day impact stored procedure,
 * through one command object. Each public static factory fills the private properties it needs,
 * sets an action string and calls DataPortal_Execute on the new instance. DataPortal_Execute
 * switches on that action to build and run the matching database command. The only result handed
 * back is OutputField, which the lookup sets to a delimited list of dates.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Security;
using System.Linq;
using System.Linq.Expressions;
using System.Text;

using Csla;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Web;
using Albezo.CommonServices.Enumerations;
using Dapper;
using Newtonsoft.Json;

namespace Albezo.BusinessServices.Calendar
{
    /// <summary>
    /// A broker command object enabling access to reference data stored within the Albezo application database.
    /// </summary>
	[Serializable()]
    public class AvailabilityCommand : CPCommandBase<AvailabilityCommand>
	{			
		#region Authorisation Rules
		
		/// <summary>
		/// As written this returns true, so the authorisation checks at the top of both factories
		/// never throw.
		/// </summary>
		public static bool CanExecuteCommand()
		{
            return true;
		}

		#endregion

		#region Properties

        /// <summary>
        /// Holds the action string that DataPortal_Execute switches on. Only the two values set by
        /// the factories run a database command; any other value falls to the default case and does
        /// nothing.
        /// </summary>
        public static readonly PropertyInfo<string> ActionProperty = RegisterProperty<string>((Expression<Func<AvailabilityCommand, object>>)(p => p.action));
        private string action
        {
            get { return ReadProperty(ActionProperty); }
            set { LoadProperty(ActionProperty, value); }
        }

        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>((Expression<Func<AvailabilityCommand, object>>)(p => p.resourceId));
		private Guid resourceId
		{
            get { return ReadProperty(ResourceIdProperty); }
            set { LoadProperty(ResourceIdProperty, value); }
		}

        public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>((Expression<Func<AvailabilityCommand, object>>)(p => p.userId));
        private Guid userId
        {
            get { return ReadProperty(UserIdProperty); }
            set { LoadProperty(UserIdProperty, value); }
        }

        /// <summary>
        /// startDate and endDate bound the non-working-day lookup. ImpactedDate and ImpactedDateEnd
        /// bound the impact processing. Each pair is used only by its own action.
        /// </summary>
        public static readonly PropertyInfo<DateTime> StartDateProperty = RegisterProperty<DateTime>((Expression<Func<AvailabilityCommand, object>>)(p => p.startDate));
        public DateTime startDate
        {
            get { return ReadProperty(StartDateProperty); }
            private set { LoadProperty(StartDateProperty, value); }
        }

        public static readonly PropertyInfo<DateTime> EndDateProperty = RegisterProperty<DateTime>((Expression<Func<AvailabilityCommand, object>>)(p => p.endDate));
        public DateTime endDate
        {
            get { return ReadProperty(EndDateProperty); }
            private set { LoadProperty(EndDateProperty, value); }
        }   
        
        public static readonly PropertyInfo<DateTime> ImpactedDateProperty = RegisterProperty<DateTime>((Expression<Func<AvailabilityCommand, object>>)(p => p.ImpactedDate));
        public DateTime ImpactedDate
        {
            get { return ReadProperty(ImpactedDateProperty); }
            private set { LoadProperty(ImpactedDateProperty, value); }
        }
        
        public static readonly PropertyInfo<DateTime> ImpactedDateEndProperty = RegisterProperty<DateTime>((Expression<Func<AvailabilityCommand, object>>)(p => p.ImpactedDateEnd));
        public DateTime ImpactedDateEnd
        {
            get { return ReadProperty(ImpactedDateEndProperty); }
            private set { LoadProperty(ImpactedDateEndProperty, value); }
        }

        /// <summary>
        /// Stored by the lookup factory, but DataPortal_Execute never reads it.
        /// </summary>
        public static readonly PropertyInfo<bool> DynamicLoadProperty = RegisterProperty<bool>((Expression<Func<AvailabilityCommand, object>>)(p => p.dynamicLoad));        
		public bool dynamicLoad
        {
            get { return ReadProperty(DynamicLoadProperty); }
            private set { LoadProperty(DynamicLoadProperty, value); }
        }


		/// <summary>
		/// Result of the lookup: non-working dates formatted with ToShortDateString under the
		/// current culture and joined by "||", in the order the query returns the rows. It is not
		/// assigned when there are no matching rows or when the impact action runs.
		/// </summary>
		public static readonly PropertyInfo<string> OutputFieldProperty = RegisterProperty<string>((Expression<Func<AvailabilityCommand, object>>)(c => c.OutputField));
		public string OutputField
		{
			get { return ReadProperty(OutputFieldProperty); }
			set { LoadProperty(OutputFieldProperty, value); }
		}

		#endregion

        /// <summary>
        /// Builds and runs the lookup in one call. Callers read OutputField on the returned object.
        /// The Guid constructor throws if sResourceId is null or not a valid GUID string.
        /// </summary>
        public static AvailabilityCommand GetNonWorkingDaysByResource(string sResourceId, DateTime dtStart, DateTime dtEnd, bool bDynamicLoad)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");      

            AvailabilityCommand cmd = new AvailabilityCommand()
            {
                resourceId = new Guid(sResourceId),
                startDate = dtStart,
                endDate = dtEnd,
                dynamicLoad = bDynamicLoad,
                action = "GET_NON_WORKING_DAYS_BY_RESOURCE"
            };
            // Calling DataPortal_Execute directly on the instance runs the query in the caller's
            // process. The results therefore stay on the object returned below.
            cmd.DataPortal_Execute();

            return cmd;
        }

        /// <summary>
        /// Runs the impact stored procedure for the given resource and date range. sUser and
        /// sResourceId must both parse as GUIDs or the constructor throws. The returned object
        /// carries no output from the procedure.
        /// </summary>
        public static AvailabilityCommand ProcessNonWorkingDayImpacts(string sUser, string sResourceId, DateTime impactedDate, DateTime impactedDateEnd)
        {
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            AvailabilityCommand cmd = new AvailabilityCommand()
            {
                userId = new Guid(sUser),
                resourceId = new Guid(sResourceId),
                ImpactedDate = impactedDate,
                ImpactedDateEnd = impactedDateEnd,
                action = "PROCESS_NON_WORKING_DAY_IMPACTS"
            };
            cmd.DataPortal_Execute();

            return cmd;
        }


        #region Data Access

        /// <summary>
        /// Command used to retrieve information from data source.
        /// </summary>
        protected override void DataPortal_Execute()
		{
            SqlDatabase db = CPUtilities.CreateDatabase();
            SqlConnection conn = (SqlConnection)db.CreateConnection();

            StringBuilder sb = new StringBuilder();
            DbCommand cmd = null;
            CPSafeDataReader reader = null;

            new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            
            // Only the action chosen here decides which command is built. The disposal block after
            // the switch handles both branches and also the case where nothing was created.
            switch (this.action)
            {
                case "GET_NON_WORKING_DAYS_BY_RESOURCE":

                    sb.Append("SELECT ResourceId, ");
                    sb.Append("       NonWorkingDate ");
                    sb.Append("FROM   ResourceNonWorkingDays ");
                    sb.Append("WHERE  ResourceId = @ResourceId ");
                    // Each bound is widened by one day and then compared strictly. For date-only
                    // values this makes both ends inclusive: a start on the 10th and an end on the
                    // 12th compare as after the 9th and before the 13th, so the 10th, 11th and
                    // 12th all match.
                    sb.Append("       AND Dateadd(DAY, -1, @StartDate) < NonWorkingDate ");
                    sb.Append("       AND Dateadd(DAY,  1, @EndDate) > NonWorkingDate ");

                    cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString());
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);                    
                    // DbType.Date passes only the date part of each bound, so any time of day on
                    // startDate or endDate plays no part in the comparison.
                    db.AddInParameter(cmd, "@StartDate", DbType.Date, startDate);
                    db.AddInParameter(cmd, "@EndDate", DbType.Date, endDate);                    

                    reader = new CPSafeDataReader(db.ExecuteReader(cmd));

                    // The first row is written without a separator and each later row is appended
                    // after "||". With three matching dates this gives "d1||d2||d3", with no
                    // leading or trailing delimiter.
                    if (reader.Read())
                    {
                        OutputField = reader.GetDateTime("NonWorkingDate").ToShortDateString();

                        while (reader.Read())
                        {
                            OutputField += "||" + reader.GetDateTime("NonWorkingDate").ToShortDateString();
                        }
                    }

                    break;

                case "PROCESS_NON_WORKING_DAY_IMPACTS":

                    Guid emptyGuid = new Guid("{00000000-0000-0000-0000-000000000000}");

                    cmd = CPUtilities.GetStoredProcCommand(db, "ProcessNonWorkingDayImpacts");
                    
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);

                    // The type code is fixed to "RES", and both old and new non-working-day flags
                    // are 0 for every call made through this command.
                    db.AddInParameter(cmd, "@Type", DbType.String, "RES");
                    db.AddInParameter(cmd, "@LevelId", DbType.Guid, userId);
                    db.AddInParameter(cmd, "@ImpactedResourceId", DbType.Guid, userId);
                    db.AddInParameter(cmd, "@OldWorkgroupId", DbType.Guid, emptyGuid);
                    db.AddInParameter(cmd, "@NewWorkgroupId", DbType.Guid, emptyGuid);
                    db.AddInParameter(cmd, "@ImpactedDate", DbType.Date, ImpactedDate);
                    db.AddInParameter(cmd, "@ImpactedDateEnd", DbType.Date, ImpactedDateEnd);
                    db.AddInParameter(cmd, "@OldResNonWorkingDay", DbType.Int16, 0);
                    db.AddInParameter(cmd, "@NewResNonWorkingDay", DbType.Int16, 0);

                    // The procedure is run through ExecuteReader, but no rows are read from it.
                    // Its effect is whatever the procedure itself changes in the database.
                    reader = new CPSafeDataReader(db.ExecuteReader(cmd));

                    break;
                default:
                    break;
            }

            // Resources are released in the order reader, command, connection. The null checks
            // cover the default action, where no reader or command was created.
            if (reader != null)
                reader.Dispose();

            if (cmd != null)
                cmd.Dispose();
            
            if (conn != null)
                conn.Dispose();
		}
		
		#endregion
	}
}
