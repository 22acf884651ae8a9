/*
 * Loads a read-only list of service rates for an opportunity through the CSLA data portal. GetList
 * packs its arguments into a CriteriaGetServiceRates object and calls DataPortal.Fetch, which
 * routes to DataPortal_Fetch with that criteria. DataPortal_Fetch maps the billing type, passes
 * the criteria values to the GetOppServiceRates stored procedure, and turns each returned row into
 * an OpportunityServiceRatesInfo item. The list is writable only while those rows are added.
 */
using System;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Csla;
using Csla.Data;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// Read-Only List business object with information from the Opportunity model.
    /// </summary>
    [Serializable]
    public class OpportunityServiceRatesInfoList : CPReadOnlyListBase<OpportunityServiceRatesInfoList, OpportunityServiceRatesInfo>
    {
        #region Factory Methods, Constructor

        /// <summary>
        /// Read-Only list of rates for the Opportunity.
        /// </summary>
        public static OpportunityServiceRatesInfoList GetList(Guid srvBillingOfficeId, Guid billingRoleId,
            Guid resourceId, SmartDate startDate, SmartDate endDate, decimal iHour, string serviceCurrency, string billingType,
            Guid oppCostCenterId, Guid opportunityBillingOfficeId, string OpportunityCurrency, Guid userId)
        {
            // Only the criteria object reaches the fetch, so a new search argument needs a
            // property on CriteriaGetServiceRates and a parameter in DataPortal_Fetch as well as
            // here.
            return DataPortal.Fetch<OpportunityServiceRatesInfoList>(new CriteriaGetServiceRates(srvBillingOfficeId, billingRoleId, resourceId, startDate, endDate, iHour, serviceCurrency, billingType, oppCostCenterId, opportunityBillingOfficeId, OpportunityCurrency, userId));
        }


        /// <summary>
        /// Invoked by the data portal, not called directly; CSLA picks this method because its
        /// parameter type matches the criteria passed to DataPortal.Fetch.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetServiceRates criteria)
        {
            // We were using 'MD' and 'MH' for monthly per day and monthly per hour rates as a work around for storing these types of rates in the same column as the hourly rates.
            // We have since migrated that data to the monthly rate columns, so the service doesnt have can 'MD' or 'MH' rates.
            // This code was changed to make the hourly service search for both MD and MH so that monthly rates can be used in place of hourly rates.
            var billingType = criteria.BillingType;
            // The mapping works on a local copy, so the criteria keeps the caller's value. For
            // example, "MD" becomes "D", "MH" and "F" both become "H", and any other code such as
            // "D" is sent unchanged; the comparison is exact and case-sensitive, so "md" is not
            // mapped.
            if (billingType == "MD")
            {
                billingType = "D";
            }
            else if (billingType == "MH")
            {
                billingType = "H";
            }
            else if (billingType == "F")
            {
                // "F" requests are sent as "H", so they return the same rows as an hourly search.
                billingType = "H";
            }
            
            // The command is disposed by the using block only after the reader below has been read
            // to the end.
            var db = CPUtilities.CreateDatabase();

            using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetOppServiceRates"))
            {
                // Parameter names must match the stored procedure's declared parameters exactly as
                // written; renaming one here without changing the procedure breaks the call.
                db.AddInParameter(cmd, "@sSrvBillingOfficeId", System.Data.DbType.Guid, criteria.SrvBillingOfficeId);
                db.AddInParameter(cmd, "@sBillingRoleId", System.Data.DbType.Guid, criteria.BillingRoleId);
                db.AddInParameter(cmd, "@sResoureId", System.Data.DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@dStartDate", System.Data.DbType.DateTime, criteria.StartDate);
                db.AddInParameter(cmd, "@dEndDate", System.Data.DbType.DateTime, criteria.EndDate);
                db.AddInParameter(cmd, "@iHr", System.Data.DbType.Int32, criteria.Hours);
                db.AddInParameter(cmd, "@sSrvCur", System.Data.DbType.String, criteria.ServiceCurrency);
                // Uses the mapped local value, not criteria.BillingType.
                db.AddInParameter(cmd, "@sBillingType", System.Data.DbType.String, billingType);
                db.AddInParameter(cmd, "@OppCostCenterId", System.Data.DbType.Guid, criteria.OpportunityCostCenterId);
                db.AddInParameter(cmd, "@sOppBillingOfficeId", System.Data.DbType.Guid, criteria.OpportunityBillingOfficeId);
                db.AddInParameter(cmd, "@sOppCur", System.Data.DbType.String, criteria.OpportunityCurrency);
                // The user comes from the "LoggedInUser" entry of the CSLA global context,
                // converted through its string form; a missing entry makes ToString throw on null,
                // and a string that is not a Guid makes the Guid constructor throw
                // FormatException.
                db.AddInParameter(cmd, "@sUserId", System.Data.DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    // A CSLA read-only list rejects Add while IsReadOnly is true, so the flag is
                    // lifted only while rows are added and set back afterwards.
                    IsReadOnly = false;
                    while (dr.Read())
                    {
                        // One item per row, in the order the procedure returns them; an empty
                        // result leaves an empty list.
                        Add(OpportunityServiceRatesInfo.GetItem(dr));
                    }
                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }
        }
        #endregion

        #region Criteria

        /// <summary>
        /// Criteria for getting the service rates
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetServiceRates : CPCriteriaBase<CriteriaGetServiceRates>
        {
            #region Properties

            /// <summary>
            /// ReadProperty and LoadProperty bypass CSLA authorization and rule checks, so values
            /// set in the constructor are stored exactly as given.
            /// </summary>
            internal Guid SrvBillingOfficeId
            {
                get { return ReadProperty(SrvBillingOfficeIdProperty); }
                set { LoadProperty(SrvBillingOfficeIdProperty, value); }
            }

            internal Guid BillingRoleId
            {
                get { return ReadProperty(BillingRoleIdProperty); }
                set { LoadProperty(BillingRoleIdProperty, value); }
            }

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal SmartDate StartDate
            {
                get { return ReadProperty(StartDateProperty); }
                set { LoadProperty(StartDateProperty, value); }
            }

            internal SmartDate EndDate
            {
                get { return ReadProperty(EndDateProperty); }
                set { LoadProperty(EndDateProperty, value); }
            }

            internal decimal Hours
            {
                get { return ReadProperty(HoursProperty); }
                set { LoadProperty(HoursProperty, value); }
            }

            internal string ServiceCurrency
            {
                get { return ReadProperty(ServiceCurrencyProperty); }
                set { LoadProperty(ServiceCurrencyProperty, value); }
            }

            internal string BillingType
            {
                get { return ReadProperty(BillingTypeProperty); }
                set { LoadProperty(BillingTypeProperty, value); }
            }

            internal Guid OpportunityCostCenterId
            {
                get { return ReadProperty(OpportunityCostCenterIdProperty); }
                set { LoadProperty(OpportunityCostCenterIdProperty, value); }
            }

            internal Guid OpportunityBillingOfficeId
            {
                get { return ReadProperty(OpportunityBillingOfficeIdProperty); }
                set { LoadProperty(OpportunityBillingOfficeIdProperty, value); }
            }

            internal string OpportunityCurrency
            {
                get { return ReadProperty(OpportunityCurrencyProperty); }
                set { LoadProperty(OpportunityCurrencyProperty, value); }
            }

            internal Guid UserId
            {
                get { return ReadProperty(UserIdProperty); }
                set { LoadProperty(UserIdProperty, value); }
            }

            #region Property Definitions

            /// <summary>
            /// Each PropertyInfo registers its property with the CSLA field manager so the
            /// criteria's values travel with it across the data portal; the lambda must name the
            /// property that the field backs.
            /// </summary>
            public static readonly PropertyInfo<Guid> SrvBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.SrvBillingOfficeId);
            public static readonly PropertyInfo<Guid> BillingRoleIdProperty = RegisterProperty<Guid>(c => c.BillingRoleId);
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
            public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
            public static readonly PropertyInfo<decimal> HoursProperty = RegisterProperty<decimal>(c => c.Hours);
            public static readonly PropertyInfo<string> ServiceCurrencyProperty = RegisterProperty<string>(c => c.ServiceCurrency);
            public static readonly PropertyInfo<string> BillingTypeProperty = RegisterProperty<string>(c => c.BillingType);
            public static readonly PropertyInfo<Guid> OpportunityCostCenterIdProperty = RegisterProperty<Guid>(c => c.OpportunityCostCenterId);
            public static readonly PropertyInfo<Guid> OpportunityBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.OpportunityBillingOfficeId);
            public static readonly PropertyInfo<string> OpportunityCurrencyProperty = RegisterProperty<string>(c => c.OpportunityCurrency);
            public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);

            #endregion

            #endregion

            #region Constructors

            internal CriteriaGetServiceRates()
            {
                /* Required by DataPortal */
            }

            /// <summary>
            /// No argument is checked or defaulted, so null strings and Guid.Empty reach
            /// DataPortal_Fetch unchanged.
            /// </summary>
            internal CriteriaGetServiceRates(Guid srvBillingOfficeId, Guid billingRoleId, Guid resourceId, SmartDate startDate, SmartDate endDate,
                decimal iHour, string serviceCurrency, string billingType, Guid oppCostCenterId, Guid opportunityBillingOfficeId,
                string OpportunityCurrency, Guid userId)
            {
                SrvBillingOfficeId = srvBillingOfficeId;
                BillingRoleId = billingRoleId;
                ResourceId = resourceId;
                StartDate = startDate;
                EndDate = endDate;
                Hours = iHour;
                ServiceCurrency = serviceCurrency;
                BillingType = billingType;
                OpportunityCostCenterId = oppCostCenterId;
                OpportunityBillingOfficeId = opportunityBillingOfficeId;
                // The parameter has the same name as the property, so this. is needed; without it
                // the parameter would be assigned to itself and the property left unset.
                this.OpportunityCurrency = OpportunityCurrency;
                UserId = userId;
            }

            #endregion
        }

        #endregion
    }

   
}
