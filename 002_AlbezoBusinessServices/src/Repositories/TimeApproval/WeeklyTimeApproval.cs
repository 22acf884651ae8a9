using System;
using System.Data;
using Albezo.BusinessServices.WebEntities.TimeApproval;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.TimeApproval
{
    /// <summary>
	/// This class provides methods for fetching time records for a time approver without checking resources workgroups
	/// </summary>
    public class WeeklyTimeApproval : IWeeklyTimeApproval
    {

        #region Methods

        #region Public

        /// <summary>
        /// This method will return a record for each week that the time approver 
        /// has time records awaiting approval for
        /// </summary>
        /// <param name="approverId">Id of the Time Approver</param>
        /// <param name="allRecords">Should resources who have the approver as their 
        /// ResourceApprover but not their TimeApprover</param>
        /// <returns>A list of records one for each resource week combination the specified time approver 
        /// has time records awaiting approval</returns>
        public TimeApprovalResourceWeekEntity GetWeeksToApprove(Guid approverId, bool allRecords)
        {
            // One row per resource and week. The three UNION parts cover time type T (time), S
            // (standard task time) and R (request time).
            using (IDbConnection db = ConnectionFactory.GetConnection())
            {
                // The SQL writes @USERID and @UserId; both bind to UserId because SQL Server
                // parameter names ignore case.
                var parameters = new
                {
                    UserId = approverId,
                    AllRecords = allRecords
                };
                // ReadOnly is 0 only where the caller is the time approver. Rows included only as
                // resource approver are read-only, and rows where the resource approver equals the
                // time approver are excluded from that branch, because the first condition already
                // covers them. UNION merges weeks that appear more than once.
                var results = db.Query<TimeApprovalResourceWeekDTO>(RetrievalApproverQuery, parameters, null, true, null, CommandType.Text);
                // The week start comes from F_GetFirstDayOfWeekFromDate with the resource's first
                // payroll, so weeks line up with the payroll cycle and not the calendar. Request
                // time has its time of day removed first.
                return new TimeApprovalResourceWeekEntity(results);
            }
        }

        /// <summary>
        /// This method will retrieve all time records awaiting approval by the current time approver,
        /// and optionally all records that their resource approver is the time approver
        /// for a given resource/week combination
        /// </summary>
        /// <param name="approverId">Id of the Time Approver</param>
        /// <param name="allRecords">Should time records for the time approver and 
        /// all resources with the approver as their resource approver be retreived</param>
        /// <param name="resourceId">Resource Id to retreive time records for</param>
        /// <param name="startDate">FirstDayOfWeek that time records are to be retrieved for. 
        /// The first day of the week is determined off the resource's first payroll</param>
        /// <param name="endDate">The lastday of the week of data, relative to the start date</param>
        /// <param name="language">The CurrentLanguage</param>
        /// <param name="itd">Is ITD enabled and added to columns?</param>
        /// <returns>A list of time entries awaiting approval by the specified time approver
        /// or, if allRecords is set to true, all time entries where the specified time approver 
        /// is the designated resource approver to be approved by their time approver</returns>
        public TimeApprovalByWeekEntity GetTimeByWeek(Guid approverId, bool allRecords, Guid resourceId, DateTime startDate, DateTime endDate, string language, bool itd)
        {

            // The time entries come from the stored procedure named by RetrievalResourceQuery, not
            // from inline SQL.
            using (IDbConnection db = ConnectionFactory.GetConnection())
            {
                // Property names must match the procedure's parameter names. StartDate is the
                // payroll-based first day of the week, and EndDate is the last day of that same
                // week.
                var parameters = new
                {
                    UserId = approverId,
                    AllRecords = allRecords,
                    ResourceId = resourceId,
                    StartDate = startDate,
                    EndDate = endDate,
                    Language = language,
                    ITD = itd
                };

                // CommandType.StoredProcedure is required here: running the name as text would not
                // bind these parameters.
                var results = db.Query<TimeApprovalByWeekDTO>(RetrievalResourceQuery, parameters, null, true, null, CommandType.StoredProcedure);
                return new TimeApprovalByWeekEntity(results);
            }
        }
        #endregion Public

        #region Private or Protected
        /// <summary>
        /// This Query is the retrieval query for fetching 
        /// the weeks of data that the approver still needs to approve
        /// </summary>
        private const string RetrievalApproverQuery = @"SELECT r.ResourceId AS ResourceId,
                    r.FullName AS ResourceName,
                    dbo.F_GetFirstDayOfWeekFromDate(rp.firstPayroll, t.TimeDate) AS TimeFirstDayOfWeek,
				CASE
                       WHEN tr.ApproverId = @USERID
                       THEN CAST(0 AS BIT)
                       ELSE CAST(1 AS BIT)
                    END AS ReadOnly
            FROM Resources r WITH (NOLOCK)
                    INNER JOIN [Time] t WITH (NOLOCK) ON r.ResourceId = t.ResourceId
                    INNER JOIN TimeApproverRecords tr WITH (NOLOCK) ON t.TimeId = tr.TimeId
                    INNER JOIN resourcepayroll rp WITH (NOLOCK) ON r.ResourceId = rp.ResourceId
            WHERE tr.TimeType = 'T'
                    AND NOT tr.ApproverId IS NULL
                    AND ((tr.ApproverId = @UserId)
                        OR (@AllRecords = 0x1
                            AND tr.ResourceApproverId = @UserId
                            AND ISNULL(tr.ResourceApproverId, '00000000-0000-0000-0000-000000000000') != ISNULL(tr.ApproverId, '00000000-0000-0000-0000-000000000000')))
            UNION
            SELECT r.ResourceId AS ResourceId,
                    r.FullName AS ResourceName,
                    dbo.F_GetFirstDayOfWeekFromDate(rp.firstPayroll, stt.DateBooked) AS TimeFirstDayOfWeek,
				CASE
                       WHEN tr.ApproverId = @USERID
                       THEN CAST(0 AS BIT)
                       ELSE CAST(1 AS BIT)
                    END AS ReadOnly
            FROM StandardTaskTime stt WITH (NOLOCK)
                    INNER JOIN Resources R WITH (NOLOCK) ON stt.ResourceId = r.ResourceId
                    INNER JOIN TimeApproverRecords tr WITH (NOLOCK) ON stt.TimeId = tr.TimeId
                    INNER JOIN resourcepayroll rp WITH (NOLOCK) ON r.ResourceId = rp.ResourceId
            WHERE tr.TimeType = 'S'
                    AND NOT tr.ApproverId IS NULL
                    AND tr.TimeType = 'S'
                    AND ((tr.ApproverId = @UserId)
                        OR (@AllRecords = 0x1
                            AND tr.ResourceApproverId = @UserId
                            AND ISNULL(tr.ResourceApproverId, '00000000-0000-0000-0000-000000000000') != ISNULL(tr.ApproverId, '00000000-0000-0000-0000-000000000000')))
            UNION
            SELECT r.ResourceId AS ResourceId,
                    r.FullName AS ResourceName,
                    dbo.F_GetFirstDayOfWeekFromDate(rp.firstPayroll, dbo.F_DropTime(rt.StartTime)) AS TimeFirstDayOfWeek,
				CASE
                       WHEN tr.ApproverId = @USERID
                       THEN CAST(0 AS BIT)
                       ELSE CAST(1 AS BIT)
                    END AS ReadOnly
            FROM RequestTime rt WITH (NOLOCK)
                    INNER JOIN TimeApproverRecords tr WITH (NOLOCK) ON rt.RequestTimeId = tr.TimeId
                    INNER JOIN Resources r WITH (NOLOCK) ON rt.ResourceId = r.ResourceId
                    INNER JOIN resourcepayroll rp WITH (NOLOCK) ON r.ResourceId = rp.ResourceId
            WHERE tr.TimeType = 'R'
                    AND NOT tr.ApproverId IS NULL
                    AND ((tr.ApproverId = @UserId)
                        OR (@AllRecords = 0x1
                            AND tr.ResourceApproverId = @UserId
                            AND ISNULL(tr.ResourceApproverId, '00000000-0000-0000-0000-000000000000') != ISNULL(tr.ApproverId, '00000000-0000-0000-0000-000000000000')))
            ORDER BY ResourceId,
                        ResourceName,
                        TimeFirstDayOfWeek;";

        /// <summary>
        /// This query is used to fetch data by resourceId and week
        /// </summary>
        private const string RetrievalResourceQuery = "GetAllApproverTimesByResourceByWeek";


        #endregion Private or Protected

        #endregion Methods
    }
}
