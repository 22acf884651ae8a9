/*
 * Fetches standard product prices for an opportunity as a read-only list keyed by opportunity
 * detail id. GetList packs the opportunity, resource, currency and billing office into a criteria
 * object and hands it to the CSLA data portal, which calls DataPortal_Fetch. That method runs one
 * stored procedure with those four values as parameters. It turns each returned row into a Result
 * holding unit price, discount and unit cost, paired with that row's detail id as the key. The
 * list is writable only while rows load and is made read-only again afterwards.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class OpportunityStandardProductPriceNameValueList : CPNameValueListBase<Guid, OpportunityStandardProductPriceNameValueList.Result>
    {
        /// <summary>
        /// The four arguments pass unchanged into the criteria, so the currency string reaches the
        /// stored procedure exactly as given.
        /// </summary>
        public static OpportunityStandardProductPriceNameValueList GetList(Guid opportunityId, Guid resourceId, string currency, Guid billingOfficeId)
        {
            return DataPortal.Fetch<OpportunityStandardProductPriceNameValueList>(new CriteriaProductStandardPrice(opportunityId, resourceId, currency, billingOfficeId));
        }

        protected void DataPortal_Fetch(CriteriaProductStandardPrice criteria)
        {
            // Notifications and the read-only flag are switched off first so Add can fill the list
            // without raising an event for every row. The end of the method restores both in
            // reverse order, so callers get a list they cannot change.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            var database = CPUtilities.CreateDatabase();

            using (var cmd = CPUtilities.GetStoredProcCommand(database, "Opp_UpdateProductStandardPrice"))
            {
                database.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                database.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                database.AddInParameter(cmd, "@Currency", DbType.String, criteria.Currency);
                database.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);

                // Rows are read until the reader is exhausted. An empty result leaves the list
                // empty, but it is still made read-only.
                using (var dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The detail id column is read twice, once for the pair's key and once
                        // into the Result, so the key and Result.OpportunityDetailId always hold
                        // the same value.
                        Add(new NameValuePair(dr.GetGuid("OpportunityDetailId"), new Result(dr.GetGuid("OpportunityDetailId"), dr.GetDecimal("UnitPrice"), dr.GetDecimal("Discount"), dr.GetDecimal("UnitCost"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        [Serializable]
        protected internal class CriteriaProductStandardPrice : CPCriteriaBase<CriteriaProductStandardPrice>
        {
            /// <summary>
            /// Leaves every property at its default value.
            /// </summary>
            internal CriteriaProductStandardPrice()
            {

            }

            internal CriteriaProductStandardPrice(Guid opportunityId, Guid resourceId, string currency, Guid billingOfficeId)
            {
                OpportunityId = opportunityId;
                ResourceId = resourceId;
                Currency = currency;
                BillingOfficeId = billingOfficeId;
            }

            /// <summary>
            /// These setters use LoadProperty, which stores the value directly without running
            /// business rules.
            /// </summary>
            internal Guid OpportunityId
            {
                get { return ReadProperty<Guid>(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal string Currency
            {
                get { return ReadProperty<string>(CurrencyProperty); }
                set { LoadProperty(CurrencyProperty, value); }
            }

            internal Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> CurrencyProperty = RegisterProperty<string>(c => c.Currency);
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);

        }

        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            public Result()
            {

            }

            public Result(Guid opportunityDetailId, decimal unitPrice, decimal discount, decimal unitCost)
            {
                OpportunityDetailId = opportunityDetailId;
                UnitPrice = unitPrice;
                Discount = discount;
                UnitCost = unitCost;
            }

            public Guid OpportunityDetailId
            {
                // GetProperty applies CSLA's read authorization check, unlike the ReadProperty
                // calls in the other getters. The private setter means the id can only be set
                // during construction.
                get { return GetProperty(OpportunityDetailIdProperty); }
                private set { LoadProperty(OpportunityDetailIdProperty, value); }
            }

            public decimal UnitPrice
            {
                get { return ReadProperty(UnitPriceProperty); }
                // This setter and the other price setters are public, but they use LoadProperty,
                // so assigned values bypass business rules.
                set { LoadProperty(UnitPriceProperty, value); }
            }

            public decimal Discount
            {
                get { return ReadProperty(DiscountProperty); }
                set { LoadProperty(DiscountProperty, value); }
            }

            public decimal UnitCost
            {
                get { return ReadProperty(UnitCostProperty); }
                set { LoadProperty(UnitCostProperty, value); }
            }

            /// <summary>
            /// Each lambda ties its PropertyInfo to the named property, and the getters and setters
            /// above use that PropertyInfo as the key for the stored value.
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityDetailIdProperty = RegisterProperty<Guid>(c => c.OpportunityDetailId);
            public static readonly PropertyInfo<decimal> UnitPriceProperty = RegisterProperty<decimal>(c => c.UnitPrice);
            public static readonly PropertyInfo<decimal> DiscountProperty = RegisterProperty<decimal>(c => c.Discount);
            public static readonly PropertyInfo<decimal> UnitCostProperty = RegisterProperty<decimal>(c => c.UnitCost);


        }
    }
}
