/*
 * Builds the resource scheduling worksheet's demand criteria, query providers, view data executer
 * and view entity from real classes wired to fakes. The fakes are a recording connection, a
 * Resources repository holding the caller's features, sub-providers returning fixed rows, fixed
 * demand kinds and an error code source. Tests that save set the thread principal to an identity
 * named by the manager's id and restore the previous one in finally, so later tests on that thread
 * keep theirs. Query tests read the SQL text the providers build and look for literal fragments.
 * One test runs criteria execution through the real ConnectionProvider and only checks that SQL
 * Server was reached.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Security.Principal;
using System.Threading;
using Albezo.BusinessServices.Repositories.Functions;
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataProviders;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.Settings;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.Workgroup;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ResourceScheduling;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// The resource scheduling worksheet's demand criteria: their rules, the queries that fill the worksheet's items
    /// and the database they go to.
    /// </summary>
    public class ResourceSchedulingTests
    {
        /// <summary>
        /// Used both as the principal's name and as the ResourceId in each execution context.
        /// </summary>
        private static readonly Guid Manager = new Guid("3d2e1f0a-8b4c-4d5e-9f0a-1b2c3d4e5f60");

        [Fact]
        public void DemandCriteriaAreCheckedSavedAndExecutedAgainstTheWorksheet()
        {
            // The criteria repository and the manager lookup share this recording connection, so a
            // save is visible in Commands, while the executer gets a real ConnectionProvider.
            var connection = new RecordingConnectionProvider();
            // The validator reads the caller's features and role once.
            DemandCriteriaEntity Entity(Resources resources) => new DemandCriteriaEntity(
                new DemandCriteriaRepository(connection),
                new DemandCriteriaExecuter(new DemandQueryProviderFactory(), new WorksheetSettings(), new ConnectionProvider()),
                new DemandCriteriaValidator(new ErrorCodes(), resources, new FunctionsRepository(), new ResourceManagersRepository(connection), new DemandCriteriaRuntimeSettingsProvider()));
            // No name, no demand types and 1000 days to display, so the first full save breaks one
            // rule for each.
            var criteria = new DemandCriteriaModel { Id = Guid.NewGuid(), CreatedBy = new IdentityModel<Guid> { Id = Manager }, DaysToDisplay = 1000 };

            var principal = Thread.CurrentPrincipal;
            Thread.CurrentPrincipal = new GenericPrincipal(new GenericIdentity(Manager.ToString()), new string[0]);
            try
            {
                // Without the feature (and not a resource manager) only the access check fails.
                var refused = Entity(new Resources());
                refused.Add(criteria);
                // Error codes come back as strings on each broken rule.
                Assert.Equal(new[] { "-2501" }, refused.BrokenRules.Select(x => x.Code));

                // With it, the rules common to every save run: a name, a demand kind, the days shown.
                var entity = Entity(new Resources { Features = { "MRV" } });
                Assert.Same(criteria, entity.Add(criteria));
                // Add returns the same model; the codes are sorted because only the set matters,
                // and -2200 appears twice.
                Assert.Equal(new[] { "-2200", "-2200", "-2201", "-2600" }, entity.BrokenRules.Select(x => x.Code).OrderBy(x => x));
                // A save with broken rules sends nothing to the database.
                Assert.Empty(connection.Commands);

                criteria.Name = "My team";
                criteria.DaysToDisplay = 30;
                criteria.DemandTypeCriteria.Add(new DemandTypeCriteriaModel { DemandType = DemandType.ProjectTeam, Committed = true });
                // A status id of a single blank is what breaks -2206 below.
                var status = new IdentityModel<string> { Id = " " };
                criteria.ResourceRequestStatusCriteria.Criterias.Add(status);

                // The posted parts are checked with the save too.
                entity.Add(criteria);
                // Only -2206 remains, since the name, demand type and days fixed the common rules.
                Assert.Equal(new[] { "-2206" }, entity.BrokenRules.Select(x => x.Code));

                status.Id = "O";
                entity.Add(criteria);
                Assert.Empty(entity.BrokenRules);
                // Values is keyed without the @ and ignoring case, so "FilterId" finds the
                // insert's parameter.
                Assert.Contains(connection.Commands, c => c.Text.Contains("INSERT INTO [dbo].[RMVFilterEntity]") && Equals(c.Values["FilterId"], criteria.Id));

                // Executing the criteria fills the worksheet's items in the configured database.
                var ex = Record.Exception(() => entity.ExecuteCriteria(new DemandCriteriaArgs { ResourceId = Manager, Criteria = criteria }));
                Assert.True(TestContext.ReachedSqlServer(ex), ex?.ToString());
            }
            finally
            {
                // Restored whatever the assertions did, so the principal does not leak into other
                // tests.
                Thread.CurrentPrincipal = principal;
            }
        }

        [Fact]
        public void DemandQueriesNameTheWorksheetItemsByTheirCode()
        {
            var criteria = new DemandCriteriaModel();
            var projectTeam = new DemandTypeCriteriaModel { DemandType = DemandType.ProjectTeam };
            criteria.DemandTypeCriteria.Add(projectTeam);
            criteria.ResourceRequestStatusCriteria.Criterias.Add(new IdentityModel<string> { Id = "O'K" });
            var factory = new DemandQueryProviderFactory();
            // The first Create builds the queries for the chosen kinds, and the second builds the
            // provider over them, here with no features.
            var queries = factory.Create(new DemandQueriesArgs { Criteria = criteria, Features = new HashSet<string>() });
            var provider = factory.Create(new DemandQueryProviderArgs { Criteria = criteria, Features = new HashSet<string>(), DemandQueries = queries, WorkgroupSettings = new WorkgroupSettingsModel() });

            // The item table holds the kind's code, whichever of the kind's names ToString gives.
            var sql = provider.GetResourceRequestStatusFilterQuery(projectTeam);
            // Fragments are compared literally, so the double space in the generated text matters.
            Assert.Contains("WHERE di.EntityType =  'PRT'", sql);
            // The quote in O'K is doubled inside the NOT IN list.
            Assert.Contains("WHERE rr.Code NOT IN ('O''K')", sql);

            // No status chosen: nothing is filtered out.
            criteria.ResourceRequestStatusCriteria.Criterias.Clear();
            Assert.Equal(string.Empty, provider.GetResourceRequestStatusFilterQuery(projectTeam));

            // Without the access settings no access queries are added; a kind without a query is refused.
            Assert.Equal(string.Empty, provider.GetViewAclQuery(projectTeam));
            criteria.DemandTypeCriteria.Add(new DemandTypeCriteriaModel { DemandType = DemandType.ResourceLeveling });
            // ResourceLeveling has no query, so building the queries for the criteria now throws.
            Assert.Throws<InvalidEnumArgumentException>(() => factory.Create(new DemandQueriesArgs { Criteria = criteria, Features = new HashSet<string>() }));
        }

        [Fact]
        public void DemandViewDataGathersEachProvidersColumnsPerItem()
        {
            var first = Guid.NewGuid();
            var second = Guid.NewGuid();
            var subProviders = new SubProviders(first, second);
            // The fake offers CalendarEntry and Opportunity; the controller shares the same
            // SubProviders with the calendar and opportunity data providers.
            var executer = new DemandViewDataExecuter(
                new DemandKinds(DemandType.CalendarEntry, DemandType.Opportunity),
                new DemandViewDataController(new RecordingConnectionProvider(), subProviders, new IDemandViewDataProvider[] { new CalendarDataProvider(subProviders), new OpportunityDataProvider(subProviders) }));
            var calendar = new[] { new DemandViewColumnProviderModel { Entity = AlbezoEntity.ResourceCalendarEntry } };
            var view = new DemandViewModel(new[]
            {
                new DemandViewColumnModel { AliasName = "Location", EntityLevel = "Item", ColumnProviders = calendar },
                new DemandViewColumnModel { AliasName = "Reason", EntityLevel = "Item", ColumnProviders = calendar },
                new DemandViewColumnModel { AliasName = "Secret", EntityLevel = "Item", ColumnProviders = calendar, IsHidden = true }
            });
            // Two items whose ids match the rows the sub-provider returns.
            var items = new[] { new ResourceDemandModel { EntityId = first }, new ResourceDemandModel { EntityId = second } };

            var rows = executer.GetAsync(new Albezo.CommonServices.Framework.ExecutionContext { ResourceId = Manager }, view, items).GetAwaiter().GetResult().ToList();

            // One calendar sub-provider for the visible columns; its values land on their items.
            Assert.Equal(new[] { "Location,Reason" }, subProviders.Asked);
            // Rows are ordered first then second, and each row's attributes are ordered by key and
            // joined, giving "Location=Paris;Reason=Leave" for the first.
            Assert.Equal(new[] { "Location=Paris;Reason=Leave", "Location=Oslo;Reason=Leave" },
                rows.OrderBy(x => x.EntityId == second).Select(x => string.Join(";", x.Attributes.OrderBy(a => a.Key).Select(a => a.Key + "=" + a.Value))));

            // Nothing to show for: no work done.
            Assert.Empty(executer.GetAsync(new Albezo.CommonServices.Framework.ExecutionContext { ResourceId = Manager }, view, new ResourceDemandModel[0]).GetAwaiter().GetResult());
            // Still one entry: the empty call asked for no sub-provider.
            Assert.Single(subProviders.Asked);
        }

        [Fact]
        public void TheCalendarViewAccessDeletesOnlyCalendarRowsOutsideTheWorkgroups()
        {
            var criteria = new DemandCriteriaModel();
            var calendar = new DemandTypeCriteriaModel { DemandType = DemandType.Calendar };
            criteria.DemandTypeCriteria.Add(calendar);
            var factory = new DemandQueryProviderFactory();
            var queries = factory.Create(new DemandQueriesArgs { Criteria = criteria, Features = new HashSet<string>() });
            // ViewAccessRequired on the workgroup settings is what makes an access query appear
            // for the calendar kind.
            var provider = factory.Create(new DemandQueryProviderArgs { Criteria = criteria, Features = new HashSet<string>(), DemandQueries = queries, WorkgroupSettings = new WorkgroupSettingsModel { ViewAccessRequired = true } });

            // Without any calendar right, both the own and the other persons' branch stay under the type and workgroup filter.
            var sql = System.Text.RegularExpressions.Regex.Replace(provider.GetViewAclQuery(calendar), @"\s+", " ");
            Assert.Contains("WHERE di.EntityType = 'CAL' AND ac.WorkgroupId IS NULL AND ((0x00 = 0x00", sql);
            // The query has to end with the branch for rows of resources other than the caller.
            Assert.EndsWith("di.Resource_Name_Id <> @ResourceId));", sql);
        }

        [Fact]
        public void DemandViewsWithAHiddenColumnSaveAndColumnsWithoutALevelAreRefused()
        {
            var connection = new RecordingConnectionProvider();
            // Repository, view executer and group info all use the recording connection, and the
            // data executer has no kinds and no providers.
            var entity = new DemandViewEntity(new DemandViewRepository(connection),
                new DemandViewExecuter(connection, new DemandViewDataExecuter(new DemandKinds(), new DemandViewDataController(connection, new SubProviders(Guid.Empty, Guid.Empty), new IDemandViewDataProvider[0])), new DemandViewGroupInfoExecuter(connection)),
                new DemandViewValidator(new ErrorCodes(), new Resources { Features = { "MRV" } }, new ResourceSchedulingSettingsProvider()));
            // Kept in a variable so the test can clear its level later on the same view.
            var hidden = new DemandViewColumnModel { AliasName = "Comments", EntityLevel = "Item", DataType = "nvarchar", IsHidden = true };
            var view = new DemandViewModel(new[] { new DemandViewColumnModel { AliasName = "Name", EntityLevel = "Item", DataType = "nvarchar" }, hidden }) { Name = "Mine" };

            var principal = Thread.CurrentPrincipal;
            Thread.CurrentPrincipal = new GenericPrincipal(new GenericIdentity(Manager.ToString()), new string[0]);
            try
            {
                // A hidden column beside a visible one: the view is saved.
                entity.Add(new Albezo.CommonServices.Framework.ExecutionContext { ResourceId = Manager }, view);
                Assert.Empty(entity.BrokenRules);
                // The save reached the repository, which sent at least one command to the
                // recording connection.
                Assert.NotEmpty(connection.Commands);

                // A column without a level is an invalid value, not an exception.
                hidden.EntityLevel = null;
                entity.Add(new Albezo.CommonServices.Framework.ExecutionContext { ResourceId = Manager }, view);
                // -3009 is among the broken rules instead of an exception escaping Add.
                Assert.Contains("-3009", entity.BrokenRules.Select(x => x.Code));
            }
            finally
            {
                Thread.CurrentPrincipal = principal;
            }
        }

        [Fact]
        public void ItemsWithoutAnIdAreLeftOutOfTheWorksheetRefresh()
        {
            // A saved item has an id; the unsaved one keeps Guid.Empty, and both are of type PRT.
            var item = new ResourceDemandModel { EntityId = Guid.NewGuid(), Attributes = { { "ItemType", "PRT" } } };
            var unsaved = new ResourceDemandModel { Attributes = { { "ItemType", "PRT" } } };

            var sql = new QueryProvidersFactory().Create(new[] { item, unsaved }, new Albezo.CommonServices.Framework.ExecutionContext { ResourceId = Manager }).PreRefreshQuery;

            // Only the saved item's row is checked: its id and type quoted inside a VALUES clause.
            Assert.Contains($"VALUES ('{item.EntityId}','PRT') ", sql);
        }

        /// <summary>
        /// Returns the same fixed kinds whatever the execution context.
        /// </summary>
        private sealed class DemandKinds : IDemandViewDataExecuterRepository
        {
            private readonly DemandType[] _kinds;

            public DemandKinds(params DemandType[] kinds) => _kinds = kinds;

            public IEnumerable<DemandType> Get(IExecutionContext executionContext) => _kinds;
        }

        /// <summary>The provider columns' values of two calendar entries, in place of their queries.</summary>
        private sealed class SubProviders : IDemandViewSubProviderFactory, IDemandViewDataSubProvider
        {
            private readonly Guid _first;
            private readonly Guid _second;

            public SubProviders(Guid first, Guid second)
            {
                _first = first;
                _second = second;
            }

            /// <summary>
            /// One entry per Get call: the aliases of the columns it received, joined by commas.
            /// </summary>
            public List<string> Asked { get; } = new List<string>();

            /// <summary>
            /// Returns itself, so GetAsync gives the same two rows whichever entity, provider or
            /// kind is asked for.
            /// </summary>
            public IDemandViewDataSubProvider Get(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> columns, AlbezoEntity entity, DemandProvider provider, DemandType demandType)
            {
                Asked.Add(string.Join(",", columns.Select(x => x.AliasName)));
                return this;
            }

            /// <summary>
            /// The user-defined field path throws, so the test fails if any such columns are
            /// requested.
            /// </summary>
            public IDemandViewDataSubProvider Get(IExecutionContext executionContext, IEnumerable<DemandViewColumnModel> udfColumns, KeyValuePair<UDFEntity, Tuple<string, string>> udfEntity, IEnumerable<ResourceDemandModel> entities) => throw new NotSupportedException();

            public System.Threading.Tasks.Task<IEnumerable<ResourceDemandModel>> GetAsync() => System.Threading.Tasks.Task.FromResult<IEnumerable<ResourceDemandModel>>(new[]
            {
                new ResourceDemandModel { EntityId = _first, Attributes = { { "Location", "Paris" }, { "Reason", "Leave" } } },
                new ResourceDemandModel { EntityId = _second, Attributes = { { "Location", "Oslo" }, { "Reason", "Leave" } } }
            });
        }

        /// <summary>The caller's features and role, in place of the resource tables.</summary>
        private sealed class Resources : IResourceInformationRepository
        {
            /// <summary>
            /// Returned as the same list in each DTO, so features added through the initializer are
            /// what the validators see.
            /// </summary>
            public List<string> Features { get; } = new List<string>();

            /// <summary>
            /// Never a resource manager, so access rests on the features alone.
            /// </summary>
            public bool IsResourceManager(Guid resourceId) => false;

            public ResourceInformationDTO Get(Guid resourceId) => new ResourceInformationDTO { Features = Features };

            /// <summary>
            /// Every lookup overload but the e-mail one answers with the same DTO.
            /// </summary>
            public ResourceInformationDTO Get(Guid resourceId, bool getResourcePreferences = true) => Get(resourceId);

            public ResourceInformationDTO Get(Guid resourceId, Guid projectId) => Get(resourceId);

            public ResourceInformationDTO Get(string emailAddress) => throw new NotSupportedException();
        }

        /// <summary>
        /// Default settings for any resource or workgroup id.
        /// </summary>
        private sealed class WorksheetSettings : IResourceSchedulingWorksheetSettingsRepository
        {
            public WorkgroupSettingsModel GetByResourceId(Guid id) => new WorkgroupSettingsModel();

            public WorkgroupSettingsModel GetByWorkgroupId(Guid id) => new WorkgroupSettingsModel();
        }
    }

    /// <summary>The API error messages without the database: the code and a place for the field.</summary>
    internal sealed class ErrorCodes : IApiErrorCodes
    {
        /// <summary>
        /// Ignores the language and leaves {0} for the field name, so any code can be formatted
        /// without a lookup.
        /// </summary>
        public string GetMessage(int errorCode, string twoLetterISOLanguageName = null) => "error " + errorCode + " {0}";
    }
}
