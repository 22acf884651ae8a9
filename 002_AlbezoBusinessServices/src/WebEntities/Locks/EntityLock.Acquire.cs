using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.WebEntities.Locks
{
    public partial class EntityLock
    {
        /// <summary>
        /// Locks the items as records of this locker's type, with no entity table to take the lock
        /// description from. Lockers whose records need a description or dependent locks override
        /// this.
        /// </summary>
        public virtual IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items)
        {
            var lockItems = items != null ? items.ToList() : new List<LockModel>();
            if (!lockItems.Any())
            {
                return lockItems;
            }

            return AquireLock(string.Join(string.Empty, GetItemsTableVarFromItemsQuery(resourceId, lockItems), string.Format(InsertQuery, "NULL", string.Empty)));
        }

        /// <summary>
        /// Declares the variables the insert and status queries read (@RecordType, @CreatedBy,
        /// @CreatedOn) and the @Items table holding one row per requested lock, each its own parent.
        /// Only typed values (ids, enum names, flags) are written into the script.
        /// </summary>
        protected string GetItemsTableVarFromItemsQuery(Guid resourceId, IEnumerable<LockModel> items)
        {
            var sql = new StringBuilder();
            sql.AppendLine("DECLARE @RecordType NVARCHAR(50) = N'" + _recordType + "';");
            sql.AppendLine("DECLARE @CreatedBy UNIQUEIDENTIFIER = '" + resourceId.ToString("D") + "';");
            sql.AppendLine("DECLARE @CreatedOn DATETIME = GETDATE();");
            sql.AppendLine("DECLARE @Items TABLE (LockRequestId UNIQUEIDENTIFIER, ParentLockRequestId UNIQUEIDENTIFIER, RecordType NVARCHAR(50), LockedFrom NVARCHAR(50), IncludeDependentLocks BIT);");

            foreach (var item in items ?? Enumerable.Empty<LockModel>())
            {
                var lockedFrom = item.AcquiredFrom == default(CommonServices.Locking.RecordLockType) ? _recordType : item.AcquiredFrom;
                sql.AppendLine(string.Format(
                    CultureInfo.InvariantCulture,
                    "INSERT INTO @Items (LockRequestId, ParentLockRequestId, RecordType, LockedFrom, IncludeDependentLocks) VALUES ('{0:D}', '{0:D}', @RecordType, N'{1}', {2});",
                    item.EntityId,
                    lockedFrom,
                    item.IncludeDependentLocks ? 1 : 0));
            }

            return sql.ToString();
        }
    }
}
