/*
 * Runs the "GetCompetitorPerformance" stored procedure through the CSLA data portal and wraps what
 * it returns in a result object. The static Execute factory checks CanExecuteCommand, fills the
 * parameter properties and passes a new command to DataPortal.Execute. On the portal side,
 * DataPortal_Execute dispatches to Execute_Execute. When CompetitorId is Guid.Empty, the procedure
 * gets a null competitor and the result holds one integer read from the first column. Otherwise
 * the rows are loaded into a name/value list of type and count pairs, with Count set to -1.
 * Callers read the outcome from ExecuteResult on the command that Execute returns.
 */
using System;
using System.Security;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;
using Csla;
using System.Linq;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Competitor
{
    #region Business Methods

    /// <summary>
    /// The command has to stay serializable because DataPortal.Execute can carry it, with its
    /// properties, across the portal boundary and hand back a copy.
    /// </summary>
    [Serializable]
    public class GetCompetitorPerformanceCommand : CPCommandBase<GetCompetitorPerformanceCommand>
    {

        #region Parameters

        /// <summary>
        /// The CommandType property indicates the type of request.
        /// </summary>
        public GetCompetitorPerformanceCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }
        /// <summary>
        /// CommandType chooses the branch taken in DataPortal_Execute; Execute is the only value,
        /// and the factory always sets it.
        /// </summary>
        public static readonly PropertyInfo<GetCompetitorPerformanceCommandType> CommandTypeProperty = RegisterProperty<GetCompetitorPerformanceCommandType>(c => c.CommandType);
        public enum GetCompetitorPerformanceCommandType
        {
            Execute
        };

        /// <summary>
        /// Returns true for every caller, so Execute always goes on to the data portal.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// Guid.Empty is not a real competitor here; it switches the command into count mode in
        /// Execute_Execute.
        /// </summary>
        public Guid CompetitorId
        {
            get { return ReadProperty(CompetitorIdProperty); }
            set { LoadProperty(CompetitorIdProperty, value); }
        }
        public static readonly PropertyInfo<Guid> CompetitorIdProperty = RegisterProperty<Guid>(c => c.CompetitorId);

        public SmartDate DateFrom
        {
            get { return ReadProperty(DateFromProperty); }
            set { LoadProperty(DateFromProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> DateFromProperty = RegisterProperty<SmartDate>(c => c.DateFrom);

        public SmartDate DateTo
        {
            get { return ReadProperty(DateToProperty); }
            set { LoadProperty(DateToProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> DateToProperty = RegisterProperty<SmartDate>(c => c.DateTo);

        /// <summary>
        /// Sent to the procedure as a single string parameter, unchanged.
        /// </summary>
        public string FiscalPeriodIds
        {
            get { return ReadProperty(FiscalPeriodIdsProperty); }
            set { LoadProperty(FiscalPeriodIdsProperty, value); }
        }
        public static readonly PropertyInfo<String> FiscalPeriodIdsProperty = RegisterProperty<String>(c => c.FiscalPeriodIds);

        #endregion

        #region Operational Methods

        /// <summary>
        /// Stays null until Execute_Execute assigns it, and in count mode it stays null if the
        /// procedure returns no rows.
        /// </summary>
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);

        public static GetCompetitorPerformanceCommand Execute(Guid competitorId, SmartDate dateFrom, SmartDate dateTo, String fiscalPeriodIds)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            // The command is built with an object initializer, so every parameter is set before
            // the portal runs it.
            return DataPortal.Execute<GetCompetitorPerformanceCommand>(new GetCompetitorPerformanceCommand() { CommandType = GetCompetitorPerformanceCommandType.Execute, CompetitorId = competitorId, DateFrom = dateFrom, DateTo = dateTo, FiscalPeriodIds = fiscalPeriodIds});
        }

        #endregion

        #region Business Logic

        /// <summary>
        /// Any CommandType other than Execute falls to the default branch and does nothing, leaving
        /// ExecuteResult unset.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            switch (CommandType)
            {
                case GetCompetitorPerformanceCommandType.Execute:
                    Execute_Execute();
                    break;


                default:
                    break;
            }
        }

        #endregion

        private void Execute_Execute()
        {
            DbCommand dbCommand = null;
            SqlDatabase db = CPUtilities.CreateDatabase();
            dbCommand = CPUtilities.GetStoredProcCommand(db, "GetCompetitorPerformance");
            // Sends null instead of the empty Guid, so the procedure receives no competitor rather
            // than an all-zero identifier.
            if (CompetitorId == Guid.Empty)
            {
                db.AddInParameter(dbCommand, "@CompetitorId", DbType.Guid, null);
            }
            else
            {
                db.AddInParameter(dbCommand, "@CompetitorId", DbType.Guid, CompetitorId);
            }
            // The SmartDate values are passed straight through as the DateTime parameters.
            db.AddInParameter(dbCommand, "@DateFrom", DbType.DateTime, DateFrom);
            db.AddInParameter(dbCommand, "@DateTo", DbType.DateTime, DateTo);
            db.AddInParameter(dbCommand, "@FiscalPeriodIds", DbType.String, FiscalPeriodIds);
            // The using block disposes the wrapped reader once the branch below has read what it
            // needs.
            using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
            {
                if (CompetitorId == Guid.Empty)
                {
                    // Each row overwrites ExecuteResult, so the last row wins; for rows whose
                    // first column is 3 and then 5, Count ends as 5.
                    while (reader.Read())
                    {
                        ExecuteResult = new ExecuteResultObject(reader.GetInt32(0));
                    }
                }
                else
                {
                    // The reader is handed to the list's fetch, which reads every remaining row.
                    ExecuteResult = new ExecuteResultObject(AwardResultNameValueList.GetList(reader));
                }
            }
        }

        /// <summary>
        /// Holds either a count or an award list; which one is valid depends on the constructor
        /// that was used.
        /// </summary>
        [Serializable]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            public static readonly PropertyInfo<int> CountProperty = RegisterProperty<int>(c => c.Count);
            public int Count
            {
                get { return GetProperty(CountProperty); }
                private set { LoadProperty(CountProperty, value); }
            }

            public static readonly PropertyInfo<AwardResultNameValueList> AwardProperty = RegisterProperty<AwardResultNameValueList>(c => c.Award);
            public AwardResultNameValueList Award
            {
                get { return GetProperty(AwardProperty); }
                private set { LoadProperty(AwardProperty, value); }
            }

            public ExecuteResultObject()
            {

            }
            public ExecuteResultObject(int count)
            {
                Count = count;
            }

            public ExecuteResultObject(AwardResultNameValueList award)
            {
                // A Count of -1 marks a result that came from the award list, not from count mode.
                Count = -1;
                Award = award;
            }
        }

        /// <summary>
        /// Keyed by the Type column, so each entry can be looked up by its type number.
        /// </summary>
        [Serializable]
        public class AwardResultNameValueList : CPNameValueListBase<int, AwardResultNameValueList.Result>
        {
            public static AwardResultNameValueList GetList(CPSafeDataReader reader)
            {
                return DataPortal.Fetch<AwardResultNameValueList>(reader);
            }

            protected void DataPortal_Fetch(CPSafeDataReader reader)
            {
                // List-changed events are held off and the list is opened for writing only while
                // rows are added. Both are restored afterwards, so the list is read-only again
                // once the fetch returns.
                this.RaiseListChangedEvents = false;

                IsReadOnly = false;
                while (reader.Read())
                {
                    // Type serves as both the key and a field of the value; a row with Type 2 and
                    // Num 7 becomes key 2 with Result(2, 7).
                    Add(new NameValuePair(reader.GetInt32("Type"), new Result(reader.GetInt32("Type"), reader.GetInt32("Num"))));
                }
                IsReadOnly = true;
                this.RaiseListChangedEvents = true;
            }

            /// <summary>
            /// One type and count pair from a row, set only through its constructor.
            /// </summary>
            [Serializable]
            public class Result : CPReadOnlyBase<Result>
            {
                public static readonly PropertyInfo<int> TypeProperty = RegisterProperty<int>(c => c.Type);
                public int Type
                {
                    get { return GetProperty(TypeProperty); }
                    private set { LoadProperty(TypeProperty, value); }
                }

                public static readonly PropertyInfo<int> NumProperty = RegisterProperty<int>(c => c.Num);
                public int Num
                {
                    get { return GetProperty(NumProperty); }
                    private set { LoadProperty(NumProperty, value); }
                }
                public Result()
                { }
                public Result(int type, int num)
                {
                    Type = type;
                    Num = num;
                }
            }

        }

    }

    #endregion
}
