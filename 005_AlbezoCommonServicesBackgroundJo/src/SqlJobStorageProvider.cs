/*
 * Supplies a Hangfire SqlServerStorage, built once per provider instance and published as
 * JobStorage.Current on the first Get, just as the in-memory provider does. The connection comes
 * from ExtendedDbUtility.ExtendedDbConnection and the command timeout from the CommandTimeOut app
 * setting.
 */
using System;
using System.Configuration;
using System.Threading;
using Albezo.CommonServices.Extensions;
using Hangfire;
using Hangfire.SqlServer;

namespace Albezo.CommonServices.BackgroundJobs
{
    public class SqlJobStorageProvider : IJobStorageProvider
    {
        private readonly Lazy<JobStorage> _jobStorage = new Lazy<JobStorage>(SqlServerStorageFactory, LazyThreadSafetyMode.PublicationOnly);

        public JobStorage Get()
        {
            if (!_jobStorage.IsValueCreated)
            {
                JobStorage.Current = _jobStorage.Value;
            }

            return JobStorage.Current;
        }

        private static JobStorage SqlServerStorageFactory()
        {
            TimeSpan? timeOut = null;
            // A missing or non-integer setting leaves the timeout null; a value of "30" gives a
            // 30-second timeout.
            if (int.TryParse(ConfigurationManager.AppSettings["CommandTimeOut"], out var seconds))
            {
                timeOut = TimeSpan.FromSeconds(seconds);
            }

            // With PrepareSchemaIfNecessary off, Hangfire's tables must already exist in the dbo
            // schema, since this storage will not create them.
            var options = new SqlServerStorageOptions
            {
                CommandTimeout = timeOut,
                PrepareSchemaIfNecessary = false,
                SchemaName = "dbo"
            };

            return new SqlServerStorage(ExtendedDbUtility.ExtendedDbConnection, options);
        }
    }
}
