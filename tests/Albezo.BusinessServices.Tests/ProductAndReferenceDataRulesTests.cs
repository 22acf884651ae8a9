/*
 * Builds new product, currency and exchange rate entities in memory and checks the broken rules
 * each one reports as its properties change. Rules are matched by code, by property name or by
 * "Property:Code" through the BrokenRules helpers. The failure message of each validity check
 * lists every broken rule with its property. The constructor sets the test context and declares no
 * configured metadata for ProductEntity before every test, because xUnit builds a new instance of
 * the class for each fact.
 */
using System;
using Albezo.BusinessServices.Currency;
using Albezo.BusinessServices.ExchangeRate;
using Albezo.BusinessServices.Product;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// Products and the reference data (currencies, exchange rates): their own rules before SQL Server.
    /// </summary>
    public class ProductAndReferenceDataRulesTests
    {
        public ProductAndReferenceDataRulesTests()
        {
            TestContext.Set();
            CachedLookups.NoConfiguredMetadata("ProductEntity");
        }

        [Fact]
        public void ProductCostNeedsACurrencyAndItsCloseDateMayNotPrecedeItsOpenDate()
        {
            var product = ProductEntity.NewProduct();
            // A fresh product has to start valid, or the later assertions would be seeing rules
            // that were already broken.
            Assert.True(product.IsValid, string.Join(" | ", BrokenRules.WithPropertiesOf(product)));

            // The object rules run again when the caller sets the metadata check before saving.
            product.ProductUnitCost = 125m;
            product.ProductOpenDate = new SmartDate(new DateTime(2025, 9, 1));
            product.ProductCloseDate = new SmartDate(new DateTime(2025, 8, 1));
            // The close date (1 Aug) is before the open date (1 Sep) and no currency is set, so
            // each fault reports its own code.
            product.SetMetaDataCheck(CPMetadataCheck.CheckAll);
            Assert.Contains("X-97664", BrokenRules.Of(product));
            Assert.Contains("X-98771", BrokenRules.Of(product));

            // Two trillion is beyond what the cost accepts, so the rule is reported under
            // ProductUnitCost rather than as a code.
            product.ProductUnitCost = 2000000000000m;
            Assert.Contains("ProductUnitCost", BrokenRules.PropertiesOf(product));

            product.ProductUnitCost = 125m;
            product.ProductCurrency = new IdentityField<string>("USD", "US Dollar");
            product.ProductCloseDate = new SmartDate(new DateTime(2026, 8, 1));
            // The metadata check is set again after the fixes so the object rules run on the
            // corrected values.
            product.SetMetaDataCheck(CPMetadataCheck.CheckAll);
            Assert.True(product.IsValid, string.Join(" | ", BrokenRules.WithPropertiesOf(product)));
        }

        [Fact]
        public void CurrencyNeedsItsCodeAndAnExchangeRateIsPositiveAndStartsBeforeItEnds()
        {
            var currency = CurrencyEntity.NewCurrency();
            Assert.Contains("Code", BrokenRules.PropertiesOf(currency));
            Assert.Contains("Description", BrokenRules.PropertiesOf(currency));

            // The rates belong to a USD to EUR pair, and the single item is created through its
            // list.
            var rates = ExchangeRateEntity.NewExchangeRateEntity("USD", "EUR");
            var rate = rates.ExchangeRatesList.NewExchangeRateItemEntity();
            rate.ExchangeRate = -0.92m;
            Assert.Contains("X-71559", BrokenRules.Of(rate));

            rate.ExchangeRate = 0.92m;
            rate.StartDate = new SmartDate(new DateTime(2025, 2, 1));
            rate.EndDate = new SmartDate(new DateTime(2025, 1, 1));
            // An end date before the start date is reported against StartDate.
            Assert.Contains("StartDate:X-64535", BrokenRules.WithPropertiesOf(rate));

            rate.EndDate = new SmartDate(new DateTime(2025, 12, 31));
            Assert.True(rate.IsValid, string.Join(" | ", BrokenRules.WithPropertiesOf(rate)));
        }
    }
}
