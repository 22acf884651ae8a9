/*
 * Marks a FluentMigrator migration with a version made from a per-process base plus the caller's
 * number. The base is the local start time pushed 2000 years ahead, so these versions sort after
 * the date-stamped migrations and change on every process start.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    public class PostMigrationAttribute : MigrationAttribute
    {
        private static long _migrationVersion;

        public PostMigrationAttribute(int version) : base(CalculateVersion(version))
        {
        }

        public PostMigrationAttribute(int version, string description) : base(CalculateVersion(version), description)
        {
        }

        public PostMigrationAttribute(int version, TransactionBehavior transactionBehavior) : base(
            CalculateVersion(version), transactionBehavior)
        {
        }

        public PostMigrationAttribute(int version, TransactionBehavior transactionBehavior, string description) : base(
            CalculateVersion(version), transactionBehavior, description)
        {
        }

        private static long CalculateVersion(int version)
        {
            return _migrationVersion + version;
        }

        /// <summary>
        /// Runs once per process, so every attribute shares one base. Year 2022 becomes 4022,
        /// giving a 17-digit stamp that starts with 4022, and version 5 simply adds 5 to it.
        /// </summary>
        static PostMigrationAttribute()
        {
            var baseVersion = DateTime.Now;
            baseVersion = baseVersion.AddYears(2000);
            _migrationVersion = long.Parse(baseVersion.ToString("yyyyMMddHHmmssfff"));
        }
    }
}
