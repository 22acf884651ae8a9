namespace Albezo.BusinessServices.Budget 
{
    using Albezo.CommonServices.Extensions;
    using System;
    using System.Web;    
    using Csla;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using System.Data;
    using System.Data.Common;
    using System.Data.SqlClient;

    /// <summary>
    /// FixedFee Milestone Entity List class. This is the reference class provided to create an EntityList. 
    /// </summary>
    [Serializable()] 
    public class FixedFeeMilestoneEntityList : CPBusinessListBase<FixedFeeMilestoneEntityList, MilestoneEntity>
    {
        #region " Collection Methods "

        /// <summary>
        /// New Milestone Entity method, adds a new Milestone Entity to the list collection
        /// </summary>
        /// <returns>Returns a new FixedFee Milestone Entity object</returns>
        public MilestoneEntity NewItem(Guid newBudgetFixedFeeId)
        {
            // This requires the list's parent to be a FixedFeeEntity; any other parent throws an
            // invalid cast. The new milestone takes its budget, revision and fixed-fee ids from
            // that parent.
            MilestoneEntity newItem = DataPortal.CreateChild<MilestoneEntity>(new MilestoneEntity.CriteriaCreateByXML("BudgetFixedFeeEntity", ((FixedFeeEntity)Parent).BudgetFixedFeeId, ((FixedFeeEntity)Parent).BudgetId, ((FixedFeeEntity)Parent).RevisionId, newBudgetFixedFeeId));
            this.Add(newItem);
            return newItem;
        }

        #endregion //Collection Methods

        #region " Factory Methods "

        /// <summary>
        /// New List Method, returns an empty FixedFee List
        /// </summary>
        /// <returns>Returns a new FixedFee Milestone Entity List</returns>
        public static FixedFeeMilestoneEntityList NewList()
        {
            return new FixedFeeMilestoneEntityList();
        }

        /// <summary>
        /// Get List Method, returns an existing FixedFee Milestone Entity List
        /// </summary>
        /// <returns>Returns an existing FixedFee Milestone Entity List</returns>
        internal static FixedFeeMilestoneEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FixedFeeMilestoneEntityList>(reader);
        }

        /// <summary>
        /// Util for creating batch Milestons in one shot directly on the backend
        /// </summary>
        /// <returns>error code</returns>
        public static string CreateAutoMilestones(Guid budgetId, Guid parentFixedFeeId, Guid parentProductId, int Number, SmartDate sDate, string frequency, int? revenueMethod, decimal Multiplier, double RRAF, bool bBudgetCurrency)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();

            // "0" is returned unchanged if the output parameter yields no value.
            string retVal = "0";
            using (SqlConnection cn = (SqlConnection)database.CreateConnection())
            {

                cn.Open();
                DbTransaction dbTransaction = cn.BeginTransaction();
                try
                {

                    // The procedure name is resolved per logged-in user and budget before
                    // execution; this requires a "LoggedInUser" entry holding a Guid string in the
                    // global context, otherwise the Guid constructor throws.
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "[~BGT_CreateAutoMilestones]".ParseQueryForTempDb(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), budgetId, true)))
                    {
                        // The command is tied to the transaction's own connection, so it runs
                        // inside the transaction opened above instead of on a separate connection.
                        command.Connection = dbTransaction.Connection;
                        command.Transaction = dbTransaction;
                        database.AddInParameter(command, "@ParentFixedFeeId", DbType.Guid, parentFixedFeeId);
                        database.AddInParameter(command, "@parentProductId", DbType.Guid, parentProductId);
                        database.AddInParameter(command, "@Number", DbType.Int32, Number);
                        database.AddInParameter(command, "@Date", DbType.Date, sDate);
                        database.AddInParameter(command, "@Frequency", DbType.String, frequency);
                        database.AddInParameter(command, "@RevenueMethod", DbType.Int32, revenueMethod);
                        database.AddInParameter(command, "@Multiplier", DbType.Decimal, Multiplier);
                        database.AddInParameter(command, "@RRAF", DbType.Double, RRAF);
                        database.AddInParameter(command, "@bBudgetCurrency", DbType.Boolean, bBudgetCurrency);
                        // Only this parameter is declared Output, so the loop below always picks
                        // up this error code; if another output parameter is ever added, the last
                        // one in the collection wins.
                        database.AddOutParameter(command, "@ErrorCode", DbType.Int16, 0);
                        command.ExecuteNonQuery();

                        // Check for any stored proc messages
                        for (int i = 0; i < command.Parameters.Count; i++)
                        {
                            if (command.Parameters[i].Direction == ParameterDirection.Output)
                            {
                                retVal = command.Parameters[i].Value.ToString();
                            }
                        }

                        // Commit happens only after the error code is read, so a non-zero code
                        // returned by the procedure is still committed; only a thrown exception
                        // rolls back.
                        dbTransaction.Commit();
                    }
                }
                catch (Exception)
                {
                    // Any exception from parameter setup, execution or commit undoes every
                    // milestone created so far before rethrowing, so a batch is never
                    // half-created.
                    dbTransaction.Rollback();
                    throw;
                }
                finally
                {
                    // This close is kept alongside the using block; the connection is closed on
                    // both success and failure.
                    cn.Close();
                }
            }

            return retVal;
        }

        /// <summary>
        /// Find Milestone in Milestone List given ID.
        /// </summary>
        /// <param name="id">Id of the milestone being searched for.</param>
        /// <returns>Null if not found.</returns>
        public MilestoneEntity FindMilestone(Guid id)
        {
            // This is a linear scan, returning the first match or null when the list is empty or
            // no id matches.
            foreach (MilestoneEntity milestone in this)
            {
                if (milestone.BudgetMilestoneID.Equals(id))
                {
                    return milestone;
                }
            }
            return null;
        }

        #endregion //Factory Methods

        #region " Data Access "

        /// <summary>
        /// Child Fetch operation.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed events are suppressed while loading so bound controls do not refresh
            // once per row; they are switched back on after the reader is exhausted.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(MilestoneEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        #endregion //Data Access
    }
}
