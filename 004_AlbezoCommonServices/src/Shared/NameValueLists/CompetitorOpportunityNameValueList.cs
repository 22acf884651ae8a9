/*
 * Fetches opportunities linked to a competitor through the GetCompetitorOpportunities stored
 * procedure and exposes them as a read-only name/value list keyed by opportunity Guid. The static
 * factory packs a resource id, competitor id, language and flag into a criteria object, and the
 * CSLA DataPortal passes it to the one DataPortal_Fetch overload that accepts that type. The fetch
 * binds those four values as stored-procedure parameters and turns each result row into a plain
 * CompetitorOpportunityResult carrying names, people, dates, amounts, currencies and outcome
 * flags. Which rows come back, and in what order, is decided by the stored procedure, not here.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Logging;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Enumerations;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// CompetitorOpportunityNameValueList class.
    /// </summary>
    [Serializable()]
    public class CompetitorOpportunityNameValueList : CPNameValueListBase<Guid, CompetitorOpportunityNameValueList.CompetitorOpportunityResult>
    {
        #region Method

        /// <summary>
        /// Get Competitor Opportunities
        /// </summary>
        public static CompetitorOpportunityNameValueList GetCompetitorOpportunity(Guid resourceId, Guid competitorId, string language, bool bITDFlag)
        {
            // No argument is checked before it is packed into the criteria and passed on.
            return DataPortal.Fetch<CompetitorOpportunityNameValueList>(
                new CriteriaGetCompetitorOpportunity(resourceId, competitorId, language, bITDFlag));
        }

        /// <summary>
        /// Data portal fetch
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCompetitorOpportunity criteria)
        {
            // The list is unlocked and its events are silenced so rows can be added in bulk; both
            // are reset once the reader has been read through.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();

            // Each column below is read by name, so the names must match the result set that
            // GetCompetitorOpportunities returns.
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "GetCompetitorOpportunities"))
            {
                // The names must match the procedure's declared parameters. The order of these
                // calls does not matter, because SqlClient binds stored-procedure parameters by
                // name.
                db.AddInParameter(command, "@CompetitorId", DbType.Guid, criteria.CompetitorId);
                db.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(command, "@Language", DbType.String, criteria.Language);
                db.AddInParameter(command, "@ITDFlag", DbType.Boolean, criteria.BITDFlag);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        // OpportunityId is read twice, once as the pair's key and once as a field
                        // of the value, so callers can get it from either.
                        Add(new NameValuePair(
                            dr.GetGuid("OpportunityId"),
                            new CompetitorOpportunityResult(
                                dr.GetGuid("OpportunityId"),
                                dr.GetString("OpportunityName"),
                                dr.GetString("AlternateName"),
                                dr.GetGuid("SalesRepId"),
                                dr.GetGuid("CustomerId"),
                                dr.GetDateTime("CloseDate"),
                                dr.GetDecimal("RevenueForecast"),
                                dr.GetDecimal("RevenueForecast1"),
                                dr.GetString("SalesRepName"),
                                dr.GetString("SalesRepAltName"),
                                dr.GetString("CustomerName"),
                                dr.GetString("CustomerAltName"),
                                dr.GetString("OpportunityCurrency"),
                                dr.GetString("ConversionCurrency"),
                                dr.GetString("Description"),
                                dr.GetBoolean("OutcomeWon"),
                                dr.GetBoolean("OutcomeLost"),
                                dr.GetBoolean("OutcomeOther"),
                                dr.GetBoolean("OutcomeNoDecision"),
                                dr.GetGuid("AwardedToCompetitorId"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        #region Criteria

        //Serializable
        [Serializable()]
        protected internal class CriteriaGetCompetitorOpportunity : CPCriteriaBase<CriteriaGetCompetitorOpportunity>
        {

            #region Property declarations

            /// <summary>
            /// The criteria stores each of its four values through a CSLA registered property so it
            /// survives serialization through the data portal.
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            internal Guid CompetitorId
            {
                get { return ReadProperty(CompetitorIdProperty); }
                set { LoadProperty(CompetitorIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CompetitorIdProperty = RegisterProperty<Guid>(c => c.CompetitorId);

            internal string Language
            {
                get { return ReadProperty(LanguageProperty); }
                set { LoadProperty(LanguageProperty, value); }
            }

            public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>(c => c.Language);

            internal bool BITDFlag
            {
                get { return ReadProperty(BITDFlagProperty); }
                set { LoadProperty(BITDFlagProperty, value); }
            }
            public static readonly PropertyInfo<bool> BITDFlagProperty = RegisterProperty<bool>(c => c.BITDFlag);

            #endregion

            #region Constructor/Destructor

            /// <summary>
            /// The parameterless constructor serves CSLA serialization; the factory uses the
            /// four-argument form.
            /// </summary>
            internal CriteriaGetCompetitorOpportunity() { }
            internal CriteriaGetCompetitorOpportunity(Guid resourceId, Guid competitorId, string language, bool bITDFlag)
            {


                ResourceId = resourceId;
                CompetitorId = competitorId;
                Language = language;
                BITDFlag = bITDFlag;
            }

            #endregion
        }

        /// <summary>
        /// Unlike Result in the category list, this is a plain serializable class with
        /// auto-properties rather than a CSLA object, so any holder can change its values and no
        /// rule or authorization checks apply.
        /// </summary>
        [Serializable()]
        public class CompetitorOpportunityResult
        {
            #region Properties

            public Guid OpportunityId { get;  set; }

            public string OpportunityName { get;  set; }

            public string AlternateName { get;  set; }

            public Guid SalesRepId { get;  set; }

            public Guid CustomerId { get;  set; }

            public DateTime CloseDate { get;  set; }

            public decimal RevenueForecast { get;  set; }

            public decimal ExchangeRate { get;  set; }

            public string SalesRepName { get;  set; }

            public string SalesRepAltName { get;  set; }

            public string CustomerName { get;  set; }

            public string CustomerAltName { get;  set; }

            public string OpportunityCurrency { get;  set; }

            public string ConversionCurrency { get;  set; }

            public string Description { get;  set; }

            /// <summary>
            /// The four outcome flags are independent booleans, and nothing here prevents more than
            /// one of them being true.
            /// </summary>
            public bool OutcomeWon { get;  set; }

            public bool OutcomeLost { get;  set; }

            public bool OutcomeOther { get;  set; }

            public bool OutcomeNoDecision { get;  set; }

            public Guid AwardedToCompetitorId { get;  set; }

            #endregion

            /// <summary>
            /// Arguments are positional and must follow the fetch's column order exactly. Several
            /// neighbours share a type, such as the Guid, string and bool runs, so swapping two of
            /// them still compiles but stores values in the wrong properties.
            /// </summary>
            public CompetitorOpportunityResult(
                            Guid opportunityId,
                            string opportunityName,
                            string alternateName,
                            Guid salesRepId,
                            Guid customerId,
                            DateTime closeDate,
                            decimal revenueForecast,
                            decimal ExchangeRate,
                            string salesRepName,
                            string salesRepAltName,
                            string customerName,
                            string customerAltName,
                            string opportunityCurrency,
                            string conversionCurrency,
                            string description,
                            bool outcomeWon,
                            bool outcomeLost,
                            bool outcomeOther,
                            bool outcomeNoDecision,
                            Guid awardedToCompetitorId)
            {


                OpportunityId = opportunityId;
                OpportunityName = opportunityName;
                AlternateName = alternateName;
                SalesRepId = salesRepId;
                CustomerId = customerId;
                CloseDate = closeDate;
                RevenueForecast = revenueForecast;
                // The this qualifier is required because the parameter has the property's name;
                // without it the parameter would be assigned to itself and the property would stay
                // zero.
                this.ExchangeRate = ExchangeRate;
                SalesRepName = salesRepName;
                SalesRepAltName = salesRepAltName;
                CustomerName = customerName;
                CustomerAltName = customerAltName;
                OpportunityCurrency = opportunityCurrency;
                ConversionCurrency = conversionCurrency;
                Description = description;
                OutcomeWon = outcomeWon;
                OutcomeLost = outcomeLost;
                OutcomeOther = outcomeOther;
                OutcomeNoDecision = outcomeNoDecision;
                AwardedToCompetitorId = awardedToCompetitorId;
            }
        }
        #endregion
    }
}
