/*
 * Loads a read-only name/value list of opportunities keyed by opportunity id, where each value is
 * a Result object carrying opportunity fields together with the details of its billing office.
 * GetOpportunities wraps an id in CriteriaGetOpportunities and passes it to the CSLA data portal,
 * which routes to the matching DataPortal_Fetch overload. That fetch unlocks the list, queries
 * Opportunity left-joined to BillingOffice for that id, builds one Result per row through the full
 * constructor, and then relocks the list.
 */
using System;
using Csla;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using System.Data.Common;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// The generic value type is the nested Result class, so callers read several fields from each
    /// entry instead of a single display string.
    /// </summary>
    [Serializable]
    public class EngagementOpportunityNameValueList : CPNameValueListBase<Guid, EngagementOpportunityNameValueList.Result>
    {
        public static EngagementOpportunityNameValueList GetList()
        {
            return Csla.DataPortal.Fetch<EngagementOpportunityNameValueList>();
        }

        /// <summary>
        /// Only a non-deleted opportunity with the given id is returned; an unknown or deleted id
        /// yields an empty list.
        /// </summary>
        public static EngagementOpportunityNameValueList GetOpportunities(Guid OpportunityId)
        {
            return Csla.DataPortal.Fetch<EngagementOpportunityNameValueList>(new CriteriaGetOpportunities(OpportunityId));
        }
        // Fetch the Opportunity List using the Opportunity ID
        protected void DataPortal_Fetch(CriteriaGetOpportunities criteria)
        {
            // Unlocking the list and muting its events is required before Add can be called on a
            // NameValueListBase; both are restored after the reader is closed.
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sql = new System.Text.StringBuilder();
            sql.Append("SELECT O.OpportunityId, O.Name, O.AlternateName, O.PrimaryContactId, O.RevenueForecast, O.OpportunityCurrency, ");
            sql.Append("O.BillingOfficeId, O.BillingType, ");
            sql.Append("BO.Description, BO.Deleted, BO.Active ");
            // The left outer join keeps an opportunity that has no matching billing office, with
            // the BO columns then returned as NULL.
            sql.Append("FROM	Opportunity O  WITH (NOLOCK) LEFT OUTER JOIN BillingOffice BO  WITH (NOLOCK) ");
            sql.Append("ON O.BillingOfficeId = BO.BillingOfficeId ");
            // The deleted filter applies to the opportunity only; the billing office's own Deleted
            // and Active flags are returned as data instead of filtering rows.
            sql.Append("WHERE O.OpportunityId = @OpportunityId AND O.deleted=0x0 ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCommand, "@OpportunityId", System.Data.DbType.Guid, criteria.OpportunityId);
                using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The key and Result.OpportunityId hold the same id, and the AlternateName
                        // column feeds the AltName property, so these column names must stay in
                        // step with the SELECT list above.
                        this.Add(new NameValuePair(reader.GetGuid("OpportunityId"), new Result(reader.GetGuid("OpportunityId"), reader.GetString("Name"), reader.GetString("AlternateName"), reader.GetGuid("PrimaryContactId"), reader.GetDecimal("RevenueForecast"), reader.GetString("OpportunityCurrency"), reader.GetGuid("BillingOfficeId"), reader.GetString("BillingType"), reader.GetString("Description"), reader.GetBoolean("Deleted"), reader.GetBoolean("Active"))));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #region Criteria

        /// <summary>
        /// Carries the single opportunity id across the data portal to the fetch.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetOpportunities : CPCriteriaBase<CriteriaGetOpportunities>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty<Guid>(OpportunityIdProperty); }
                set { LoadProperty<Guid>(OpportunityIdProperty, value); }
            }
            internal CriteriaGetOpportunities() { }
            internal CriteriaGetOpportunities(Guid OpportunityId)
            {
                this.OpportunityId = OpportunityId;
            }
        }

        // This is the containing class for Opportunity List Result Objects
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {

            /// <summary>
            /// OpportunityId, Name and AltName read through GetProperty, which applies CSLA
            /// property read authorization and has private setters; the remaining properties use
            /// ReadProperty, which skips that check, and they have public setters.
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            public Guid OpportunityId
            {
                get { return GetProperty<Guid>(OpportunityIdProperty); }
                private set { LoadProperty<Guid>(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public string Name
            {
                get { return GetProperty<string>(NameProperty); }
                private set { LoadProperty<string>(NameProperty, value); }
            }

            public static readonly PropertyInfo<string> AltNameProperty = RegisterProperty<string>(c => c.AltName);
            public string AltName
            {
                get { return GetProperty<string>(AltNameProperty); }
                private set { LoadProperty<string>(AltNameProperty, value); }
            }

            /// <summary>
            /// Set only by the constructor during the fetch in this list, from the Opportunity row.
            /// </summary>
            public static readonly PropertyInfo<Guid> PrimaryContactIdProperty = RegisterProperty<Guid>(c => c.PrimaryContactId);
            public Guid PrimaryContactId
            {
                get { return ReadProperty<Guid>(PrimaryContactIdProperty); }
                set { LoadProperty<Guid>(PrimaryContactIdProperty, value); }
            }

            public static readonly PropertyInfo<decimal> RevenueForecastProperty = RegisterProperty<decimal>(c => c.RevenueForecast);
            public decimal RevenueForecast
            {
                get { return ReadProperty<decimal>(RevenueForecastProperty); }
                set { LoadProperty<decimal>(RevenueForecastProperty, value); }
            }

            public static readonly PropertyInfo<string> OpportunityCurrencyProperty = RegisterProperty<string>(c => c.OpportunityCurrency);
            public string OpportunityCurrency
            {
                get { return ReadProperty<string>(OpportunityCurrencyProperty); }
                set { LoadProperty<string>(OpportunityCurrencyProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            public Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty<Guid>(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> BillingTypeProperty = RegisterProperty<string>(c => c.BillingType);
            public string BillingType
            {
                get { return ReadProperty<string>(BillingTypeProperty); }
                set { LoadProperty<string>(BillingTypeProperty, value); }
            }

            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
            public string Description
            {
                get { return ReadProperty<string>(DescriptionProperty); }
                set { LoadProperty<string>(DescriptionProperty, value); }
            }

            /// <summary>
            /// Deleted and Active come from the joined BillingOffice row, not from the opportunity.
            /// </summary>
            public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(c => c.Deleted);
            public bool Deleted
            {
                get { return ReadProperty<bool>(DeletedProperty); }
                set { LoadProperty<bool>(DeletedProperty, value); }
            }

            public static readonly PropertyInfo<bool> ActiveProperty = RegisterProperty<bool>(c => c.Active);
            public bool Active
            {
                get { return ReadProperty<bool>(ActiveProperty); }
                set { LoadProperty<bool>(ActiveProperty, value); }
            }

            // Constructors for Result Members
            public Result() { }
            /// <summary>
            /// LoadProperty stores each value directly, without the rule checks a property set
            /// would run, so building a Result during the fetch does not trigger validation.
            /// </summary>
            public Result(Guid opportunityId, string name, string altName, Guid PrimaryContactId, decimal RevenueForecast, string OpportunityCurrency, Guid BillingOfficeId, string BillingType, string Description, bool Deleted, bool Active)
            {
                OpportunityId = opportunityId;
                Name = name;
                AltName = altName;
                this.PrimaryContactId = PrimaryContactId;
                this.RevenueForecast = RevenueForecast;
                this.OpportunityCurrency = OpportunityCurrency;
                this.BillingOfficeId = BillingOfficeId;
                this.BillingType = BillingType;
                this.Description = Description;
                this.Deleted = Deleted;
                this.Active = Active;
            }

        }

        #endregion
    }
}
