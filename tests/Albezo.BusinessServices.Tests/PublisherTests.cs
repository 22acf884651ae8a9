/*
 * Drives PublisherFactory with a fake listener repository and a recording factory, then inspects
 * the messages recorded. Each listener row links a demand id to a resource, with a flag marking a
 * dependency. The publisher looks up the rows for the changed entities and builds one list of
 * notifications for each resource except the publisher's own. RecordingPublisherFactory returns
 * itself as the publisher. As a result, every Publish call from both Get calls in the test lands
 * in one shared Published list, which is why the second scenario still counts a single message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.Repositories.ResourceScheduling;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Messaging;
using Albezo.WebApi.Models.ResourceScheduling;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// Demand changes are handed to the common services' message publisher, one list per listening resource, on the
    /// resource scheduling worksheet's hub.
    /// </summary>
    public class PublisherTests
    {
        /// <summary>
        /// Fixed ids so the assertions can name each resource and demand.
        /// </summary>
        private static readonly Guid Me = new Guid("1b6f0c2e-5a7d-4e80-9c31-0d2a4b6e8f31");
        private static readonly Guid Colleague = new Guid("1b6f0c2e-5a7d-4e80-9c31-0d2a4b6e8f32");
        private static readonly Guid Assignment = new Guid("1b6f0c2e-5a7d-4e80-9c31-0d2a4b6e8f33");
        private static readonly Guid Team = new Guid("1b6f0c2e-5a7d-4e80-9c31-0d2a4b6e8f34");

        [Fact]
        public void DemandChangesReachEachListenerThroughTheMessagePublisher()
        {
            var factory = new RecordingPublisherFactory();
            // Me and Colleague both listen to Assignment directly, and Colleague listens to Team
            // only as a dependency.
            var listeners = new Listeners((Assignment, Me, false), (Assignment, Colleague, false), (Team, Colleague, true));
            var changes = new[]
            {
                new DemandChangePublisherArgs { EntityId = Assignment, DemandType = DemandType.TaskAssignment, ChangeType = ChangeType.Update, UpdatedBy = Me },
                new DemandChangePublisherArgs { EntityId = Team, DemandType = DemandType.ProjectTeam, ChangeType = ChangeType.Delete, UpdatedBy = Me }
            };

            // The kind of repository passed decides which publisher is built; an unrecognised one
            // throws, as the last assertion shows.
            new PublisherFactory().Get(factory, listeners, Me, Guid.NewGuid(), new Uri("http://127.0.0.1/Albezo/"), changes).Publish(true);

            // Single demands that both changes travelled in one message.
            var message = factory.Published.Single();
            Assert.Equal(("resourceschedulingworksheet", "BroadcastDemandChanges"), (message.Hub, message.Method));
            var byResource = (IDictionary<Guid, List<DemandChangeNotificationModel>>)message.Message;
            // The publisher's own resource is left out; the colleague hears of both, the team only as a dependency.
            Assert.Equal(new[] { Colleague }, byResource.Keys);
            // Ordering on x.Item1 == Team puts the Assignment entry first, because false sorts
            // before true.
            Assert.Equal(new[] { (Assignment, ChangeType.Update, false), (Team, ChangeType.Delete, true) },
                byResource[Colleague].Select(x => (x.EntityId, x.ChangeType, x.IsDependency)).OrderBy(x => x.Item1 == Team));

            // Nobody else listens: nothing is sent.
            new PublisherFactory().Get(factory, new Listeners((Assignment, Me, false)), Me, Guid.NewGuid(), null, changes).Publish(true);
            // Still one message: in the second call only the publisher listened, so nothing was
            // sent.
            Assert.Single(factory.Published);
            Assert.Throws<NotSupportedException>(() => new PublisherFactory().Get(factory, new Unknown(), Me, Guid.NewGuid(), null, changes));
        }

        /// <summary>
        /// Returns the rows whose demand id is among the ids asked for, in the order they were
        /// given.
        /// </summary>
        private sealed class Listeners : IDemandChangeListenersRepository
        {
            private readonly (Guid DemandId, Guid ResourceId, bool IsDependency)[] _rows;

            public Listeners(params (Guid DemandId, Guid ResourceId, bool IsDependency)[] rows)
            {
                _rows = rows;
            }

            public IEnumerable<(Guid DemandId, Guid ResourceId, bool IsDependency)> Get(IEnumerable<Guid> entityId)
            {
                return _rows.Where(x => entityId.Contains(x.DemandId));
            }
        }

        /// <summary>
        /// Implements nothing beyond the interface, so the factory has no publisher for it.
        /// </summary>
        private sealed class Unknown : IPublisherRepository
        {
        }

        /// <summary>
        /// Serves as both factory and publisher: Get ignores the resource, session and URI and
        /// hands back this instance.
        /// </summary>
        private sealed class RecordingPublisherFactory : IMessagePublisherFactory, IMessagePublisher
        {
            public List<(string Hub, string Method, object Message)> Published { get; } = new List<(string, string, object)>();

            public IMessagePublisher Get(Guid resourceId, Guid sessionId, Uri requestUri)
            {
                return this;
            }

            /// <summary>
            /// The group list is dropped; only hub, method and message are kept.
            /// </summary>
            public void Publish<T>(string hub, string method, IList<string> groups, T message) where T : class
            {
                Published.Add((hub, method, message));
            }

            public void Publish<T>(string hub, string method, T message) where T : class
            {
                Published.Add((hub, method, message));
            }
        }
    }
}
