/*
 * Runs a single database action for a portfolio, Clear, which calls a stored procedure with the
 * portfolio id and keeps the integer it returns. The static Clear method builds the command with
 * its type and id. DataPortal.Execute then runs DataPortal_Execute, and the returned command
 * carries a ClearResultObject with the id and that count. CanExecuteCommand is the authorization
 * check done before the portal call; as written it returns true.
 */
using System;
using Albezo.CommonServices.BO;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using Albezo.CommonServices.BO.Data;
using System.Security;
using System.Data.Common;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable()]
    public class PortfolioTempTablesCommand : CPCommandBase<PortfolioTempTablesCommand>
    {
        /// <summary>
        /// Clear is the only action; DataPortal_Execute dispatches on this value.
        /// </summary>
        public enum PortfolioTempTablesCommandType
        {
            Clear
        }

        public static readonly PropertyInfo<PortfolioTempTablesCommandType> CommandTypeProperty = RegisterProperty<PortfolioTempTablesCommandType>(c => c.CommandType);
        public PortfolioTempTablesCommandType CommandType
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
        /// Read-only outcome of Clear; its values are set only by the two-argument constructor.
        /// </summary>
        [Serializable()]
        public class ClearResultObject : CPReadOnlyBase<ClearResultObject>
        {
            public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
            public Guid PortfolioId
            {
                get { return GetProperty(PortfolioIdProperty); }
                private set { LoadProperty(PortfolioIdProperty, value); }
            }

            public static readonly PropertyInfo<int> AffectedRowsProperty = RegisterProperty<int>(c => c.AffectedRows);
            public int AffectedRows
            {
                get { return GetProperty(AffectedRowsProperty); }
                private set { LoadProperty(AffectedRowsProperty, value); }
            }

            public ClearResultObject()
            { }

            public ClearResultObject(Guid portfolioId, int affectedRows)
            {
                this.PortfolioId = portfolioId;
                this.AffectedRows = affectedRows;
            }
        }

        public static readonly PropertyInfo<ClearResultObject> ClearResultProperty = RegisterProperty<ClearResultObject>(c => c.ClearResult);
        public ClearResultObject ClearResult
        {
            get { return ReadProperty(ClearResultProperty); }
            set { LoadProperty(ClearResultProperty, value); }
        }

        public static PortfolioTempTablesCommand Clear(Guid portfolioId)
        {
            if (!CanExecuteCommand())
            {
                // Thrown before any database work when the authorization check fails.
                throw new SecurityException("Not authorized to execute command");
            }

            // Callers read ClearResult from the command this returns.
            return DataPortal.Execute<PortfolioTempTablesCommand>(
               new PortfolioTempTablesCommand
               {
                   CommandType = PortfolioTempTablesCommandType.Clear,
                   PortfolioId = portfolioId
               });
        }

        protected override void DataPortal_Execute()
        {
            // A command type with no case here does nothing and leaves ClearResult unset.
            switch (CommandType)
            {
                case PortfolioTempTablesCommandType.Clear:
                    Clear_Execute();
                    break;
            }
        }

        private void Clear_Execute()
        {
            DbCommand command = null;

            SqlDatabase database = CPUtilities.CreateDatabase();

            // The portfolio id is the procedure's only input parameter.
            command = CPUtilities.GetStoredProcCommand(database, @"[dbo].[daPortfolio_PortfolioCleanTempTables]");
            database.AddInParameter(command, "@PortfolioId", DbType.Guid, this.PortfolioId);
            // ExecuteScalar yields the first column of the first row the procedure returns; it is
            // cast to int and stored as the affected-row count.
            int affectedRows = (int)database.ExecuteScalar(command);

            this.ClearResult = new ClearResultObject(this.PortfolioId, affectedRows);
        }
    }
}
