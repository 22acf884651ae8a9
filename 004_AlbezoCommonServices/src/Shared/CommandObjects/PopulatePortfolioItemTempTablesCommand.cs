/*
 * Asks the database to build the temporary item tables for a portfolio and reports how many pages
 * they hold and their total weighting. Execute copies the portfolio id, page size and refresh flag
 * into a new command and sends it through the CSLA DataPortal. DataPortal_Execute dispatches on
 * CommandType to Execute_Execute, which runs the populate procedure, reads its two result sets in
 * order and stores an ExecuteResultObject. The caller reads that result from the instance Execute
 * returns.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Security;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.CommandObjects
{
    /// <summary>
    /// Populate Portfolio Item TempTables
    /// </summary>
    [Serializable()]
    public class PopulatePortfolioItemTempTablesCommand : CPCommandBase<PopulatePortfolioItemTempTablesCommand>
    {
        #region Command Contract

        /// <summary> 
        /// Determines whether the current principal is allowed to view the CreateCommand. 
        /// </summary> 
        /// <returns>true if the user can create a command; otherwise, false.</returns> 
        public static bool CanExecuteCommand()
        {
            // Returns true unconditionally, so Execute never refuses a caller.
            return true;
        }

        #endregion;

        #region Business Properties

        public enum PopulatePortfolioItemTempTablesCommandType
        {
            Execute
        }
        
        public static readonly PropertyInfo<PopulatePortfolioItemTempTablesCommandType> CommandTypeProperty = RegisterProperty(c => c.CommandType);
        
        public PopulatePortfolioItemTempTablesCommandType CommandType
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

        public static readonly PropertyInfo<int> PageSizeProperty = RegisterProperty(c => c.PageSize);
        public int PageSize
        {
            get { return ReadProperty(PageSizeProperty); }
            set { LoadProperty(PageSizeProperty, value); }
        }

        public static readonly PropertyInfo<bool> RefreshDataProperty = RegisterProperty(c => c.RefreshData);
        public bool RefreshData
        {
            get { return ReadProperty(RefreshDataProperty); }
            set { LoadProperty(RefreshDataProperty, value); }
        }

        /// <summary>
        /// Assigned at the end of every Execute_Execute run, with fallback values when a result set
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
        public static PopulatePortfolioItemTempTablesCommand Execute(Guid portfolioId, int pageSize, bool refreshData)
        {
            if (!PopulatePortfolioItemTempTablesCommand.CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var cmd = new PopulatePortfolioItemTempTablesCommand();
            cmd.CommandType = PopulatePortfolioItemTempTablesCommandType.Execute;
            cmd.PortfolioId = portfolioId;
            cmd.PageSize = pageSize;
            cmd.RefreshData = refreshData;
            // The returned instance is the one the data portal ran, so cmd is replaced to carry
            // ExecuteResult back to the caller.
            cmd = DataPortal.Execute(cmd);
            return cmd;
        }



        #region DataPortal hooks

        protected override void DataPortal_Execute()
        {
            // A CommandType value with no matching case falls through with no work and no result.
            switch (this.CommandType)
            {
                case PopulatePortfolioItemTempTablesCommandType.Execute:
                    Execute_Execute();
                    break;
            }
        }


        private void Execute_Execute()
        {
            StringBuilder stbSQL = null;
            var cmd = default(DbCommand);

            SqlDatabase db = CPUtilities.CreateDatabase();

            stbSQL = new StringBuilder(512);
            // The procedure is invoked as an EXEC text command with positional arguments, so their
            // order here must match the procedure's parameter list.
            stbSQL.Append("EXEC [dbo].[daPortfolio_PopulatePortfolioItemsTempTables] @PortfolioId, @PageSize, @RefreshData");


            cmd = CPUtilities.GetSqlStringCommand(db, stbSQL.ToString());
            // These parameter names must match the placeholders in the EXEC text.
            db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, this.PortfolioId);
            db.AddInParameter(cmd, "@PageSize", DbType.Int32, this.PageSize);
            db.AddInParameter(cmd, "@RefreshData", DbType.Boolean, this.RefreshData);


            // Fallbacks: -1 marks that no page count row came back, and 0 that no weighting row
            // came back.
            var pageCount = -1;
            decimal totalWeighting = 0;
            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
                // Only the first column of the first row in the first result set is read;
                // NextResult skips any further rows.
                if (dr.Read())
                {
                    pageCount = dr.GetInt32(0);
                }
                // NextResult must come before Read to move to the second result set; if the
                // procedure returns only one set, the total stays 0.
                if (dr.NextResult() && dr.Read())
                {
                    totalWeighting = dr.GetDecimal(0);
                }


            }

            // A first set holding 4 and a second holding 87.5 give PageCount 4 and TotalWeighting
            // 87.5, while an empty first set gives PageCount -1.
            ExecuteResult = new ExecuteResultObject(this.PortfolioId, pageCount, totalWeighting);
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

            public static readonly PropertyInfo<int> PageCountProperty = RegisterProperty(c => c.PageCount);

            public int PageCount
            {
                get { return GetProperty(PageCountProperty); }
                private set { LoadProperty(PageCountProperty, value); }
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
            /// Sets all three values once; the private setters keep them fixed afterwards.
            /// </summary>
            public ExecuteResultObject(Guid portfolioId, int pageCount, decimal totalWeighting)
            {
                PortfolioId = portfolioId;
                PageCount = pageCount;
                TotalWeighting = totalWeighting;
            }
        }
        #endregion

    }
}
