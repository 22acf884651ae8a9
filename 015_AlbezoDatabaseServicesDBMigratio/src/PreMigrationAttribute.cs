/*
 * Uses the same scheme as the post-migration attribute, but shifts the start time 2000 years back.
 * The resulting versions sort before the date-stamped migrations and differ on each process start.
 */
using System;
using FluentMigrator;

namespace Albezo.DatabaseServices.DBMigrations
{
    public class PreMigrationAttribute : MigrationAttribute
    {
        private static long _migrationVersion;

        public PreMigrationAttribute(int version) : base(CalculateVersion(version))
        {
        }

        public PreMigrationAttribute(int version, string description) : base(CalculateVersion(version), description)
        {
        }

        public PreMigrationAttribute(int version, TransactionBehavior transactionBehavior) : base(
            CalculateVersion(version), transactionBehavior)
        {
        }

        public PreMigrationAttribute(int version, TransactionBehavior transactionBehavior, string description) : base(
            CalculateVersion(version), transactionBehavior, description)
        {
        }

        private static long CalculateVersion(int version)
        {
            return _migrationVersion + version;
        }

        /// <summary>
        /// Year 2022 becomes 0022, and parsing drops the leading zeros. That leaves a 15-digit base
        /// starting with 22, far below 17-digit versions like 20220202091656270.
        /// </summary>
        static PreMigrationAttribute()
        {
            var baseVersion = DateTime.Now;
            baseVersion = baseVersion.AddYears(-2000);
            _migrationVersion = long.Parse(baseVersion.ToString("yyyyMMddHHmmssfff"));
        }
    }
}
