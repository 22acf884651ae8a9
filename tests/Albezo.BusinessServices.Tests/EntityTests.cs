/*
 * Checks the CSLA business entities without a reachable database, and the class constructor
 * prepares the shared test context before every test. Availability and objective rules are driven
 * by setting properties and reading the broken rules, while project objectives and portfolio info
 * are built by FetchChild from in-memory DataTable rows wrapped in a CPSafeDataReader. Saves and
 * fetches that need the database are run under Record.Exception, and TestContext.ReachedSqlServer
 * decides from the exception whether the call got as far as SQL Server.
 */
using System;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.Budget;
using Albezo.BusinessServices.Calendar;
using Albezo.BusinessServices.Contact;
using Albezo.BusinessServices.Customer;
using Albezo.BusinessServices.Engagement;
using Albezo.BusinessServices.Expense;
using Albezo.BusinessServices.Invoice;
using Albezo.BusinessServices.Opportunity;
using Albezo.BusinessServices.Portfolio;
using Albezo.BusinessServices.Project;
using Albezo.BusinessServices.Request;
using Albezo.BusinessServices.Resource;
using Albezo.BusinessServices.ResourceRequest;
using Albezo.BusinessServices.Task;
using Albezo.CommonServices.BO.Data;
using Csla;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// The CSLA entities: their rules run before the database, and their fetches and saves go to SQL Server through
    /// CPUtilities.CreateDatabase (whose server does not answer here).
    /// </summary>
    public class EntityTests
    {
        public EntityTests()
        {
            // xUnit builds a new instance of the class for each test, so this runs before every
            // test.
            TestContext.Set();
        }

        [Fact]
        public void AvailabilityNeedsAResourceADescriptionAndAnEndNotBeforeItsStart()
        {
            var availability = AvailabilityEntity.NewAvailability();
            // A fresh availability has no resource, description or dates, so it starts out
            // invalid.
            Assert.False(availability.IsValid);

            availability.ResourceId = TestContext.User;
            availability.Description = "Conference";
            availability.FullDay = true;
            availability.ResourceAvailabilityDate = new SmartDate(new DateTime(2025, 6, 10));
            // The end date is one day before the start date (10 June to 9 June), so the date range
            // check fails.
            availability.EndDate = new SmartDate(new DateTime(2025, 6, 9));
            // The end before the start breaks the date range rule of both dates (page content 65021).
            Assert.Equal(2, availability.BrokenRulesCollection.Count(x => x.Description == "X-65021"));

            // Moving the end to 12 June puts it two days after the start, which clears the range
            // failure on both dates.
            availability.EndDate = new SmartDate(new DateTime(2025, 6, 12));
            Assert.DoesNotContain(availability.BrokenRulesCollection, x => x.Description == "X-65021");
            // The failure message joins every remaining broken rule description, so a failing run
            // shows which rule still holds.
            Assert.True(availability.IsValid, string.Join(" | ", availability.BrokenRulesCollection.Select(x => x.Description)));

            // The save first reads the resource's day conversion, which only the database holds: without it the
            // entry is not written.
            var ex = Record.Exception(() => availability.Save());
            // The null-conditional chain turns a missing exception or missing inner exception into
            // null, which IsType rejects, so the test fails instead of throwing a
            // NullReferenceException.
            Assert.IsType<System.Collections.Generic.KeyNotFoundException>(ex?.InnerException?.InnerException);
        }

        [Fact]
        public void AddingACompetitorTheProjectListHoldsUnlinkedMakesANewLinkedObjective()
        {
            CachedLookups.NoConfiguredMetadata("ProjectEntity");
            // The project gets a fresh id so the linked objective can be told apart from the row's
            // empty ProjectId.
            var project = new ProjectEntity { ProjectId = Guid.NewGuid() };
            var competitor = Guid.NewGuid();

            // The project's objectives as fetched: every live competitor, this one not linked (empty ProjectId).
            var rows = new DataTable();
            rows.Columns.Add("ObjectiveId", typeof(Guid));
            rows.Columns.Add("Name", typeof(string));
            rows.Columns.Add("ProjectId", typeof(Guid));
            rows.Columns.Add("PrimaryObj", typeof(bool));
            // The single competitor row has Guid.Empty as its ProjectId and false as PrimaryObj,
            // so it is listed but not yet linked to this project.
            rows.Rows.Add(competitor, "Rival Ltd", Guid.Empty, false);
            var objectives = DataPortal.FetchChild<ProjectObjectiveEntityList>(new CPSafeDataReader(rows.CreateDataReader()));
            ((Csla.Core.IEditableCollection)objectives).SetParent(project);

            // The element's id selects the competitor row, and Primary="1" is what the assertion
            // below sees as PrimaryObj being true.
            objectives.SetXml($"<root><e A=\"A\" id=\"{competitor}\" Primary=\"1\" /></root>");

            // The link is a new item of this project, so the save inserts it.
            var linked = objectives.FindItemByObjectiveId(competitor);
            Assert.True(linked.IsNew);
            // The tuple compares both values at once: the link took the parent's ProjectId and
            // became the primary objective.
            Assert.Equal((project.ProjectId, true), (linked.ProjectId, linked.PrimaryObj));
        }

        [Fact]
        public void PortfolioInfoTellsWhenAndByWhomItWasLastUpdated()
        {
            var updater = Guid.NewGuid();
            var rows = new DataTable();
            rows.Columns.Add("PortfolioId", typeof(Guid));
            rows.Columns.Add("Name", typeof(string));
            rows.Columns.Add("Description", typeof(string));
            rows.Columns.Add("CreatedOn", typeof(DateTime));
            rows.Columns.Add("CreatedBy", typeof(Guid));
            rows.Columns.Add("CreatedByName", typeof(string));
            rows.Columns.Add("CreatedByAlternateName", typeof(string));
            rows.Columns.Add("UpdatedOn", typeof(DateTime));
            rows.Columns.Add("UpdatedBy", typeof(Guid));
            rows.Columns.Add("UpdatedByName", typeof(string));
            rows.Columns.Add("UpdatedByAlternateName", typeof(string));
            // The creator and updater differ, and the created date is January while the updated
            // date is March, so a mix-up between the two sets of columns fails the asserts.
            rows.Rows.Add(Guid.NewGuid(), "Growth", "New markets", new DateTime(2025, 1, 6), TestContext.User, "Lee, Ann", "Ann Lee", new DateTime(2025, 3, 14), updater, "Roe, Sam", "Sam Roe");

            // Single also checks that the one row gave exactly one info item.
            var portfolio = DataPortal.FetchChild<PortfolioInfoList>(new CPSafeDataReader(rows.CreateDataReader())).Single();

            Assert.Equal(new DateTime(2025, 3, 14), portfolio.UpdatedOn.Date);
            // UpdatedBy's Id is nullable, so Value throws if the updater column was not read.
            Assert.Equal((updater, "Roe, Sam"), (portfolio.UpdatedBy.Id.Value, portfolio.UpdatedBy.Name));
        }

        [Fact]
        public void FetchesOfEveryAreaGoToSqlServer()
        {
            var id = Guid.NewGuid();
            // An empty invoice is created only to act as the owner whose additional items are
            // fetched.
            Action[] fetches =
            {
                () => EngagementEntity.GetEngagement(id),
                () => ProjectEntity.GetProject(id),
                () => TaskTreeEntity.GetTasksByProjectId(id),
                () => ResourceEntity.GetResource(id),
                () => InvoiceEntity.GetInvoice(id, true),
                () => OpportunityEntity.GetOpportunity(id),
                () => CustomerEntity.GetCustomer(id),
                () => ContactEntity.GetContact(id),
                () => BudgetEntity.GetBudget(id, false),
                () => RequestEntity.GetRequest(id),
                () => ExpenseReportEntity.GetExpenseReport(id),
                // An invoice's additional items, and whether a project's or a task's request is soft-booked.
                () => AdditionalItemsEntityList.GetList(InvoiceEntity.NewInvoice(Guid.Empty)),
                () => ResourceRequestCommand.IsSoftBooked(id, "PRJ"),
                () => ResourceRequestCommand.IsSoftBooked(id, "TSK")
            };

            foreach (var fetch in fetches)
            {
                var ex = Record.Exception(fetch);
                // The assert message holds the whole exception, or "no exception" when the call
                // returned, so a failing entry names its cause.
                Assert.True(TestContext.ReachedSqlServer(ex), ex?.ToString() ?? "no exception");
            }
        }
    }
}
