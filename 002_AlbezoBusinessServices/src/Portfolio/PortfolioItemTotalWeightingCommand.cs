/*
 * Works out the total weighting a portfolio's selected items would reach if one item took a given
 * weighting. The static Execute factory fills the command's properties and runs it through the
 * CSLA data portal, whose DataPortal_Execute dispatches on CommandType to Execute_Execute. That
 * method sums the weightings and counts the selected rows not marked 'D' in PortfolioItemsTemp for
 * the portfolio, leaving out the edited item when its id is given. It then adds the supplied
 * weighting and stores the outcome in a read-only ExecuteResultObject on ExecuteResult, which the
 * caller reads from the returned command.
 */
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Linq;
using System.Security;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Data;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable]
    public class PortfolioItemTotalWeightingCommand : Albezo.CommonServices.BO.CPCommandBase<PortfolioItemTotalWeightingCommand>
    {
        public static readonly PropertyInfo<PortfolioItemTotalWeightingCommandType> CommandTypeProperty = RegisterProperty<PortfolioItemTotalWeightingCommandType>(c => c.CommandType);
        public PortfolioItemTotalWeightingCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        /// <summary>
        /// Checked by Execute before anything runs; it returns true for every caller, so the
        /// SecurityException there is not reached as written.
        /// </summary>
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
        /// Null stands for an item not yet stored; a value names an existing item whose stored row
        /// the query leaves out of the sum.
        /// </summary>
        public static readonly PropertyInfo<Guid?> PortfolioItemIdProperty = RegisterProperty<Guid?>(c => c.PortfolioItemId);
        public Guid? PortfolioItemId
        {
            get { return ReadProperty(PortfolioItemIdProperty); }
            set { LoadProperty(PortfolioItemIdProperty, value); }
        }

        public static readonly PropertyInfo<decimal> PortfolioItemWeightingProperty = RegisterProperty<decimal>(c => c.PortfolioItemWeighting);
        public decimal PortfolioItemWeighting
        {
            get { return ReadProperty(PortfolioItemWeightingProperty); }
            set { LoadProperty(PortfolioItemWeightingProperty, value); }
        }
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }

        /// <summary>
        /// The data portal returns the executed command, so callers read ExecuteResult from the
        /// returned instance rather than from the one built here.
        /// </summary>
        public static PortfolioItemTotalWeightingCommand Execute(Guid portfolioId, Guid? portfolioItemId, decimal portfolioItemWeighting)
        {
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            return DataPortal.Execute<PortfolioItemTotalWeightingCommand>(new PortfolioItemTotalWeightingCommand()
            {
                CommandType = PortfolioItemTotalWeightingCommandType.Execute,
                PortfolioId = portfolioId,
                PortfolioItemId = portfolioItemId,
                PortfolioItemWeighting = portfolioItemWeighting,
            });
        }

        protected override void DataPortal_Execute()
        {
            // Only the Execute type exists; any other value would leave ExecuteResult unset.
            switch (CommandType)
            {
                case PortfolioItemTotalWeightingCommandType.Execute:
                    Execute_Execute();
                    break;
            }
        }

        private void Execute_Execute()
        {
            // Used as the total only when no other rows match and the item is new; see the count
            // check below.
            var TOTAL_WEIGHTING_WITH_ONE_OVER_LIMIT = 100;
            StringBuilder sql = null;

            var db = CPUtilities.CreateDatabase();

            sql = new StringBuilder(512);

            // Selected = 1 and Action <> 'D' restrict the sum to selected rows not flagged 'D';
            // NOLOCK reads without shared locks, so rows from uncommitted work can be counted.
            sql.Append(@"SELECT SUM(Weighting) AS TotalWeighting, COUNT(*) AS TotalCount FROM PortfolioItemsTemp WITH (NOLOCK) WHERE PortfolioId = @PortfolioId AND Selected = 1 AND Action <> 'D' ");
            if (PortfolioItemId != null)
            {
                // Excluding the edited item keeps its stored weighting from being counted next to
                // the new weighting added later.
                sql.Append(" AND PortfolioItemId <> @PortfolioItemId");
            }

            int count = 0;
            decimal? weighting = 0;
            using (var command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(command, "@PortfolioId", DbType.Guid, PortfolioId);
                // The parameter is added only when the matching clause was appended, keeping the
                // SQL text and parameter list in step.
                if (PortfolioItemId != null)
                {
                    db.AddInParameter(command, "@PortfolioItemId", DbType.Guid, PortfolioItemId.Value);
                }
                using (var dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // The aggregate query yields one row, so this loop reads it once.
                    while (dr.Read())
                    {
                        count = dr.GetInt32("TotalCount");
                        // SUM over no matching rows gives NULL while COUNT gives 0, hence the
                        // nullable read.
                        weighting = dr.GetNullableDecimal("TotalWeighting");
                    }
                }
            }

            // Turns the empty-set NULL into zero so the addition below has a value.
            if (weighting == null)
            {
                weighting = decimal.Zero;
            }
            // The given weighting is added: a new item is not counted yet, and an edited item's
            // stored weighting was excluded by the query. Example: others sum to 60 and the new
            // weighting is 25, giving a total of 85.
            weighting = weighting + PortfolioItemWeighting;

            // With no other rows, a new item's total is forced to 100 whatever weighting was
            // given, while an edited item's total stays its own weighting. Example: an empty
            // portfolio and a new item of 30 give 100; a portfolio whose only item is being edited
            // to 30 gives 30.
            if (count == 0)
            {
                if (PortfolioItemId == null)
                {
                    weighting = TOTAL_WEIGHTING_WITH_ONE_OVER_LIMIT;
                }
            }

            // weighting is never null here, since NULL was replaced by zero, so Value cannot
            // throw.
            ExecuteResult = new ExecuteResultObject(PortfolioId, PortfolioItemId, PortfolioItemWeighting, weighting.Value);
        }

        public enum PortfolioItemTotalWeightingCommandType
        {
            Execute
        }

        #region ExecuteResult Class
        /// <summary>
        /// Result carrier with private setters, so its values are only set through the
        /// four-argument constructor.
        /// </summary>
        [Serializable]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            #region Properties and Fields
            public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty(c => c.PortfolioId);
            public Guid PortfolioId
            {
                get { return GetProperty(PortfolioIdProperty); }
                private set { LoadProperty(PortfolioIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid?> PortfolioItemIdProperty = RegisterProperty(c => c.PortfolioItemId);
            public Guid? PortfolioItemId
            {
                get { return GetProperty(PortfolioItemIdProperty); }
                private set { LoadProperty(PortfolioItemIdProperty, value); }
            }

            public static readonly PropertyInfo<decimal> PortfolioItemWeightingProperty = RegisterProperty(c => c.PortfolioItemWeighting);
            public decimal PortfolioItemWeighting
            {
                get { return GetProperty(PortfolioItemWeightingProperty); }
                private set { LoadProperty(PortfolioItemWeightingProperty, value); }
            }

            public static readonly PropertyInfo<decimal> TotalWeightingProperty = RegisterProperty(c => c.TotalWeighting);
            public decimal TotalWeighting
            {
                get { return GetProperty(TotalWeightingProperty); }
                private set { LoadProperty(TotalWeightingProperty, value); }
            }
            #endregion

            #region Constructor
            public ExecuteResultObject()
            {
            }

            /// <summary>
            /// Echoes the inputs alongside the computed total so the caller can match the result to
            /// its request.
            /// </summary>
            public ExecuteResultObject(Guid portfolioId, Guid? portfolioItemId, decimal portfolioItemWeighting, decimal totalWeighting)
            {
                PortfolioId = portfolioId;
                PortfolioItemId = portfolioItemId;
                PortfolioItemWeighting = portfolioItemWeighting;
                TotalWeighting = totalWeighting;
            }
            #endregion
        }
        #endregion
    }
}
