/*
 * Checks how migrate.exe's runner, built through Program.CreateServices from parsed command-line
 * options, picks migrations out of the migrations assembly by tag and version, and how the pre-
 * and post-migration attributes place their versions around the regular ones. Two tests build
 * single migrations against a MigrationContext and inspect the SQL they queue without running it.
 * The last test starts Tools/migrate.exe as a child process and checks its exit codes and error
 * text. BinDir, Conn and the Migrations assembly are shared by every test, and each test builds
 * and disposes its own service container.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using FluentMigrator;
using FluentMigrator.Expressions;
using FluentMigrator.Infrastructure;
using FluentMigrator.Runner;
using FluentMigrator.Runner.Exceptions;
using Microsoft.Extensions.DependencyInjection;
using Migrate;
using Xunit;

namespace Albezo.DatabaseServices.DBMigrations.Tests
{
    public class MigrationTests
    {
        /// <summary>
        /// All scans, option strings and service containers point at the assembly that holds
        /// MigrationHelper.
        /// </summary>
        static readonly Assembly Migrations = typeof(MigrationHelper).Assembly;
        /// <summary>
        /// CodeBase gives the assembly's original location as a URI, which can differ from Location
        /// when the runner shadow-copies. LocalPath turns it into a file path, so Tools/migrate.exe
        /// is found beside the test build.
        /// </summary>
        static readonly string BinDir = Path.GetDirectoryName(new Uri(typeof(MigrationTests).Assembly.CodeBase).LocalPath);
        // Never opened: nothing here reaches a database.
        const string Conn = "server=localhost;uid=sa;pwd= x;database=Albezo";

        /// <summary>
        /// Hands the parser the same flags migrate.exe receives, with the migrations assembly path
        /// and the one tag to select appended as --tag=value.
        /// </summary>
        static MigrateOptions Options(string tag) =>
            MigrateOptions.Parse(new[] { "--conn", Conn, "--timeout=30", "--provider", "SqlServer2016", "--assembly", Migrations.Location, "--tag=" + tag });

        /// <summary>The migrations migrate.exe's runner selects for one tag, by version.</summary>
        static System.Collections.Generic.IDictionary<long, IMigrationInfo> Selected(string tag)
        {
            // The loader is resolved inside a scope, and both scope and container are disposed on
            // return. ToDictionary copies the version-to-migration pairs first, so the result
            // outlives them.
            using (var services = Program.CreateServices(Options(tag), Migrations))
            using (var scope = services.CreateScope())
                return scope.ServiceProvider.GetRequiredService<IMigrationInformationLoader>().LoadMigrations()
                    .ToDictionary(p => p.Key, p => p.Value);
        }

        /// <summary>
        /// Flattens every Tags attribute on the type, so a migration tagged twice reports all of
        /// its names.
        /// </summary>
        static string[] TagsOf(Type type) =>
            type.GetCustomAttributes<TagsAttribute>().SelectMany(t => t.TagNames).ToArray();

        [Fact]
        public void EachTagOf026SelectsItsMigrationsWithTheirVersions()
        {
            // Only concrete IMigration types count as migrations for the coverage and uniqueness
            // checks below.
            var all = Migrations.GetTypes().Where(t => !t.IsAbstract && typeof(IMigration).IsAssignableFrom(t)).ToList();
            var union = new System.Collections.Generic.HashSet<Type>();

            // For each tag, the selection must be non-empty and every selected type must carry
            // that tag. The runner's key must equal the version the type's own attribute reports.
            foreach (var tag in new[] { "CPScript", "CPCode", "PostMigration", "CPArchiving" })
            {
                var selected = Selected(tag);
                Assert.NotEmpty(selected);
                foreach (var pair in selected)
                {
                    var type = pair.Value.Migration.GetType();
                    Assert.Contains(tag, TagsOf(type));
                    // GetCustomAttribute also returns Pre- and PostMigration attributes. For
                    // those, the version is computed again here, so this only holds because the
                    // base is fixed for the process.
                    Assert.Equal(type.GetCustomAttribute<MigrationAttribute>().Version, pair.Key);
                    union.Add(type);
                }
            }

            // A migration that none of these tags selects would never run from 026.
            Assert.Equal(all.Count, union.Count);
            // Two migrations sharing a version: the runner would take the second as already applied.
            Assert.Equal(all.Count, all.Select(t => t.GetCustomAttribute<MigrationAttribute>().Version).Distinct().Count());

            // CPArchiving selects exactly these two versions, compared in ascending order.
            Assert.Equal(new long[] { 20161026153934350, 20220124235432353 }, Selected("CPArchiving").Keys.OrderBy(v => v));
            // A second tag on a migration does not keep it out of its main tag's run.
            Assert.Contains(20210615104357567, Selected("CPScript").Keys);
            // Subtracting the base (the version for number 0) recovers the number each
            // post-migration passed to its attribute. A key of base + 96000 yields 96000.
            Assert.Equal(new[] { 96000L, 97000, 97500, 98000, 100000 },
                Selected("PostMigration").Keys.OrderBy(v => v).Select(v => v - new PostMigrationAttribute(0).Version));
        }

        [Fact]
        public void PreAndPostMigrationVersionsPlaceStepsBeforeAndAfterTheRegularOnes()
        {
            // Regular versions come from plain Migration attributes only; the pre and post
            // subclasses are filtered out.
            var regular = Migrations.GetTypes().Select(t => t.GetCustomAttribute<MigrationAttribute>())
                .Where(a => a != null && !(a is PreMigrationAttribute) && !(a is PostMigrationAttribute))
                .Select(a => a.Version)
                // m20220408173725047's attribute reads 220408173725047 (15 digits); databases record it so: left as it stands.
                .Where(v => v != 220408173725047).ToList();

            var post = new PostMigrationAttribute(96000).Version;
            var pre = new PreMigrationAttribute(94000).Version;
            Assert.Equal(17, post.ToString().Length);
            // The post base starts with the year plus 2000: in 2024 it begins "4024", so it sorts
            // above any timestamp version.
            Assert.StartsWith((DateTime.Now.Year + 2000).ToString(), post.ToString());
            Assert.Equal(15, pre.ToString().Length);
            // The pre base has 15 digits and the post base 17, so each lands outside the range of
            // the regular versions.
            Assert.True(pre < regular.Min());
            Assert.True(post > regular.Max());

            // One base per process: the same number gives the same version, other numbers keep their distance.
            Assert.Equal(post, new PostMigrationAttribute(96000).Version);
            // Both numbers share one base, so the distance is the difference of the arguments:
            // 97000 − 96000 = 1000.
            Assert.Equal(1000, new PostMigrationAttribute(97000).Version - post);
            // The overload taking a TransactionBehavior uses the same pre base: 100000 − 94000 =
            // 6000.
            Assert.Equal(6000, new PreMigrationAttribute(100000, TransactionBehavior.None).Version - pre);
        }

        [Fact]
        public void UpCarriesThePageContentTemplateFilledIn()
        {
            using (var services = Program.CreateServices(Options("CPScript"), Migrations))
            using (var scope = services.CreateScope())
            {
                // GetUpExpressions only records expressions in context.Expressions. No connection
                // is opened, so the schema argument can be null.
                var context = new MigrationContext(null, scope.ServiceProvider, Conn);
                new PageContent.mPCID_F66566().GetUpExpressions(context);

                // Assert.Single requires the migration to queue exactly one expression, and it
                // must be a raw SQL statement.
                var sql = Assert.IsType<ExecuteSqlStatementExpression>(Assert.Single(context.Expressions)).SqlStatement;
                Assert.Contains("WHERE Language='F' AND PageContentId=66566)", sql);
                // CRLF is normalised to LF so the multi-line fragments match whatever line endings
                // the embedded SQL has.
                Assert.Contains("SET\tContentShort=N'Début',\n\t\tContentITD=null,\n\t\tContentLong=N'Request > Tasks Card > short form of Planned start',", sql.Replace("\r\n", "\n"));
                Assert.Contains("Classification=26 \n\tWHERE Upgraded=0x0 AND PageContentId=66566 AND Language='F'", sql.Replace("\r\n", "\n"));
                Assert.Contains("VALUES ('F',66566,'FRA',26,N'Début',null,N'Request > Tasks Card > short form of Planned start',0,GETDATE())", sql);
            }
        }

        [Fact]
        public void TaskAssignmentSetupDeletesThePublishingDetailBeforeTheNotificationItPointsAt()
        {
            using (var services = Program.CreateServices(Options("CPScript"), Migrations))
            using (var scope = services.CreateScope())
            {
                var context = new MigrationContext(null, scope.ServiceProvider, Conn);
                // Same pattern as above: the SQL is queued, not executed, and then inspected as
                // text.
                new m20220211175552483CPScript_ExpPub_PPTaskAssignmentExportSetup().GetUpExpressions(context);

                var sql = Assert.IsType<ExecuteSqlStatementExpression>(Assert.Single(context.Expressions)).SqlStatement;
                // ExpPubDetails.EmailNotificationId refers to the notification, so a rerun deletes the detail row first.
                Assert.True(sql.IndexOf("DELETE FROM ExpPubDetails WHERE") < sql.IndexOf("DELETE FROM EmailNotification WHERE"));
            }
        }

        /// <summary>Runs Tools/migrate.exe as 026's ExecuteMigrator does: one argument string, both streams read.</summary>
        static (int exitCode, string stdout, string stderr) RunMigrate(string arguments)
        {
            // The child runs from BinDir, so relative paths resolve as they do beside the test
            // build.
            var info = new ProcessStartInfo(Path.Combine(BinDir, "Tools", "migrate.exe"), arguments)
            {
                UseShellExecute = false,
                CreateNoWindow = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                WorkingDirectory = BinDir,
            };
            using (var process = Process.Start(info))
            {
                // Stderr is drained asynchronously while stdout is read to its end. Reading one
                // pipe after the other synchronously can block if the child fills the unread
                // pipe's buffer.
                var stderr = process.StandardError.ReadToEndAsync();
                var stdout = process.StandardOutput.ReadToEnd();
                // Gives the child two minutes (120000 ms); a false return fails the test.
                Assert.True(process.WaitForExit(120000));
                // Stderr is collected only after exit, once both streams are fully read.
                return (process.ExitCode, stdout, stderr.Result);
            }
        }

        [Fact]
        public void MigrateExeReportsWhat026Checks()
        {
            // 026's argument string; a tag with no migration is "nothing to apply", matched to the byte.
            var shared = " --conn \"" + Conn + "\" --timeout=2147483647 --provider SqlServer2016 --assembly \"" + Migrations.Location + "\" ";
            // An unknown tag must produce exactly this stderr text, with its CRLF, and a non-zero
            // exit code.
            var noMatch = RunMigrate(shared + "--tag=NoSuchTag");
            Assert.Equal("!!! No migrations found\r\n", noMatch.stderr);
            Assert.NotEqual(0, noMatch.exitCode);

            // Pointing --assembly at a file that does not exist must exit with 1.
            var missing = RunMigrate(shared.Replace(Migrations.Location, Path.Combine(BinDir, "Missing.dll")) + "--tag=CPScript");
            Assert.Equal(1, missing.exitCode);
            Assert.StartsWith("!!! Could not find the migration assembly: ", missing.stderr);

            // A provider name the tool does not know must exit with 1 and name the provider.
            var provider = RunMigrate(shared.Replace("SqlServer2016", "Oracle") + "--tag=CPScript");
            Assert.Equal(1, provider.exitCode);
            Assert.StartsWith("!!! Unknown provider: Oracle", provider.stderr);
        }
    }
}
