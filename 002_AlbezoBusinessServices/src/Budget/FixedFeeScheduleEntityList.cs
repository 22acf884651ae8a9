/*
 * Holds the schedule rows of one fixed fee and creates, finds and loads them as CSLA children.
 * Child_Fetch walks a reader and turns each row into an item through GetItem. NewItem builds an
 * item from the owning FixedFeeEntity's ids, and FindSchedule looks one up by key.
 * CreateAutoSchedule stands apart: it runs a stored procedure on its own connection and
 * transaction and returns the procedure's error code as text.
 */
using System;
using System.Data;
using Csla;
using Csla.Data;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.Budget
{
    [Serializable]
    public class FixedFeeScheduleEntityList : CPBusinessListBase<FixedFeeScheduleEntityList, FixedFeeScheduleEntity>
    {
        #region Business Methods
        /// <summary>
        /// Parent must be a FixedFeeEntity, since three ids are copied from it. A list with no
        /// parent fails with NullReferenceException, and any other parent type fails with
        /// InvalidCastException. The caller supplies the new key, and the added item is inserted on
        /// the parent's next save.
        /// </summary>
        public FixedFeeScheduleEntity NewItem(Guid newBudgetFixedFeeScheduleId)
        {
            var newItem = DataPortal.CreateChild<FixedFeeScheduleEntity>(new FixedFeeScheduleEntity.CriteriaCreateFixedFeeSchedule(((FixedFeeEntity)Parent).BudgetFixedFeeId, ((FixedFeeEntity)Parent).BudgetId, ((FixedFeeEntity)Parent).RevisionId, newBudgetFixedFeeScheduleId));
            Add(newItem);
            return newItem;
        }
        #endregion

        #region Factory Methods

        public static FixedFeeScheduleEntityList NewList()
        {
            return new FixedFeeScheduleEntityList();
        }

        internal static FixedFeeScheduleEntityList GetList(CPSafeDataReader reader)
        {
            // FetchChild calls this list's Child_Fetch with the reader.
            return DataPortal.FetchChild<FixedFeeScheduleEntityList>(reader);
        }

        #endregion

        #region Auto Fixed Charge Schedules
        /// <summary>
        /// This will look at the dates that have already been created to see what roll of the dice is next.
        /// The FFS Wizard used to allow for x payments/dates starting from a specifed date.
        /// We are now going to take that same information (although less of it - x payments/dates) starting from the last
        /// know scheduled date. The front-end decides if the user wants to create seperate date/amount sets or if viewing/editing
        /// the ones that already exist.
        /// </summary>
        /// <returns>0 for sucess, error code otherwise</returns>
        public static string CreateAutoSchedule(Guid budgetId, Guid parentFixedFeeId, int Number, SmartDate sDate, string frequency,
            int frequencyNumber, string MonthDay, decimal Multiplier, bool bBudgetCurrency)
        {
            // Stays "0" only if no output parameter is found; otherwise it is replaced by the
            // procedure's returned code.
            string errCode = "0";
            var database = CPUtilities.CreateDatabase();
            using (var cn = (System.Data.SqlClient.SqlConnection)database.CreateConnection())
            {
                cn.Open();
                // This transaction belongs to this method alone, not to any object save in
                // progress, so whatever the procedure writes commits independently of the parent
                // entity.
                var tx = cn.BeginTransaction();

                try
                {
                    using (var cmd = CPUtilities.GetStoredProcCommand(database, "[~BGT_CreateAutoSchedule]".ParseQueryForTempDb(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), budgetId, true)))
                    {
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;

                        database.AddInParameter(cmd, "@ParentFixedFeeId", DbType.Guid, parentFixedFeeId);
                        database.AddInParameter(cmd, "@Number", DbType.Int32, Number);
                        database.AddInParameter(cmd, "@Date", DbType.Date, sDate);
                        database.AddInParameter(cmd, "@Frequency", DbType.String, frequency);
                        database.AddInParameter(cmd, "@FrequencyNumber", DbType.Int32, frequencyNumber);
                        database.AddInParameter(cmd, "@MonthDay", DbType.String, MonthDay);
                        database.AddInParameter(cmd, "@Multiplier", DbType.Decimal, Multiplier);
                        database.AddInParameter(cmd, "@bBudgetCurrency", DbType.Boolean, bBudgetCurrency);
                        // The procedure reports its result through this output parameter instead
                        // of a result set.
                        database.AddOutParameter(cmd, "@ErrorCode", DbType.Int16, 0);

                        cmd.ExecuteNonQuery();

                        // Scans for output parameters instead of reading one by name. @ErrorCode
                        // is the only output here, so errCode takes its value, or an empty string
                        // if the procedure leaves it null.
                        for (int i = 0; i < cmd.Parameters.Count; i++)
                        {
                            if (((System.Data.SqlClient.SqlParameter)(cmd.Parameters[i])).Direction == ParameterDirection.Output)
                            {
                                errCode = cmd.Parameters[i].Value.ToString();
                            }
                        }

                        // Commits whatever code came back; a non-zero error code does not roll
                        // back, only an exception does.
                        tx.Commit();
                    }
                }

                catch (Exception)
                {
                    // Rolls back and then rethrows, so callers see the original exception and none
                    // of the procedure's changes are kept.
                    tx.Rollback();
                    throw;
                }

                finally
                {
                    cn.Close();
                }
            }

            return errCode;
        }

        #endregion

        /// <summary>
        /// Linear search that returns the first item whose key matches id, or null when none does.
        /// </summary>
        public FixedFeeScheduleEntity FindSchedule(Guid id)
        {
            foreach (FixedFeeScheduleEntity fixedFeeSchedule in this)
            {
                if (fixedFeeSchedule.BudgetFixedFeeScheduleId.Equals(id))
                {
                    return fixedFeeSchedule;
                }
            }
            return null;
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed events are off while rows are added, so listeners are not notified once
            // per row; they are turned back on once the reader has no more rows.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(FixedFeeScheduleEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }
    }
}
