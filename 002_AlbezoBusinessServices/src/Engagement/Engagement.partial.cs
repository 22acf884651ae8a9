/*
 * Saves an engagement's split billing rules and pre-invoiced data inside a transaction the caller
 * supplies, and manages the engagement's record lock. Each save helper binds its stored procedure
 * commands to the caller's open DbTransaction, so its writes commit or roll back with the rest of
 * the save. The lock methods call RecordLockEntity with one fixed record type key. The instance
 * forms keep the returned lock in RecordLock, and the static forms act on an id alone and keep
 * nothing.
 */
using System;
using System.Linq;
using Albezo.CommonServices;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Locking;
using System.Data.SqlClient;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity
    {
        /// <summary>
        /// Inserts run before updates. Every rule marked new goes to the insert procedure, then
        /// rules that are existing, not deleted and dirty go to the update procedure. Unchanged or
        /// deleted existing rules get no command here.
        /// </summary>
        private void SaveSplitBillingRules(DbTransaction tx)
        {
            SqlDatabase sqlDB = CPUtilities.CreateDatabase();
            // The logged-in user id is read once for all commands. If the global context entry is
            // missing or is not a Guid, this throws before any row is written.
            Guid LoggedInUserId = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());

            foreach (SplitBillingRuleEntity split in this.SplitBillingRule.Where(s => s.IsNew))
            {
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(sqlDB, "daSplitBillingRule_Insert"))
                {
                    // Setting both the transaction's connection and the transaction keeps this
                    // write inside the caller's unit of work.
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;
                    sqlDB.AddInParameter(cmd, "@CustomerId", DbType.Guid, split.CustomerId.DBValue);
                    sqlDB.AddInParameter(cmd, "@SplitEngagementId", DbType.Guid, split.SplitEngagementId);
                    // The main engagement id comes from this entity rather than from the rule, so
                    // each rule is saved against the engagement being saved.
                    sqlDB.AddInParameter(cmd, "@MainEngagementId", DbType.Guid, ReadProperty<Guid>(engagementIdProperty));
                    sqlDB.AddInParameter(cmd, "@Percentage", DbType.Decimal, split.Percentage);
                    sqlDB.AddInParameter(cmd, "@MainContactId", DbType.Guid, split.MainContactId.DBValue);
                    sqlDB.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, LoggedInUserId);
                    cmd.ExecuteNonQuery();
                }
            }
            foreach (SplitBillingRuleEntity split in this.SplitBillingRule.Where(s => !s.IsNew && !s.IsDeleted && s.IsDirty))
            {
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(sqlDB, "daSplitBillingRule_Update"))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;
                    sqlDB.AddInParameter(cmd, "@CustomerId", DbType.Guid, split.CustomerId.DBValue);
                    sqlDB.AddInParameter(cmd, "@SplitEngagementId", DbType.Guid, split.SplitEngagementId);
                    sqlDB.AddInParameter(cmd, "@MainEngagementId", DbType.Guid, ReadProperty<Guid>(engagementIdProperty));
                    sqlDB.AddInParameter(cmd, "@Percentage", DbType.Decimal, split.Percentage);
                    sqlDB.AddInParameter(cmd, "@MainContactId", DbType.Guid, split.MainContactId.DBValue);
                    sqlDB.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, LoggedInUserId);
                    cmd.ExecuteNonQuery();
                }
            }
        }
        private void UpdatePreInvoicedTables(DbTransaction tx)
        {
            SqlDatabase sqlDB = CPUtilities.CreateDatabase();
            // A single procedure call, keyed only by this engagement's id and run within the
            // caller's transaction.
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(sqlDB, "daEngagement_UpdatePreInvoiced"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                sqlDB.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty<Guid>(engagementIdProperty));
                cmd.ExecuteNonQuery();
            }
        }

        protected override void AddBusinessRuleCheckProperties(string PropertySetName)
        {
            base.AddBusinessRuleCheckProperties(PropertySetName);
            // Each listed set name falls through to a bare break, so for these names only the base
            // class's properties are added.
            switch (PropertySetName)
            { 
                case "EngagementBillingRate":
                case "EngagementBillingRateHistory":
                case "EngagementFixedFee":
                case "EngagementFixedFeeItem":
                case "EngagementProduct":
                case "EngagementProjectedResource":
                case "EngagementRequestProcessingRule":
                case "EngagementRequestSLA":
                case "EngagementRevRec":
                case "EngagementSplitBillingRule":
                case "EngagementWorkCode":
                case "EngagementWorkLocation":
                    break;

            }
        }     

        public RecordLockEntity RecordLock
        {
            get { return GetProperty<RecordLockEntity>(RecordLockProperty); }
        }

        /// <summary>
        /// Stores the lock returned for this engagement's id and name, so RecordLock reflects it at
        /// once.
        /// </summary>
        public void AquireLock()
        {
            LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.LockRecord("ENI", this.EngagementId, this.Name, "Eng"));
        }

        /// <summary>
        /// Takes the same lock as the instance form but discards the result, so no entity's
        /// RecordLock changes.
        /// </summary>
        public static void AquireLock(Guid engagementId, string engagementName)
        {
            RecordLockEntity.LockRecord("ENI", engagementId, engagementName, "Eng");
        }

        public void ReadLock()
        {
            LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.GetRecordLock("ENI", this.EngagementId));
        }

        public void ReleaseLock()
        {
            RecordLockEntity.UnLockRecord("ENI", this.EngagementId, "", false);
            // Re-reading after unlocking refreshes RecordLock; without this, the property would
            // still hold the lock that was just released.
            this.ReadLock();
        }

        /// <summary>
        /// Unlocks by id only and does not refresh the RecordLock of any loaded entity.
        /// </summary>
        public static void ReleaseLock(Guid EngagementId)
        {
            RecordLockEntity.UnLockRecord("ENI", EngagementId, "", false);
        }
    }
}
