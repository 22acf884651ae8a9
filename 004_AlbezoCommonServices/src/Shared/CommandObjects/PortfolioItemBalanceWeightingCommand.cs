/*
 * Runs the balance weighting procedure for one portfolio and returns the row count it reports and
 * the total weighting. Execute sends a command holding the portfolio id through the CSLA
 * DataPortal, and DataPortal_Execute routes it to Execute_Execute. That method reads two result
 * sets in order into an ExecuteResultObject, which callers read from the instance Execute returns.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Security;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.CommandObjects
{
    /// <summary>
    /// Calculate Weight of Portfolio Item TempTables
    /// </summary>
    [Serializable()]
    public class PortfolioItemBalanceWeightingCommand : CPCommandBase<PortfolioItemBalanceWeightingCommand>
    {
        #region Command Contract

        /// <summary> 
        /// Determines whether the current principal is allowed to view the CreateCommand. 
        /// </summary> 
        /// <returns>true if the user can create a command; otherwise, false.</returns> 
        public static bool CanExecuteCommand()
        {
            // Returns true unconditionally, so the check in Execute passes for every caller.
            return true;
        }

        #endregion;

        #region Business Properties

        public enum PortfolioItemBalanceWeightingCommandType
        {
            Execute
        }
        
        public static readonly PropertyInfo<PortfolioItemBalanceWeightingCommandType> CommandTypeProperty = RegisterProperty(c => c.CommandType);
        
        public PortfolioItemBalanceWeightingCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty(c => c.PortfolioId);

        public Guid PortfolioId
        {
            get { return ReadProperty(PortfolioIdProperty); }
            set { LoadProperty(PortfolioIdProperty, value); }
        }


        #endregion

        /// <summary>
        /// Assigned by every Execute_Execute run, falling back to default numbers when a result set
        /// is empty.
        /// </summary>
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }

        /// <summary>
        /// Execute
        /// </summary>        
        public static PortfolioItemBalanceWeightingCommand Execute(Guid portfolioId)
        {
            if (!PortfolioItemBalanceWeightingCommand.CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var cmd = new PortfolioItemBalanceWeightingCommand();
            cmd.CommandType = PortfolioItemBalanceWeightingCommandType.Execute;
            cmd.PortfolioId = portfolioId;
            // The portal returns the executed command, possibly a different instance, so cmd is
            // replaced to carry the result back.
            cmd = DataPortal.Execute(cmd);
            return cmd;
        }



        #region DataPortal hooks

        protected override void DataPortal_Execute()
        {
            // Only the single Execute value is handled; any other value leaves ExecuteResult
            // unset.
            switch (this.CommandType)
            {
                case PortfolioItemBalanceWeightingCommandType.Execute:
                    Execute_Execute();
                    break;
            }
        }


        private void Execute_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            // The procedure is called by name rather than through EXEC text, so @PortfolioId must
            // match the procedure's own parameter name.
            var cmd = CPUtilities.GetStoredProcCommand(db, "[dbo].[daPortfolio_PortfolioItemsTempBalanceWeighting]");
            db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, this.PortfolioId);

            // -1 signals that the first result set had no row, and 0 that the second had none.
            var affectedRows = -1;
            decimal totalWeighting = 0;
            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
                // The count is the integer the procedure returns in the first column of its first
                // result set, not the records-affected value reported by ADO.NET.
                if (dr.Read())
                {
                    affectedRows = dr.GetInt32(0);
                }
                // NextResult moves past any remaining rows of the first set; a procedure that
                // returns a single set leaves the total at 0.
                if (dr.NextResult() && dr.Read())
                {
                    totalWeighting = dr.GetDecimal(0);
                }
            }

            // A first set of 12 and a second set of 100 give AffectedRows 12 and TotalWeighting
            // 100; the portfolio id is copied from the command, not read from the database.
            ExecuteResult = new ExecuteResultObject(this.PortfolioId, affectedRows, totalWeighting);
        }




        #endregion

        #region Child Classes

        /// <summary>
        /// The result object of this command
        /// </summary>
        [Serializable()]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {


            #region Business Properties

            public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty(c => c.PortfolioId);

            public Guid PortfolioId
            {
                get { return GetProperty(PortfolioIdProperty); }
                private set { LoadProperty(PortfolioIdProperty, value); }
            }

            public static readonly PropertyInfo<int> AffectedRowsProperty = RegisterProperty(c => c.AffectedRows);

            public int AffectedRows
            {
                get { return GetProperty(AffectedRowsProperty); }
                private set { LoadProperty(AffectedRowsProperty, value); }
            }

            public static readonly PropertyInfo<decimal> TotalWeightingProperty = RegisterProperty(c => c.TotalWeighting);

            public decimal TotalWeighting
            {
                get { return GetProperty(TotalWeightingProperty); }
                private set { LoadProperty(TotalWeightingProperty, value); }
            }
            #endregion


            public ExecuteResultObject()
            {
            }
            /// <summary>
            /// Sets all three values once; the private setters keep them unchanged afterwards.
            /// </summary>
            public ExecuteResultObject(Guid portfolioId, int affectedRows, decimal totalWeighting)
            {
                PortfolioId = portfolioId;
                AffectedRows = affectedRows;
                TotalWeighting = totalWeighting;
            }
        }
        #endregion

    }
}
