/*
 * Checks the rules of customers, contacts, campaigns, competitors and opportunity fixed fees on
 * entities built by their factory methods. Before each test, the constructor sets the test context
 * and fills the shared cache with empty metadata and titles. Each test then changes properties and
 * reads the resulting broken rules through BrokenRules, either as descriptions or as
 * property:description pairs. Object-level rules are re-run by calling SetMetaDataCheck.
 */
using System;
using Albezo.BusinessServices.Campaign;
using Albezo.BusinessServices.Competitor;
using Albezo.BusinessServices.Contact;
using Albezo.BusinessServices.Customer;
using WrkFixedFeesEntity = Albezo.BusinessServices.Opportunity.WrkFixedFeesEntity;
using Albezo.CommonServices.BO;
using Csla;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// The customer-facing areas' own rules, run on entities made through their factory methods (no SQL Server):
    /// customers, contacts, campaigns, competitors and the opportunity worksheet.
    /// </summary>
    public class CrmRulesTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so this cache setup is repeated before every
        /// test, ahead of any factory call.
        /// </summary>
        public CrmRulesTests()
        {
            TestContext.Set();
            CachedLookups.NoConfiguredMetadata("CustomerEntity", "ContactEntity", "WrkFixedFeesEntity");
            CachedLookups.Titles("Customer", "Contact", "Opportunity");
        }

        [Fact]
        public void CustomerTaxExemptionNeedsItsId()
        {
            // Only the customer test puts this caption list, and it does so before NewCustomer is
            // called.
            CachedLookups.CaptionList("address", "Street", "Suite", "Building");
            var customer = CustomerEntity.NewCustomer();
            // A new customer is not tax exempt, so the rule is absent from the start.
            Assert.DoesNotContain("X-93812", BrokenRules.Of(customer));

            // The object rules run again when the caller sets the metadata check, as the API does before saving.
            customer.TaxExempt = true;
            // A whitespace-only id counts as missing.
            customer.TaxExemptID = "  ";
            customer.SetMetaDataCheck(CPMetadataCheck.CheckAll);
            Assert.Contains("X-93812", BrokenRules.Of(customer));
            // While that rule is broken, the customer cannot be saved.
            Assert.False(customer.IsSavable);

            customer.TaxExemptID = "EX-4471";
            customer.SetMetaDataCheck(CPMetadataCheck.CheckAll);
            Assert.DoesNotContain("X-93812", BrokenRules.Of(customer));
        }

        [Fact]
        public void ContactEmailMustBeAnAddressAndNamesKeepTheirLength()
        {
            var contact = ContactEntity.NewContact();
            // On failure, the broken rule descriptions joined by " | " explain why.
            Assert.True(contact.IsValid, string.Join(" | ", BrokenRules.Of(contact)));

            contact.Email1 = "jane.doe(at)example";
            contact.LastName = new string('x', 51);
            // PropertiesOf sorts and removes duplicates, so the two properties compare in
            // alphabetical order; 51 characters is too long for LastName.
            Assert.Equal(new[] { "Email1", "LastName" }, BrokenRules.PropertiesOf(contact));

            contact.Email1 = "jane.doe@example.com";
            contact.LastName = "Doe";
            Assert.True(contact.IsValid, string.Join(" | ", BrokenRules.Of(contact)));
        }

        [Fact]
        public void CampaignNeedsANameAndRefusesAnEndBeforeItsStartAndANegativeRevenue()
        {
            var campaign = CampaignEntity.NewCampaign();
            // A new campaign is already broken on Name before anything is set.
            Assert.Contains("Name", BrokenRules.PropertiesOf(campaign));

            campaign.Name = "Spring fair";
            campaign.StartDate = new SmartDate(new DateTime(2025, 4, 10));
            campaign.EndDate = new SmartDate(new DateTime(2025, 4, 1));
            // The end date, 1 April, falls before the start date, 10 April.
            Assert.Contains("EndDate:X-63159", BrokenRules.WithPropertiesOf(campaign));

            campaign.ProjectedRevenue = -5m;
            Assert.Contains("ProjectedRevenue:X-91326", BrokenRules.WithPropertiesOf(campaign));

            campaign.EndDate = new SmartDate(new DateTime(2025, 4, 30));
            // Moving the end to 30 April, after the start, clears that rule while the revenue rule
            // is still broken.
            Assert.DoesNotContain("EndDate:X-63159", BrokenRules.WithPropertiesOf(campaign));
        }

        [Fact]
        public void CampaignNeedsABudgetCurrencyOnlyForRevenueAboveZero()
        {
            // A fresh campaign has neither revenue nor a budget currency (page content 91931 asks for one).
            var campaign = CampaignEntity.NewCampaign();
            Assert.DoesNotContain("X-91931", BrokenRules.Of(campaign));

            campaign.ProjectedRevenue = 12000m;
            // Positive revenue with no budget currency set brings in X-91931.
            Assert.Contains("X-91931", BrokenRules.Of(campaign));
        }

        [Fact]
        public void CompetitorNeedsANameAndACategory()
        {
            var competitor = CompetitorEntity.NewCompetitor();
            competitor.Name = "Rival Ltd";
            // Once Name is set, X-97793 is the only broken rule left, with Categories still empty.
            Assert.Equal(new[] { "X-97793" }, BrokenRules.Of(competitor));

            // After a category is added, SetMetaDataCheck re-runs the check, and the rule clears.
            competitor.Categories.NewItem();
            competitor.SetMetaDataCheck(CPMetadataCheck.CheckAll);
            Assert.DoesNotContain("X-97793", BrokenRules.Of(competitor));
        }

        [Fact]
        public void OpportunityFixedFeeNeedsADescriptionADateAndAnAmountInBounds()
        {
            var fee = WrkFixedFeesEntity.NewWrkFixedFees(Guid.NewGuid());
            Assert.Contains("Description", BrokenRules.PropertiesOf(fee));
            Assert.Contains("FixedFeeDate", BrokenRules.PropertiesOf(fee));

            // 10^14 is rejected as out of bounds; 2500 then clears every rule on FixedFeeAmount.
            fee.FixedFeeAmount = 100000000000000m;
            Assert.Contains("FixedFeeAmount:X-97405", BrokenRules.WithPropertiesOf(fee));
            fee.FixedFeeAmount = 2500m;
            Assert.DoesNotContain("FixedFeeAmount", BrokenRules.PropertiesOf(fee));
        }
    }
}
