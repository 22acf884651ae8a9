/*
 * Looks up whether the portfolio that owns a given portfolio item has a given standard metric
 * attached, and returns that portfolio's name once per matching metric row, joined into one
 * pipe-separated string. Callers use the static Execute, which fills a command object and sends it
 * through the CSLA DataPortal. DataPortal_Execute then dispatches on CommandType to
 * Execute_Execute, which runs the query and stores an ExecuteResultObject on the command. The
 * caller reads that result from the ExecuteResult property of the command that Execute returns.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Core;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable()]
    public class CheckMetricCommand : CPCommandBase<CheckMetricCommand>
    {
        #region Enum Definitions

        /// <summary>
        /// Only one command kind exists, and DataPortal_Execute runs nothing for any other value,
        /// so a new member needs its own branch there.
        /// </summary>
        public enum CheckMetricCommandType
        {
            Execute
        }

        #endregion

        #region Properties

        public static readonly PropertyInfo<CheckMetricCommandType> CommandTypeProperty = RegisterProperty<CheckMetricCommandType>(c => c.CommandType);
        public CheckMetricCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        /// <summary>
        /// Always returns true, so the SecurityException in Execute is never thrown as written.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// The query compares this value with portfolioitems.portfolioitemid, so it identifies a
        /// portfolio item; the owning portfolio is reached through that row's portfolioid.
        /// </summary>
        public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
        public Guid PortfolioId
        {
            get { return ReadProperty(PortfolioIdProperty); }
            set { LoadProperty(PortfolioIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> StdMetricIdProperty = RegisterProperty<Guid>(c => c.StdMetricId);
        public Guid StdMetricId
        {
            get { return ReadProperty(StdMetricIdProperty); }
            set { LoadProperty(StdMetricIdProperty, value); }
        }

        /// <summary>
        /// Written only by Execute_Execute, so it stays unset until the command has run.
        /// </summary>
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty<ExecuteResultObject>(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }

        #endregion
        /// <summary>
        /// Builds the command with both ids and runs it through DataPortal.Execute. After a remote
        /// call the returned command is a separate copy from the one built here, so read
        /// ExecuteResult from the return value.
        /// </summary>
        public static CheckMetricCommand Execute(Guid portfolioId, Guid stdMetricId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            return DataPortal.Execute<CheckMetricCommand>(new CheckMetricCommand() {
            
                CommandType = CheckMetricCommandType.Execute,
                PortfolioId = portfolioId, StdMetricId = stdMetricId});
        }

        protected override void DataPortal_Execute()    // not flagged as RunLocal, so it will execute on the server
        {
            if (this.CommandType == CheckMetricCommandType.Execute)
                Execute_Execute();
        }

        private void Execute_Execute()
        {                   
            StringBuilder sSql = null;
            SqlDatabase database = CPUtilities.CreateDatabase();

            sSql = new StringBuilder(512);
            // The CTE keeps the ipimetric rows whose refid is the owning portfolio of item
            // @PortfolioId, and skips deleted items. The outer query keeps only rows for
            // @StdMetricId that also exist in ipistdmetric, and adds the portfolio name. NOLOCK
            // reads may see uncommitted rows.
            sSql.AppendLine("WITH   parentm ");
            sSql.AppendLine("AS     (SELECT ipi.refid AS parentid, ");
            sSql.AppendLine("               ipi.stdmetricid ");
            sSql.AppendLine("        FROM   ipimetric AS ipi WITH (NOLOCK) ");
            sSql.AppendLine("               INNER JOIN portfolioitems AS pi WITH (NOLOCK) ON pi.portfolioitemid = @PortfolioId AND pi.portfolioid = ipi.refid ");
            sSql.AppendLine("        WHERE  pi.deleted = 0 ");
            sSql.AppendLine("       ) ");
            sSql.AppendLine("SELECT parentm.parentid, ");
            sSql.AppendLine("       pp.name ");
            sSql.AppendLine("FROM   parentm ");
            sSql.AppendLine("       INNER JOIN ");
            sSql.AppendLine("       ipistdmetric AS ipi WITH (NOLOCK) ");
            sSql.AppendLine("       ON ipi.stdmetricid = parentm.stdmetricid ");
            sSql.AppendLine("       INNER JOIN ");
            sSql.AppendLine("       portfolio AS pp WITH (NOLOCK) ");
            sSql.AppendLine("       ON pp.portfolioid = parentm.parentid ");
            sSql.AppendLine("WHERE  parentm.stdmetricid = @StdMetricId ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sSql.ToString()))
            {
                database.AddInParameter(dbCommand, "@PortfolioId", DbType.Guid, this.PortfolioId);
                database.AddInParameter(dbCommand, "@StdMetricId", DbType.Guid, this.StdMetricId);

                // Names are separated by '|' only between entries. Rows 'Alpha' and 'Beta' give
                // 'Alpha|Beta', one row gives 'Alpha', and no rows give an empty string rather
                // than null.
                var msg = new StringBuilder(128);
                using (CPSafeDataReader safeDataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (safeDataReader.Read())
                    {
                        if (msg.Length > 0)
                        {
                            msg.Append("|");
                        }

                        msg.Append(safeDataReader.GetString("Name"));
                    }
                }

                // The input ids are echoed back so the caller can tell which pair the string
                // belongs to.
                this.ExecuteResult = new ExecuteResultObject(PortfolioId, StdMetricId, msg.ToString());
            }
        }

        /// <summary>
        /// Read-only result sent back to the caller. Its setters are private, so only the
        /// three-argument constructor fills it, and its getters go through GetProperty, which
        /// applies CSLA read authorization.
        /// </summary>
        [Serializable()]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            public ExecuteResultObject() { }
      
            public ExecuteResultObject(Guid portfolioId, Guid stdMetricId, string items)
            {
                PortfolioId = portfolioId;
                StdMetricId = stdMetricId;
                Items = items;
            }

            public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
            public Guid PortfolioId
            {
                get { return GetProperty(PortfolioIdProperty); }
                private set { LoadProperty(PortfolioIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> StdMetricIdProperty = RegisterProperty<Guid>(c => c.StdMetricId);
            public Guid StdMetricId
            {
                get { return GetProperty(StdMetricIdProperty); }
                private set { LoadProperty(StdMetricIdProperty, value); }
            }

            /// <summary>
            /// Pipe-separated portfolio names, or empty when nothing matched.
            /// </summary>
            public static readonly PropertyInfo<String> ItemsProperty = RegisterProperty<String>(c => c.Items);
            public String Items
            {
                get { return GetProperty(ItemsProperty); }
                private set { LoadProperty(ItemsProperty, value); }
            }
        }
    }
}
