// Stand-in for migrate.exe, the migration runner that 026's InitPackage/ExecuteMigrator start as
// Tools\migrate.exe (that console runner is not served by NuGet). Written from those callers: it takes
//   --conn "<connection>" --timeout=N --provider <SqlServer...> --assembly "<dll>" --tag=<tag>
// loads the migration assembly, selects its migrations by tag and hands them to the served
// FluentMigrator.Runner (8.0.1), which runs them against the connection with the SQL Server processor.
// The connection goes through System.Data.SqlClient: the runner's own factory (Microsoft.Data.SqlClient
// on net48) needs a Windows-only native library that Mono cannot load.
// What 026 reads back: exit code 0 and nothing on stderr is success; any failure writes a last line
// "!!! <message>" to stderr and exits 1; a tag that selects no migration writes exactly
// "!!! No migrations found" + CRLF, which 026 takes as "nothing to apply".
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using FluentMigrator;
using FluentMigrator.Generation;
using FluentMigrator.Runner;
using FluentMigrator.Runner.Exceptions;
using FluentMigrator.Runner.Generators;
using FluentMigrator.Runner.Generators.Generic;
using FluentMigrator.Runner.Initialization;
using FluentMigrator.Runner.Processors;
using FluentMigrator.Runner.Processors.SqlServer;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.DependencyInjection.Extensions;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace Migrate
{
    public static class Program
    {
        /// <summary>The line 026 compares stderr with (it appends vbCrLf).</summary>
        public const string NoMigrationsFound = "!!! No migrations found";

        /// <summary>SQL Server processors by --provider value (case-insensitive).</summary>
        private static readonly Dictionary<string, Action<IMigrationRunnerBuilder>> Providers =
            new Dictionary<string, Action<IMigrationRunnerBuilder>>(StringComparer.OrdinalIgnoreCase)
            {
                ["SqlServer"] = rb => rb.AddSqlServer(),
                ["SqlServer2000"] = rb => rb.AddSqlServer2000(),
                ["SqlServer2005"] = rb => rb.AddSqlServer2005(),
                ["SqlServer2008"] = rb => rb.AddSqlServer2008(),
                ["SqlServer2012"] = rb => rb.AddSqlServer2012(),
                ["SqlServer2014"] = rb => rb.AddSqlServer2014(),
                ["SqlServer2016"] = rb => rb.AddSqlServer2016(),
            };

        public static int Main(string[] args)
        {
            try
            {
                var options = MigrateOptions.Parse(args);
                if (!File.Exists(options.AssemblyPath))
                    return Fail("Could not find the migration assembly: " + options.AssemblyPath);

                var assembly = Assembly.LoadFrom(Path.GetFullPath(options.AssemblyPath));
                using (var services = CreateServices(options, assembly))
                using (var scope = services.CreateScope())
                {
                    // Selecting by tag needs no database: an empty selection stops before connecting.
                    var migrations = scope.ServiceProvider.GetRequiredService<IMigrationInformationLoader>().LoadMigrations();
                    if (migrations.Count == 0)
                        return Fail(NoMigrationsFound.Substring(4));

                    scope.ServiceProvider.GetRequiredService<IMigrationRunner>().MigrateUp();
                }
                return 0;
            }
            catch (MissingMigrationsException)
            {
                return Fail(NoMigrationsFound.Substring(4));
            }
            catch (Exception ex)
            {
                Console.Out.WriteLine(ex.ToString());
                return Fail(Message(ex));
            }
        }

        /// <summary>
        /// The runner's services as migrate.exe uses them: the provider's SQL Server generator, the
        /// connection and timeout, the assembly's migrations and embedded scripts, the selected tags.
        /// </summary>
        public static ServiceProvider CreateServices(MigrateOptions options, Assembly assembly)
        {
            if (!Providers.TryGetValue(options.Provider ?? string.Empty, out var addProvider))
                throw new ArgumentException("Unknown provider: " + options.Provider + " (use one of " + string.Join(", ", Providers.Keys) + ")");

            var services = new ServiceCollection()
                .AddFluentMigratorCore()
                .ConfigureRunner(rb =>
                {
                    addProvider(rb);
                    rb.WithGlobalConnectionString(options.Connection);
                    if (options.TimeoutSeconds.HasValue)
                        rb.WithGlobalCommandTimeout(TimeSpan.FromSeconds(options.TimeoutSeconds.Value));
                    rb.ScanIn(assembly).For.Migrations().For.EmbeddedResources();
                })
                .Configure<RunnerOptions>(ro => ro.Tags = options.Tags.ToArray())
                .AddLogging(lb => lb.AddProvider(new StdoutLoggerProvider()));

            // One SQL Server processor, over System.Data.SqlClient, with the provider's generator.
            services.RemoveAll<IMigrationProcessor>();
            services.AddScoped<IMigrationProcessor>(sp =>
            {
                var generator = sp.GetRequiredService<IMigrationGenerator>();
                return new SqlClientProcessor(
                    new[] { options.Provider },
                    generator,
                    ((GenericGenerator)generator).Quoter,
                    sp.GetRequiredService<ILogger<SqlServerProcessor>>(),
                    sp.GetRequiredService<IOptionsSnapshot<ProcessorOptions>>(),
                    sp.GetRequiredService<IConnectionStringAccessor>(),
                    sp);
            });
            return services.BuildServiceProvider(false);
        }

        private static string Message(Exception ex)
        {
            // Inner messages that the outer one does not already quote are added.
            var message = ex.Message.Trim();
            for (var e = ex.InnerException; e != null; e = e.InnerException)
                if (!message.Contains(e.Message.Trim()))
                    message += " " + e.Message.Trim();
            return message;
        }

        private static int Fail(string message)
        {
            // 026 matches the CRLF form, whatever this platform's newline is.
            Console.Error.Write("!!! " + message + "\r\n");
            return 1;
        }
    }

    /// <summary>The command line 026 builds, one value each, --tag repeatable.</summary>
    public sealed class MigrateOptions
    {
        public string Connection { get; private set; }
        public int? TimeoutSeconds { get; private set; }
        public string Provider { get; private set; }
        public string AssemblyPath { get; private set; }
        public List<string> Tags { get; } = new List<string>();

        /// <summary>Accepts "--name value" and "--name=value".</summary>
        public static MigrateOptions Parse(string[] args)
        {
            var options = new MigrateOptions();
            for (var i = 0; i < args.Length; i++)
            {
                var arg = args[i];
                if (string.IsNullOrWhiteSpace(arg))
                    continue;
                if (!arg.StartsWith("--"))
                    throw new ArgumentException("Unknown argument: " + arg);

                string name = arg.Substring(2), value;
                var eq = name.IndexOf('=');
                if (eq >= 0)
                {
                    value = name.Substring(eq + 1);
                    name = name.Substring(0, eq);
                }
                else if (i + 1 < args.Length)
                {
                    value = args[++i];
                }
                else
                {
                    throw new ArgumentException("Missing value of --" + name);
                }

                switch (name.ToLowerInvariant())
                {
                    case "conn": options.Connection = value; break;
                    case "timeout": options.TimeoutSeconds = int.Parse(value); break;
                    case "provider": options.Provider = value; break;
                    case "assembly": options.AssemblyPath = value; break;
                    case "tag": options.Tags.Add(value); break;
                    default: throw new ArgumentException("Unknown argument: --" + name);
                }
            }

            if (string.IsNullOrEmpty(options.AssemblyPath))
                throw new ArgumentException("Missing --assembly");
            if (string.IsNullOrEmpty(options.Connection))
                throw new ArgumentException("Missing --conn");
            return options;
        }
    }

    /// <summary>The runner's SQL Server processor, given System.Data.SqlClient's factory.</summary>
    internal sealed class SqlClientProcessor : SqlServerProcessor
    {
        public SqlClientProcessor(IEnumerable<string> databaseTypes, IMigrationGenerator generator, IQuoter quoter,
            ILogger logger, IOptionsSnapshot<ProcessorOptions> options, IConnectionStringAccessor connectionStringAccessor,
            IServiceProvider serviceProvider)
            : base(databaseTypes, SqlClientFactory.Instance, generator, quoter, logger, options, connectionStringAccessor, serviceProvider)
        {
        }
    }

    /// <summary>The runner's messages and SQL go to stdout (026 writes them to its log); stderr is kept for "!!!".</summary>
    internal sealed class StdoutLoggerProvider : ILoggerProvider
    {
        public ILogger CreateLogger(string categoryName) =>
            new FluentMigrator.Runner.Logging.FluentMigratorRunnerLogger(Console.Out, Console.Out, new FluentMigratorLoggerOptions { ShowSql = true, ShowElapsedTime = true });

        public void Dispose()
        {
        }
    }
}
