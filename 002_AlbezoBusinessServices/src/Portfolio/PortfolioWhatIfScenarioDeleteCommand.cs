/*
 * Deletes a set of what-if scenarios belonging to one portfolio in two SQL steps. It first removes
 * the scenarios' PRJ members, then flags the scenarios themselves as deleted. The static Execute
 * method packs the portfolio id and scenario ids into the command and runs it through the CSLA
 * data portal. DataPortal_Execute dispatches to Execute_Execute, which builds the SQL and stores
 * an ExecuteResultObject on the command. Each scenario id is sent as its own numbered parameter,
 * and only scenarios of type PRJ whose EntityId is the portfolio are touched.
 */
using System;
using Albezo.CommonServices.BO;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Collections.Generic;
using System.Security;
using System.Text;
using System.Data.Common;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable()]
    public class PortfolioWhatIfScenarioDeleteCommand : CPCommandBase<PortfolioWhatIfScenarioDeleteCommand>
    {
        /// <summary>
        /// Execute is the only action; DataPortal_Execute dispatches on it.
        /// </summary>
        public enum PortfolioWhatIfScenarioDeleteCommandType
        {
            Execute
        }

        public static readonly PropertyInfo<PortfolioWhatIfScenarioDeleteCommandType> CommandTypeProperty = RegisterProperty<PortfolioWhatIfScenarioDeleteCommandType>(c => c.CommandType);
        /// <summary>
        /// The type of command that is being executed.
        /// </summary>
        public PortfolioWhatIfScenarioDeleteCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        public static bool CanExecuteCommand()
        {
            return true;
        }
 
        public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
        public Guid PortfolioId
        {
            get { return ReadProperty(PortfolioIdProperty); }
            set { LoadProperty(PortfolioIdProperty, value); }
        }

        /// <summary>
        /// Scenario ids to delete; it must not be null when the command runs, since its Count is
        /// read.
        /// </summary>
        public static readonly PropertyInfo<List<Guid>> ScenarioListProperty = RegisterProperty<List<Guid>>(c => c.ScenarioList);
        public List<Guid> ScenarioList
        {
            get { return ReadProperty(ScenarioListProperty); }
            set { LoadProperty(ScenarioListProperty, value); }
        }

        /// <summary>
        /// Outcome returned to the caller: the portfolio id and the row count of the last statement
        /// run.
        /// </summary>
        [Serializable()]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
            public Guid PortfolioId
            {
                get { return GetProperty(PortfolioIdProperty); }
                private set { LoadProperty(PortfolioIdProperty, value); }
            }

            public static readonly PropertyInfo<int> RecordsAffectedProperty = RegisterProperty<int>(c => c.RecordsAffected);
            public int RecordsAffected
            {
                get { return GetProperty(RecordsAffectedProperty); }
                private set { LoadProperty(RecordsAffectedProperty, value); }
            }

            public ExecuteResultObject()
            { }

            public ExecuteResultObject(Guid portfolioId, int recordsAffected)
            {
                this.PortfolioId = portfolioId;
                this.RecordsAffected = recordsAffected;
            }
        }

        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }

        public static PortfolioWhatIfScenarioDeleteCommand Execute(Guid portfolioId, List<Guid> scenarioList)
        {
            // Thrown before any database work when the authorization check fails; as written the
            // check passes.
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            // Callers read ExecuteResult from the command this returns.
            return DataPortal.Execute<PortfolioWhatIfScenarioDeleteCommand>(
               new PortfolioWhatIfScenarioDeleteCommand
               {
                   CommandType = PortfolioWhatIfScenarioDeleteCommandType.Execute,
                   PortfolioId = portfolioId,
                   ScenarioList = scenarioList
               });
        }

        protected override void DataPortal_Execute()
        {
            switch (CommandType)
            {
                case PortfolioWhatIfScenarioDeleteCommandType.Execute:
                    Execute_Execute();
                    break;
            }
        }

        private void AddScenarioParameters(SqlDatabase database, DbCommand command)
        {
            for (int i = 0; i < ScenarioList.Count; i++)
            {
                database.AddInParameter(command, "@ScenarioId" + i, DbType.Guid, ScenarioList[i]);
            }
        }

        private void Execute_Execute()
        {
            StringBuilder txtBuilder = null;
            DbCommand command = null;
            SqlDatabase database = CPUtilities.CreateDatabase();
            
            int recordsAffected = 0;
            
            // With an empty list no SQL runs and RecordsAffected stays 0.
            if (ScenarioList.Count > 0)
            {
                StringBuilder sbScenarioList = new StringBuilder(512);
                
                // For three ids this builds "@ScenarioId0,@ScenarioId1,@ScenarioId2", with a comma
                // only between names.
                for (int i = 0; i < ScenarioList.Count; i++)
                {
                    sbScenarioList.AppendFormat("@ScenarioId{0}", i);
                    if (i < (ScenarioList.Count - 1))
                    {
                        sbScenarioList.Append(",");
                    }
                }

                /* Approach: 1. Delete scenario member
                 *           2. Update scenario set deleted = 1
                 * */
                txtBuilder = new StringBuilder(512);
                // Members are deleted first, before their scenarios are flagged; this delete is
                // limited to scenarios owned by the portfolio.
                txtBuilder.AppendFormat("DELETE ScenarioMember WHERE Type = 'PRJ' AND ScenarioId IN (SELECT ScenarioId FROM Scenario WHERE Type = 'PRJ' AND EntityId = @PortfolioId AND ScenarioId IN ({0}))", sbScenarioList.ToString());
                command = CPUtilities.GetSqlStringCommand(database, txtBuilder.ToString());
                database.AddInParameter(command, "@PortfolioId", DbType.Guid, this.PortfolioId);
                AddScenarioParameters(database, command);
                // ExecuteNonQuery returns the number of member rows deleted.
                recordsAffected = database.ExecuteNonQuery(command);
                command.Dispose();

                // The builder is reused with the same placeholder text, so both statements target
                // the same scenario ids.
                txtBuilder.Clear();
                txtBuilder.AppendFormat("UPDATE Scenario SET Deleted=1 WHERE Type = 'PRJ' AND EntityId = @PortfolioId AND ScenarioId IN ({0})", sbScenarioList.ToString());
                command = CPUtilities.GetSqlStringCommand(database, txtBuilder.ToString());
                database.AddInParameter(command, "@PortfolioId", DbType.Guid, this.PortfolioId);
                AddScenarioParameters(database, command);
                // This overwrites the delete count, so RecordsAffected reports only the scenario
                // rows flagged as deleted.
                recordsAffected = database.ExecuteNonQuery(command);
                command.Dispose();
            }

            // The stored PortfolioId is the one passed in.
            this.ExecuteResult = new ExecuteResultObject(this.PortfolioId, recordsAffected);
        }
    }
}
