/*
 * Checks the rules of engagements, task assignments, requests, resources, budgets, budget fixed
 * fees and portfolio metrics on entities built by their factory methods, and the SQL produced for
 * empty portfolio criteria. Before each test, the constructor sets the test context and puts empty
 * metadata, titles and one caption in the shared cache. Each test breaks a rule by setting
 * properties, reads it through BrokenRules, then sets valid values and checks the rule is gone.
 */
using System;
using Albezo.BusinessServices.Budget;
using Albezo.BusinessServices.Engagement;
using Albezo.BusinessServices.Portfolio;
using Albezo.BusinessServices.Request;
using Albezo.BusinessServices.Resource;
using Albezo.BusinessServices.Task;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// The delivery areas' own rules, run on entities made through their factory methods (no SQL Server):
    /// engagements, task assignments, requests, resources and their passwords, budgets, portfolio metrics and criteria.
    /// </summary>
    public class DeliveryRulesTests
    {
        /// <summary>
        /// xUnit runs this before every test on a new instance, so each test starts from the same
        /// cache contents.
        /// </summary>
        public DeliveryRulesTests()
        {
            TestContext.Set();
            // Six entity names get empty configured metadata, so only the entities' own rules are
            // in play.
            CachedLookups.NoConfiguredMetadata("EngagementEntity", "TaskAssignmentEntity", "RequestEntity", "ResourceEntity", "BudgetEntity", "BudgetFixedFeeEntity");
            CachedLookups.Titles("Engagement", "Invoice", "Resource", "Customer", "Product", "Workgroup");
            // Caches one caption, item OpportunityType under the Opportunity title definition
            // type, captioned with its own name.
            CachedLookups.Captions("Opportunity", "OpportunityType");
        }

        [Fact]
        public void EngagementRefusesAContractEndBeforeItsStartAndANegativeAmount()
        {
            var engagement = EngagementEntity.NewEngagement();

            engagement.EffectiveDate = new SmartDate(new DateTime(2025, 7, 1));
            engagement.ContractEndDate = new SmartDate(new DateTime(2025, 6, 30));
            // The contract ends 30 June 2025, one day before its 1 July start.
            Assert.Contains("ContractEndDate:X-62260", BrokenRules.WithPropertiesOf(engagement));

            engagement.ContractAmount = -1m;
            // A negative amount breaks X-76074 while the date rule is still broken.
            Assert.Contains("ContractAmount:X-76074", BrokenRules.WithPropertiesOf(engagement));

            engagement.ContractEndDate = new SmartDate(new DateTime(2026, 6, 30));
            engagement.ContractAmount = 120000m;
            // An end a year later and a positive amount clear both properties.
            Assert.DoesNotContain("ContractEndDate", BrokenRules.PropertiesOf(engagement));
            Assert.DoesNotContain("ContractAmount", BrokenRules.PropertiesOf(engagement));
        }

        [Fact]
        public void TaskAssignmentRefusesAForecastFinishBeforeItsStartAndAPercentBeyondAHundred()
        {
            var assignment = TaskAssignmentEntity.NewTaskAssignment();

            assignment.ForecastStart = new SmartDate(new DateTime(2025, 3, 10));
            assignment.ForecastFinish = new SmartDate(new DateTime(2025, 3, 3));
            // The forecast finish, 3 March, falls a week before the 10 March start.
            Assert.Contains("ForecastFinish:X-91280", BrokenRules.WithPropertiesOf(assignment));

            assignment.PercentComplete = 150m;
            assignment.RemainingHours = 100000m;
            // 150 percent is over a hundred, and 100000 remaining hours is also reported as out of
            // range.
            Assert.Contains("PercentComplete", BrokenRules.PropertiesOf(assignment));
            Assert.Contains("RemainingHours", BrokenRules.PropertiesOf(assignment));

            assignment.PercentComplete = 40m;
            assignment.RemainingHours = 12m;
            assignment.ForecastFinish = new SmartDate(new DateTime(2025, 3, 20));
            // With all three corrected, no property is broken at all.
            Assert.Empty(BrokenRules.PropertiesOf(assignment));
        }

        [Fact]
        public void RequestRefusesNegativeHoursAndASuspendedProblemReport()
        {
            // A new request reads its defaults from SQL Server; a request template is the same entity made without them.
            RequestEntity request = RequestTemplateEntity.NewRequestTemplate(Guid.NewGuid());

            // Negative estimated hours break a rule on EstimatedHours.
            request.EstimatedHours = -4m;
            Assert.Contains("EstimatedHours", BrokenRules.PropertiesOf(request));

            // A problem report cannot be suspended, whichever of the two is set last.
            request.RequestType = new IdentityField<string>("PR", "Problem report");
            request.Suspend = 1;
            Assert.Contains("Suspend:X-60230", BrokenRules.WithPropertiesOf(request));

            request.Suspend = 0;
            request.EstimatedHours = 6m;
            // Clearing Suspend and giving positive hours removes both while the type is still a
            // problem report.
            Assert.DoesNotContain("Suspend", BrokenRules.PropertiesOf(request));
            Assert.DoesNotContain("EstimatedHours", BrokenRules.PropertiesOf(request));
        }

        [Fact]
        public void ResourcePasswordNeedsNoSpaceAndIsRequiredWithAnEmailAndItsDayConversionIsInBounds()
        {
            // Only this test caches server settings, and it does so before NewResource is called.
            CachedLookups.ServerSettings();
            var resource = ResourceEntity.NewResource();

            resource.WebPassword = "open sesame";
            // The space inside "open sesame" breaks X-64432.
            Assert.Contains("WebPassword:X-64432", BrokenRules.WithPropertiesOf(resource));

            // A resource with an e-mail address signs in on the web, so it needs a password.
            resource.EmailAddress = "pat@example.com";
            resource.WebPassword = string.Empty;
            // With an e-mail address set, an empty password breaks X-97502 instead.
            Assert.Contains("WebPassword:X-97502", BrokenRules.WithPropertiesOf(resource));

            resource.ConversionToDay = 0.5m;
            // 0.5 for the day conversion is out of bounds; 7.5 is inside.
            Assert.Contains("ConversionToDay:X-63061", BrokenRules.WithPropertiesOf(resource));

            resource.WebPassword = "opensesame";
            resource.ConversionToDay = 7.5m;
            Assert.DoesNotContain("WebPassword", BrokenRules.PropertiesOf(resource));
            Assert.DoesNotContain("ConversionToDay", BrokenRules.PropertiesOf(resource));
        }

        [Fact]
        public void BudgetNotAvailableToAllNeedsSomeoneToSeeItAndItsTotalsStartValid()
        {
            var budget = BudgetEntity.NewBudget(false);
            // A new budget has no broken properties.
            Assert.Empty(BrokenRules.PropertiesOf(budget));

            budget.AvailableToAll = false;
            // Turning AvailableToAll off while nobody is given to see the budget breaks X-95818;
            // turning it back on clears it.
            Assert.Contains("AvailableToAll:X-95818", BrokenRules.WithPropertiesOf(budget));

            budget.AvailableToAll = true;
            Assert.Empty(BrokenRules.PropertiesOf(budget));
        }

        [Fact]
        public void BudgetFixedFeeUsingRevenueRecognitionRulesNeedsARevenueMethod()
        {
            var fee = Budget.FixedFeeEntity.NewFixedFee(Guid.NewGuid(), Guid.NewGuid(), Guid.Empty);
            // Using revenue recognition rules without a revenue method breaks X-95498 on
            // UseRevRecRules.
            fee.UseRevRecRules = true;
            Assert.Contains("UseRevRecRules:X-95498", BrokenRules.WithPropertiesOf(fee));

            // Once a revenue method is set, the fee has no broken properties left.
            fee.RevenueMethod = new IdentityField<int?>(1, "Milestone");
            Assert.Empty(BrokenRules.PropertiesOf(fee));
        }

        [Fact]
        public void PortfolioMetricThresholdsMustDifferAndFollowTheSortOrder()
        {
            var metric = PortfolioMetricEntity.NewItem();
            // A new metric is already broken on PmRed with X-98828, before any threshold or sort
            // order is set.
            Assert.Contains("PmRed:X-98828", BrokenRules.WithPropertiesOf(metric));

            // Higher is better: red above green is backwards.
            metric.SortOrder = 1;
            metric.PmGreen = 80m;
            metric.PmRed = 90m;
            Assert.Contains("PmRed:X-98833", BrokenRules.WithPropertiesOf(metric));

            // Red at 50, below green at 80, is the right order when higher is better.
            metric.PmRed = 50m;
            Assert.DoesNotContain("PmRed", BrokenRules.PropertiesOf(metric));
        }

        [Fact]
        public void PortfolioCriteriaWithNothingChosenStillGiveAWhereCondition()
        {
            // All six criteria are null. The regex fails if the generated SQL ends in WHERE
            // followed by nothing but whitespace.
            var sql = PortfolioItemCriteriaSqlGeneratorCommand.GenerateSqlCriteriaPortfolio(null, null, null, null, null, null).ExecuteResult.GeneratedSql;
            Assert.DoesNotMatch(@"WHERE\s*$", sql);
        }
    }
}
