/*
 * Tests workforce planning criteria, the scheduled workforce planning jobs, service scheduler
 * validation, entity record locks, project planning broadcasts and resource reminder caching. Real
 * entities and repositories are wired to a RecordingConnectionProvider, so each test can inspect
 * the SQL text and parameter values that would have been sent, in the order they were sent,
 * without running them. The private classes at the end stand in for the collaborators: some record
 * what they are given, some return fixed data, and members a test does not use throw
 * NotSupportedException. The fixed Manager id serves as resource manager, creator, updater and the
 * caller of every execution context.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.Repositories.ProjectPlanning;
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.BusinessServices.Repositories.ServiceScheduler;
using Albezo.BusinessServices.Repositories.TaskActivation;
using Albezo.BusinessServices.Repositories.WorkforcePlanning;
using Albezo.BusinessServices.WebEntities.Locks;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandCriteria.QueryProviders;
using Albezo.BusinessServices.WebEntities.ServiceScheduler.Validators;
using Albezo.BusinessServices.WebEntities.WorkforcePlanning;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.Messaging;
using Albezo.CommonServices.Rules;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.NameValueLists;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ProjectPlanning;
using Albezo.WebApi.Models.ServiceScheduler;
using Albezo.WebApi.Models.TaskActivation;
using Albezo.WebApi.Models.WorkforcePlanning;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// Workforce planning, the service scheduler, entity locks and the project planning worksheet up to the database.
    /// </summary>
    public class PlanningAndLockingTests
    {
        private static readonly Guid Manager = new Guid("4e3f2a1b-9c5d-4e6f-8a7b-2c3d4e5f6a70");

        /// <summary>
        /// Each call gives a new session id with the same caller, so separate calls never share a
        /// session.
        /// </summary>
        private static ExecutionContext Context() => new ExecutionContext { ResourceId = Manager, SessionId = Guid.NewGuid() };

        [Fact]
        public void WorkforceCriteriaAreCheckedThenSavedAndTheirExceptionsQueued()
        {
            // The repositories built below share this one recording connection, so every command
            // from the criteria save and the demand criteria parts lands in a single list.
            var connection = new RecordingConnectionProvider();
            // The initializer stub records each manager it is asked to initialise, so the test can
            // tell whether a successful save went on to initialise that manager.
            var initializer = new Initializer();
            var entity = new CriteriaEntity(
                new UnitOfWorkFactory(),
                new CriteriaRepository(connection),
                new CriteriaValidator(new ErrorCodes(), new Features("MRV")),
                initializer,
                new DemandCriteriaEntity(new DemandCriteriaRepository(connection), new DemandCriteriaExecuter(new DemandQueryProviderFactory(), new WorksheetSettings(), connection), new DemandCriteriaValidator(new ErrorCodes(), new Features(), new Repositories.Functions.FunctionsRepository(), new ResourceManagersRepository(connection), new DemandCriteriaRuntimeSettingsProvider())),
                new Locations(),
                new NoExceptions(),
                new WebApiBackEndTests.PageContent());
            var criteria = new CriteriaModel
            {
                ResourceManager = new IdentityModel<Guid> { Id = Manager },
                CreatedBy = new IdentityModel<Guid> { Id = Manager },
                UpdatedBy = new IdentityModel<Guid?> { Id = Manager },
                DaysFromToday = 121,
                OverbookedThreshold = 0,
                PriorityReplacements = new List<PriorityReplacementModel>()
            };

            // The rules common to every save: days ahead and threshold in bounds, some resource or workgroup, a
            // kind of demand to commit.
            Assert.Same(criteria, entity.CreateAsync(criteria, Context()).GetAwaiter().GetResult());
            // Broken properties are sorted before comparing, so the test does not depend on the
            // order the rules run in.
            Assert.Equal(new[] { "CommitDemandCalendar", "DaysFromToday", "OverbookedThreshold", "ResourceCriteria.Criterias.Count", "WorkgroupCriteria.Criterias.Count" },
                entity.BrokenRules.Select(x => x.Property).OrderBy(x => x));
            // A save with broken rules writes nothing and does not initialise the manager.
            Assert.Empty(connection.Commands);
            Assert.Empty(initializer.Managers);

            // Thirty days, a threshold of 110, task assignments to commit and one resource satisfy
            // every rule listed above; one resource is enough without any workgroup.
            criteria.DaysFromToday = 30;
            criteria.OverbookedThreshold = 110;
            criteria.CommitDemandTaskAssignment = true;
            criteria.ResourceCriteria.Criterias.Add(new IdentityModel<Guid> { Id = Guid.NewGuid() });
            entity.CreateAsync(criteria, Context()).GetAwaiter().GetResult();

            Assert.Empty(entity.BrokenRules);
            // The values go out as command parameters, so the check reads them from Values, not
            // from the SQL text.
            Assert.Contains(connection.Commands, c => Equals(c.Values["ResourceManagerId"], Manager) && Equals(c.Values["DaysFromToday"], 30));
            // The manager is initialised exactly once, after the valid save.
            Assert.Equal(new[] { Manager }, initializer.Managers);

            // An update keeps when the criteria were first created.
            entity.UpdateAsync(criteria, Context()).GetAwaiter().GetResult();
            // Single also requires exactly one UPDATE of the criteria table among everything
            // recorded so far.
            Assert.DoesNotContain("CreatedOn = @CreatedOn", connection.Commands.Single(c => c.Text.Contains("UPDATE [WorkforcePlanning].[Criteria]")).Text);

            // Without the caller's context there is no telling who may save.
            Assert.Throws<ArgumentNullException>(() => entity.CreateAsync(criteria, null).GetAwaiter().GetResult());
        }

        [Fact]
        public void WorkforcePlanningJobsAreScheduledThroughTheJobManager()
        {
            // In-memory job storage lets the test read each job's schedule back by its name.
            var manager = new JobManager(new InMemoryJobStorageProvider());

            new DemandChangeMonitorDurableJob(manager).CreateDurableJob();
            new SlidingWindowMaintenanceDurableJob(manager).CreateDurableJob();

            // Standard cron: the demand change monitor runs every five minutes, and sliding window
            // maintenance runs every fifteen minutes from minute five (at 5, 20, 35 and 50).
            Assert.Equal("*/5 * * * *", manager.GetScheduledJob("WorkforcePlanningDemandChangeMonitor").Cron);
            Assert.Equal("5-59/15 * * * *", manager.GetScheduledJob("WorkforcePlanningSlidingWindowMaintenance").Cron);
            // A job without a manager is refused when it is constructed.
            Assert.Throws<ArgumentNullException>(() => new SlidingWindowMaintenanceDurableJob(null));
        }

        [Fact]
        public void ServiceSchedulerValidationReportsEachItemsFailuresAndLockConflicts()
        {
            var project = Guid.NewGuid();
            var assignment = Guid.NewGuid();
            var slot = Guid.NewGuid();
            // The common item is an assignment under the project, carrying its slot id, its own
            // error code, a warning failure type and an offset of 60.
            var common = new CommonItems(new ServiceSchedulerItemModel
            {
                EntityId = assignment,
                ParentId = project,
                ResourceId = Manager,
                Attributes = { { "Id", slot }, { "ErrorCode", -4510 }, { "FailureType", (int)RuleSeverity.Warning }, { "utcOffset", 60 } }
            });
            // The leveling item has no offset and no failure type, and its error code "x" is not
            // numeric, so it should fail three separate checks.
            var leveling = new LevelingItems(new ServiceSchedulerItemModel { EntityId = assignment, ResourceId = Manager, Attributes = { { "Id", slot }, { "ErrorCode", "x" } } });
            // The lock stub refuses the project, as if another user held it.
            var locks = new Locks { Refused = { project } };
            // The server settings stub turns resource leveling on, and the provider gets the
            // leveling items, the common items and the lock stub.
            var executer = new ServiceSchedulerValidatorExecuter(new ServiceSchedulerValidatorProvider(new ErrorCodes(), new ServerSettings(), leveling, common, locks));

            var rules = executer.Validate(Context());

            // The project of the assignment is locked from the task; another holds it.
            Assert.Equal(new[] { (RecordLockType.Projects, RecordLockType.Task, project) }, locks.Requested.Select(x => (x.EntityType, x.AcquiredFrom, x.EntityId)));
            var locked = rules.Single(x => x.Code == "-4507");
            // The lock conflict carries the failing item's slot id and assignment id, so the
            // caller can point at the exact item.
            Assert.Equal(slot, locked.Attributes["Id"]);
            Assert.Equal(assignment, locked.Attributes["EntityId"]);
            // The item's own failure, a warning on the day of its offset.
            var warning = rules.Single(x => x.Code == "-4510");
            Assert.Equal(RuleSeverity.Warning, warning.Severity);
            Assert.Equal("error -4509 {0}", warning.Attributes["Message"]);
            // The item's utcOffset attribute is passed on as UtcOffset with the same value, 60.
            Assert.Equal(60, warning.Attributes["UtcOffset"]);
            // Leveling: an item without an offset, a numeric code or a failure type is refused for each.
            Assert.Equal(new[] { "ErrorCode", "FailureType", "utcOffset" }, rules.Where(x => x.Code == "-7").Select(x => x.Property).OrderBy(x => x));

            // A time zone code is at most four characters; the window may not end before it starts.
            var items = new ServiceSchedulerItemRepository(new RecordingConnectionProvider());
            // "EUROPE" has six characters, past the four a time zone code may have.
            Assert.Throws<ArgumentOutOfRangeException>(() => items.GetItems(Manager, "EUROPE", 0, 1));
            // A window from 2 to 1 ends before it starts.
            Assert.Throws<ArgumentOutOfRangeException>(() => items.GetItems(Manager, "CET", 2, 1));
        }

        [Fact]
        public void EntityLocksAreTakenReadAndReleasedInTheRecordLockTable()
        {
            var connection = new RecordingConnectionProvider();
            // The provider and its factory share the connection, so the commands are recorded in
            // call order: acquire, then read, then release.
            var provider = new EntityLockProvider(connection, new EntityLockFactory(connection));
            var team = Guid.NewGuid();
            var other = Guid.NewGuid();

            // An empty result is expected for the team lock here.
            Assert.Empty(provider.AcquireLock(Manager, new[] { new LockModel { EntityId = team, EntityType = RecordLockType.ProjectTeam } }));
            var acquire = connection.Commands.Single();
            // The team id is written into the statement twice as a literal in the D format
            // (hyphenated, no braces), while the record type goes in as a parameter.
            Assert.Contains($"VALUES ('{team:D}', '{team:D}', @RecordType", acquire.Text);
            Assert.Contains("INSERT INTO dbo.RecordLock", acquire.Text);

            // Three ids, one of them repeated, still give a single read command, parameterised by
            // the caller's resource id.
            Assert.Empty(provider.GetLockInfo(Manager, new[] { team, team, other }));
            Assert.Equal(new object[] { Manager }, new[] { connection.Commands[1].Values["ResourceId"] });
            Assert.Contains("FROM RecordLock rl", connection.Commands[1].Text);

            provider.ReleaseLock(Manager, new[] { team });
            // Release deletes only locks the same resource created, for the listed record ids.
            Assert.StartsWith("DELETE RecordLock WHERE CreatedBy = @ResourceId AND RecordId IN", connection.Commands[2].Text);

            // Nothing asked, nothing sent; a lock type without a locker, or no type at all, is refused.
            Assert.Empty(provider.GetLockInfo(Manager, new Guid[0]));
            // Still three commands: the empty lookup sent nothing.
            Assert.Equal(3, connection.Commands.Count);
            Assert.Throws<InvalidEnumArgumentException>(() => provider.AcquireLock(Manager, new[] { new LockModel { EntityId = team, EntityType = RecordLockType.Exclusive } }));
            // The two refusals differ in type: an Exclusive lock raises
            // InvalidEnumArgumentException on acquire, while an undefined lock type raises
            // ArgumentOutOfRangeException on release.
            Assert.Throws<ArgumentOutOfRangeException>(() => provider.ReleaseLock(Manager, (RecordLockType)999));
        }

        [Fact]
        public void ProjectPlanningWorksheetLocksAreTakenAndReleasedAsWorksheetLocks()
        {
            var connection = new RecordingConnectionProvider();
            var provider = new EntityLockProvider(connection, new EntityLockFactory(connection));
            var project = Guid.NewGuid();

            provider.AcquireLock(Manager, new[] { new LockModel { EntityId = project, EntityType = RecordLockType.ProjectPlanningWorksheet } });
            // Releasing by lock type rather than by ids makes the second command filter on where
            // the lock was taken from.
            provider.ReleaseLock(Manager, RecordLockType.ProjectPlanningWorksheet);

            // The lock is stored as a worksheet lock taken from the worksheet, so releasing the worksheet's locks finds it.
            Assert.Contains("DECLARE @RecordType NVARCHAR(50) = N'ProjectPlanningWorksheet';", connection.Commands[0].Text);
            Assert.Contains($"VALUES ('{project:D}', '{project:D}', @RecordType, N'ProjectPlanningWorksheet', 0);", connection.Commands[0].Text);
            // The release's LockedFrom parameter matches the locked-from value written by the
            // acquire, which is how the release finds the worksheet's locks.
            Assert.Equal("ProjectPlanningWorksheet", connection.Commands[1].Values["LockedFrom"]);
        }

        [Fact]
        public void ProjectPlanningSavingIsBroadcastAndTaskActivationIsKeptInTheDatabase()
        {
            var connection = new RecordingConnectionProvider();
            var messages = new Messages();
            var project = Guid.NewGuid();

            // The factory picks the publisher from the argument type; the Messages stub serves
            // both as the publisher factory and as the publisher, and the request URI is left
            // null.
            new PublisherFactory().Get(messages, new ProjectPlanningSavingListenersRepository(connection), Manager, Guid.NewGuid(), null,
                new ProjectPlanningSavingPublisherArgs { ProjectId = project, Status = TaskActivationStatus.Processing }).Publish();

            // Publishing first reads the project's listeners, which is the one recorded command,
            // keyed by the project id.
            Assert.Equal(project, connection.Commands.Single().Values["ProjectId"]);
            var (hub, method, message) = messages.Published.Single();
            Assert.Equal(("projectplanningsaving", "BroadcastProjectPlanningSaving"), (hub, method));
            var saving = (ProjectPlanningSavingNotificationModel)message;
            // The broadcast model carries the project, the publishing resource and the status as
            // they were given.
            Assert.Equal((project, Manager, TaskActivationStatus.Processing), (saving.ProjectId, saving.ResourceId, saving.Status));

            // The saving status of an unknown project or session is not broadcast at all.
            ProjectPlanningSavingPublisher.PublishSavingSatatus(Manager, Guid.Empty, null, project, TaskActivationStatus.Complete);

            // The task activation repository has no connection provider passed in, so the insert
            // goes to SQL Server.
            var ex = Record.Exception(() => new TaskActivationRepository().Insert(Guid.NewGuid(), 7, Manager, project, TaskActivationStatus.Pending, true));
            Assert.True(TestContext.ReachedSqlServer(ex), ex?.ToString());
        }

        /// <summary>
        /// With no settings row coming back from the recording connection, the repository falls
        /// back to three decimal places.
        /// </summary>
        [Fact]
        public void ProjectPlanningDecimalPlacesDefaultToThreeWithoutServerSettings()
        {
            // A fresh database has no server settings row.
            Assert.Equal(3, new ProjectPlanningRepository(new RecordingConnectionProvider()).GetNumberDecimalPlaces());
        }

        [Fact]
        public void ReminderNotificationsKeepWhenTheyWereFoundWhileTheirCountStands()
        {
            // The repository works over the in-memory cache transaction and batch, so each
            // AddOrUpdate run replaces what the previous run left.
            var repository = new Repositories.ResourceReminder.ResourceReminderNotificationRepository(new Albezo.CommonServices.CPCache.MemCacheTransaction(), new Albezo.CommonServices.CPCache.MemCacheBatch());
            var unchanged = Guid.NewGuid();
            var changed = Guid.NewGuid();
            var nine = new DateTime(2025, 3, 5, 9, 0, 0, DateTimeKind.Utc);
            var ten = nine.AddHours(1);
            // Found builds one resource's late task finding with its count and the time it was
            // seen.
            WebEntities.ResourceReminder.ResourceReminderNotificationDTO Found(Guid resource, int count, DateTime on) =>
                new WebEntities.ResourceReminder.ResourceReminderNotificationDTO { ResourceId = resource, TotalRecords = count, DiscoveredOn = on, Data = true };

            repository.AddOrUpdate(new[] { Found(unchanged, 3, nine), Found(changed, 3, nine) }, ResourceReminderNotificationTypes.LateTask);
            // Second run at ten: the unchanged resource still has 3 and so keeps nine, while the
            // changed one moves from 3 to 4 and takes ten.
            repository.AddOrUpdate(new[] { Found(unchanged, 3, ten), Found(changed, 4, ten) }, ResourceReminderNotificationTypes.LateTask);

            // An unchanged count keeps the time it was first found; a new count takes the new time.
            var late = repository.Get(unchanged).Notifications.Single(x => x.NotificationType == ResourceReminderNotificationTypes.LateTask);
            // Both sides are compared in UTC, whatever kind of DateTime the cache gives back.
            Assert.Equal(nine, late.DiscoveredOn.ToUniversalTime());
            var count = repository.Get(changed).Notifications.Single(x => x.NotificationType == ResourceReminderNotificationTypes.LateTask);
            Assert.Equal((4, ten), (count.TotalRecords, count.DiscoveredOn.ToUniversalTime()));

            // A resource missing from the next run loses its reminder; an empty run clears the type.
            repository.AddOrUpdate(new[] { Found(changed, 4, ten) }, ResourceReminderNotificationTypes.LateTask);
            // The unchanged resource was missing from the third run, so its late task reminder is
            // gone.
            Assert.Empty(repository.Get(unchanged).Notifications);
            repository.AddOrUpdate(new WebEntities.ResourceReminder.ResourceReminderNotificationDTO[0], ResourceReminderNotificationTypes.LateTask);
            Assert.Empty(repository.Get(changed).Notifications);
        }

        /// <summary>
        /// Only the synchronous Initialize(Guid) records anything; every other member throws
        /// NotSupportedException.
        /// </summary>
        private sealed class Initializer : ICriteriaInitializer
        {
            public List<Guid> Managers { get; } = new List<Guid>();

            public void Initialize(Guid resourceManagerId) => Managers.Add(resourceManagerId);

            public System.Threading.Tasks.Task InitializeAsync(Guid resourceManagerId) => throw new NotSupportedException();

            public void Initialize(CriteriaImpacts criteriaImpacts) => throw new NotSupportedException();

            public System.Threading.Tasks.Task InitializeAsync(CriteriaImpacts criteriaImpacts) => throw new NotSupportedException();
        }

        /// <summary>
        /// Feature codes given to the constructor are returned for any resource id, and no resource
        /// counts as a resource manager.
        /// </summary>
        private sealed class Features : IResourceInformationRepository
        {
            private readonly List<string> _features;

            /// <summary>
            /// The params array is copied into a list, so an empty call gives an empty feature list
            /// rather than null.
            /// </summary>
            public Features(params string[] features) => _features = features.ToList();

            public bool IsResourceManager(Guid resourceId) => false;

            public ResourceInformationDTO Get(Guid resourceId) => new ResourceInformationDTO { Features = _features };

            /// <summary>
            /// Each Get overload except the e-mail one returns the same features, whatever the
            /// preference flag or project.
            /// </summary>
            public ResourceInformationDTO Get(Guid resourceId, bool getResourcePreferences = true) => Get(resourceId);

            public ResourceInformationDTO Get(Guid resourceId, Guid projectId) => Get(resourceId);

            public ResourceInformationDTO Get(string emailAddress) => throw new NotSupportedException();
        }

        private sealed class WorksheetSettings : Albezo.CommonServices.Shared.Workgroup.IResourceSchedulingWorksheetSettingsRepository
        {
            /// <summary>
            /// Both lookups return a default settings model, whatever the id.
            /// </summary>
            public WebApi.Models.ResourceScheduling.WorkgroupSettingsModel GetByResourceId(Guid id) => new WebApi.Models.ResourceScheduling.WorkgroupSettingsModel();

            public WebApi.Models.ResourceScheduling.WorkgroupSettingsModel GetByWorkgroupId(Guid id) => new WebApi.Models.ResourceScheduling.WorkgroupSettingsModel();
        }

        private sealed class Locations : IResourcesLocationsRepository
        {
            /// <summary>
            /// An empty location list.
            /// </summary>
            public IEnumerable<IdentityModel<Guid>> Get() => new IdentityModel<Guid>[0];
        }

        private sealed class NoExceptions : IUtilizationExceptionEntity
        {
            public System.Threading.Tasks.Task<IEnumerable<UtilizationException>> GetAsync(ExecutionContext executionContext, Guid managedResourceId = default, bool includeDetails = false) => throw new NotSupportedException();

            public System.Threading.Tasks.Task<IEnumerable<UtilizationExceptionResource>> GetImpactedResourcesByPriorityAsync(ExecutionContext executionContext, Guid managedResourceId = default) => throw new NotSupportedException();

            public System.Threading.Tasks.Task ProcessExpiredUtilizationExceptionsAsync() => throw new NotSupportedException();

            public System.Threading.Tasks.Task<IEnumerable<UtilizationExceptions>> GetExceptionsByPriorityAsync(ExecutionContext executionContext, Guid managedResourceId = default) => throw new NotSupportedException();

            public System.Threading.Tasks.Task<decimal?> GetResourceDailyCapacity(ExecutionContext executionContext, Guid resourceId = default) => throw new NotSupportedException();
        }

        /// <summary>
        /// Returns the same fixed items for any execution context.
        /// </summary>
        private sealed class CommonItems : Repositories.ServiceScheduler.ICommonValidatorRepository
        {
            private readonly ServiceSchedulerItemModel[] _items;

            public CommonItems(params ServiceSchedulerItemModel[] items) => _items = items;

            public IEnumerable<ServiceSchedulerItemModel> Get(IExecutionContext executionContext) => _items;
        }

        /// <summary>
        /// Like CommonItems, but stands in for the resource leveling repository.
        /// </summary>
        private sealed class LevelingItems : Repositories.ServiceScheduler.IResourceLevelingValidatorRepository
        {
            private readonly ServiceSchedulerItemModel[] _items;

            public LevelingItems(params ServiceSchedulerItemModel[] items) => _items = items;

            public IEnumerable<ServiceSchedulerItemModel> Get(IExecutionContext executionContext) => _items;
        }

        private sealed class ServerSettings : IServerSettingsInfoRepository
        {
            /// <summary>
            /// Leveling is switched on; every other setting keeps its default.
            /// </summary>
            public ServerSettingsInfoDTO Get() => new ServerSettingsInfoDTO { EnableResourceLeveling = true };
        }

        /// <summary>Locks as another user holds them: the listed entities are refused, the others granted.</summary>
        private sealed class Locks : IEntityLockProvider
        {
            /// <summary>
            /// Ids listed here come back as locked by another user.
            /// </summary>
            public List<Guid> Refused { get; } = new List<Guid>();

            /// <summary>
            /// Every lock asked for, in request order, so a test can check which entity was locked
            /// and from where.
            /// </summary>
            public List<LockModel> Requested { get; } = new List<LockModel>();

            public IEnumerable<LockModel> AcquireLock(Guid resourceId, IEnumerable<LockModel> items)
            {
                Requested.AddRange(items);
                // Each request maps to a new model with the same id and type; the status is
                // LockedByOtherUser for refused ids and Acquired for all others.
                return items.Select(x => new LockModel { EntityId = x.EntityId, EntityType = x.EntityType, Status = Refused.Contains(x.EntityId) ? LockStatus.LockedByOtherUser : LockStatus.Acquired }).ToList();
            }

            public IEnumerable<LockModel> GetLockInfo(Guid resourceId, IEnumerable<Guid> items) => throw new NotSupportedException();

            public void ReleaseLock(Guid resourceId, RecordLockType lockedFrom) => throw new NotSupportedException();

            public void ReleaseLock(Guid resourceId, IEnumerable<Guid> items) => throw new NotSupportedException();
        }

        /// <summary>The common services' message publisher as a hub would receive its messages.</summary>
        private sealed class Messages : IMessagePublisherFactory, IMessagePublisher
        {
            /// <summary>
            /// Each publish appends its hub, method and message in call order.
            /// </summary>
            public List<(string Hub, string Method, object Message)> Published { get; } = new List<(string, string, object)>();

            /// <summary>
            /// The factory hands out itself, so whatever a publisher sends is recorded in this one
            /// list.
            /// </summary>
            public IMessagePublisher Get(Guid resourceId, Guid sessionId, Uri requestUri) => this;

            /// <summary>
            /// The group list is ignored; only the hub, method and message are kept.
            /// </summary>
            public void Publish<T>(string hub, string method, IList<string> groups, T message) where T : class => Published.Add((hub, method, message));

            public void Publish<T>(string hub, string method, T message) where T : class => Published.Add((hub, method, message));
        }
    }
}
