/*
 * Records an opportunity's change history in two child lists. SetupPropertyTracking snapshots
 * status, revised close, outcome, revenue forecast and probability into OriginalValues after a
 * load; the update-side methods compare current values with that snapshot, so it has to run first
 * or their dictionary lookups fail. Each save builds one customer-history entry whose Trace string
 * joins localized labels and values, with Delimiter1 between fields and Delimiter2 between label
 * and value, and one status-history entry holding probability, status and the logged-in user.
 * Labels come from page content fetched in a single call per trace.
 */
using System;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;

namespace Albezo.BusinessServices.Opportunity
{
    public partial class OpportunityEntity : IPropertyTracking
    {
        /// <summary>
        /// IPropertyTracking implementation. Stores original values
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Creates a new trace history in this object. This is used for 
        /// runtime request entity creation
        /// </summary>
        public void CreateTraceHistoryRecordForInsert()
        {
            // Replaces whatever CustomerHistory list was loaded with an empty one, so after this
            // call the list holds only the entry created below and earlier history rows are no
            // longer among the object's children.
            LoadProperty(OpportunityEntity.CustomerHistoryProperty, OpportunityCustomerHistoryEntityList.NewList());
            // NewItem receives the customer id and this opportunity's id, so CustomerId must
            // already be set before a save reaches this point.
            OpportunityCustomerHistoryEntity oItem = this.CustomerHistory.NewItem(CustomerId.Id, this.OpportunityId);
            // Each history entry gets its own new key; it does not reuse the opportunity id.
            oItem.HistoryId = Guid.NewGuid();
            oItem.CustomerHistoryType = "Opportunity";
            // The trace is built at save time, so it reflects the values being inserted and the
            // user doing the save.
            oItem.Trace = GenerateTraceForInsert();
            oItem.Comments = this.HistoryComment;
            oItem.Filter = 0x2; // transaction type in this case
            // The logged-in user id is read from the CSLA global context as text; new Guid throws
            // FormatException when that text is not a GUID.
            oItem.CreatedBy = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
        }

        /// <summary>
        /// Generates trace for inserting an object.
        /// </summary>
        /// <returns></returns>
        public string GenerateTraceForInsert()
        {
            // The saving user's resource name always comes first; initial close, revenue forecast
            // and status follow only when set. Example with only a forecast of 1234.5:
            // "<label>|2||<name>|1||<label>|2||1234.50".
            StringBuilder stTrace = new StringBuilder();
            // All four labels used below are requested together in one call.
            PageContentNameValueList pageContent = PageContentNameValueList.GetStrings("64466", "95739", "96146", "64051");
            // Looks up the current user's resource record so the trace names who made the change.
            OpportunityCommand oItem = OpportunityCommand.GetResourceInfo(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            stTrace.Append(pageContent.GetPageContentValue("64466")); //ResourceName
            stTrace.Append(Delimiter2);
            stTrace.Append(oItem.ResourceName);

            //Initial Close
            if (!this.InitialClose.IsEmpty)
            {
                // Each optional field starts with Delimiter1, so fields are separated rather than
                // terminated and the string starts with the resource label.
                stTrace.Append(Delimiter1);
                stTrace.Append(pageContent.GetPageContentValue("95739"));
                stTrace.Append(Delimiter2);
                stTrace.Append(this.InitialClose.IsEmpty ? string.Empty : (string)this.InitialClose);
            }

            // A null forecast is left out of the trace entirely, while zero is written as 0.00.
            if (this.RevenueForecast.HasValue)
            {
                stTrace.Append(Delimiter1);
                stTrace.Append(pageContent.GetPageContentValue("96146"));
                stTrace.Append(Delimiter2);
                // "#0.00" keeps at least one integer digit and exactly two decimals, with no group
                // separators: 1234.5 becomes 1234.50 and 0.5 becomes 0.50.
                stTrace.Append(this.RevenueForecast.HasValue ? this.RevenueForecast.Value.ToString("#0.00") : string.Empty);
            }

            if (this.Status.Id.HasValue)
            {
                stTrace.Append(Delimiter1);
                stTrace.Append(pageContent.GetPageContentValue("64051"));
                stTrace.Append(Delimiter2);
                // The status is written as the description OpportunityCommand returns for the id,
                // not the text held in the IdentityField.
                stTrace.Append(OpportunityCommand.GetOpportunityStatusInfo(this.Status.Id.Value).Description);
            }

            return stTrace.ToString();
        }

        /// <summary>
        /// Creates a new trace history in this object. This is used for 
        /// runtime request entity creation
        /// </summary>
        public void CreateTraceHistoryRecordForUpdate()
        {
            // As in the insert variant, the loaded history list is swapped for a new one that
            // holds only this update's entry.
            LoadProperty(OpportunityEntity.CustomerHistoryProperty, OpportunityCustomerHistoryEntityList.NewList());

            OpportunityCustomerHistoryEntity oItem = this.CustomerHistory.NewItem(CustomerId.Id, this.OpportunityId);
            oItem.HistoryId = Guid.NewGuid();
            oItem.CustomerHistoryType = "Opportunity";
            oItem.Trace = GenerateTraceForUpdate();
            oItem.Comments = this.HistoryComment;
            oItem.Filter = 0x2; // transaction type (which cannot be customer because this is an opportunity history entry)
            oItem.CreatedBy = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
        }

        /// <summary>
        /// Adds a status-history row unconditionally on insert, recording the starting probability
        /// and status; unlike customer history, an existing StatusHistory list is kept and appended
        /// to.
        /// </summary>
        public void CreateStatusHistoryRecordForInsert()
        {
            if (this.StatusHistory == null)
                LoadProperty(OpportunityEntity.StatusHistoryProperty, StatusHistoryEntityList.NewList());

            var statusHistory = this.StatusHistory;

            StatusHistoryEntity sItem = statusHistory.NewItem();
            sItem.Probability = Probability;
            sItem.Status = Status;
            // ChangedBy is an IdentityField built from the logged-in user id with an empty display
            // text.
            sItem.ChangedBy = new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "");
        }

        public void CreateStatusHistoryRecordForUpdate()
        {
            // A row is added only when the status id or probability differs from the snapshot;
            // e.g. probability 50 at load and 75 now adds a row, while unchanged status and
            // probability add nothing. Both keys are put there by SetupPropertyTracking.
            if (((IdentityField<Guid?>)OriginalValues["OriginalStatus"].Value).Id != Status.Id || (decimal?)OriginalValues["OriginalProbability"].Value != this.Probability)
            {
                if (this.StatusHistory == null)
                    LoadProperty(OpportunityEntity.StatusHistoryProperty, StatusHistoryEntityList.NewList());

                var statusHistory = this.StatusHistory;

                StatusHistoryEntity sItem = statusHistory.NewItem();
                sItem.Probability = Probability;
                sItem.Status = Status;
                sItem.ChangedBy = new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "");
            }
        }


        /// <summary>
        /// Generates trace for updating an object.
        /// </summary>
        /// <returns></returns>
        public string GenerateTraceForUpdate()
        {
            StringBuilder stTrace = new StringBuilder();
            // Ten ids are fetched in one call; besides field labels they include the four outcome
            // ids that GetOutcomeDescription can return.
            PageContentNameValueList pageContent = PageContentNameValueList.GetStrings("64475", "96146", "94128", "94127", "94129", "94130", "63245", "63243", "64216", "75114");
            OpportunityCommand oItem = OpportunityCommand.GetResourceInfo(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            stTrace.Append(pageContent.GetPageContentValue("64475")); //ResourceName
            stTrace.Append(Delimiter2); //:
            stTrace.Append(oItem.ResourceName);

            // A status change is logged only when the new status is set; clearing the status to
            // null writes nothing to the trace.
            if (this.Status.Id != null && ((IdentityField<Guid?>)this.OriginalValues["OriginalStatus"].Value).Id != this.Status.Id)
            {
                stTrace.Append(Delimiter1);
                // The delimiter and status description are passed along with the label id as an
                // extra argument rather than appended afterwards.
                stTrace.Append(pageContent.GetPageContentValue("94128", Delimiter2 + OpportunityCommand.GetOpportunityStatusInfo(this.Status.Id.Value).Description));
            }
            // SmartDate equality against the loaded revised close decides whether the date is
            // logged; the new date is written in its SmartDate text form.
            if (!((SmartDate)this.OriginalValues["OriginalRevisedClose"].Value).Equals(RevisedClose))
            {
                stTrace.Append(Delimiter1);
                stTrace.Append(pageContent.GetPageContentValue("94127", Delimiter2 + (string)RevisedClose));
            }
            // Compares the outcome name stored at load time with one recomputed from the current
            // flags; e.g. "" at load and "Won" now logs the outcome with the actual-close date.
            if (!(this.OriginalValues["OriginalOutcome"].Value).Equals(GetOriginalOutcome()))
            {
                stTrace.Append(Delimiter1);
                // The outcome text is resolved from the id GetOutcomeDescription returns; the
                // actual close date uses the current culture's short date pattern.
                stTrace.Append(pageContent.GetPageContentValue("94129",
                    pageContent.GetPageContentValue(GetOutcomeDescription()), this.ActualClose.Date.ToShortDateString()));
                // The free-text outcome description is appended only together with an outcome
                // change and only when it is non-empty.
                if (this.OutcomeDescription.Length > 0)
                {
                    stTrace.Append(Delimiter1);
                    stTrace.Append(pageContent.GetPageContentValue("94130", Delimiter2 + this.OutcomeDescription));
                }
            }
            // A forecast change is logged only when the new forecast is not null, and it uses the
            // same two-decimal format as the insert trace.
            if (this.RevenueForecast != null && !(((decimal?)this.OriginalValues["OriginalRevenueForecast"].Value).Equals(this.RevenueForecast)))
            {
                stTrace.Append(Delimiter1);
                stTrace.Append(pageContent.GetPageContentValue("96146"));
                stTrace.Append(Delimiter2);
                stTrace.Append(this.RevenueForecast.Equals(null) ? string.Empty : this.RevenueForecast.Value.ToString("#0.00"));
            }
            return stTrace.ToString();
        }

        /// <summary>
        /// Maps the outcome flags to page-content ids with the same precedence as
        /// GetOriginalOutcome: Lost, then Won, then NoDecision, then Other; with no flag set it
        /// returns an empty string.
        /// </summary>
        private string GetOutcomeDescription()
        {
            if (this.ReadProperty<bool>(OutcomeLostProperty))
                return "63245";
            else if (this.ReadProperty<bool>(OutcomeWonProperty))
                return "63243";
            else if (this.ReadProperty<bool>(OutcomeNoDecisionProperty))
                return "64216";
            else if (this.ReadProperty<bool>(OutcomeOtherProperty))
                return "75114";
            else
                return string.Empty;
        }


        /// <summary>
        /// Sets up properties for tracking purposes. Must be called after load property.
        /// </summary>
        public void SetupPropertyTracking()
        {
            // Each call replaces the whole snapshot, so calling it again after edits makes the
            // current values the new baseline.
            OriginalValues = new MobileDictionary<string, IDataField>();
            // Status, revised close and outcome are taken from their Original* properties, which
            // Fetch loads alongside the live values.
            var originalStatus = new DataField<IdentityField<Guid?>>(this.ReadProperty(OriginalStatusProperty));
            OriginalValues.Add("OriginalStatus", originalStatus);

            var originalRevisedClose = new DataField<SmartDate>(this.ReadProperty(OriginalRevisedCloseProperty));
            OriginalValues.Add("OriginalRevisedClose", originalRevisedClose);

            var originalOutcome = new DataField<string>(this.ReadProperty(OriginalOutcomeProperty));
            OriginalValues.Add("OriginalOutcome", originalOutcome);

            // Forecast and probability have no Original* property, so the snapshot holds whatever
            // they are when this runs; it must run before any edit for the comparison to mean
            // "changed since load".
            var originalRevenueForecast = new DataField<decimal?>(this.ReadProperty(RevenueForecastProperty));
            OriginalValues.Add("OriginalRevenueForecast", originalRevenueForecast);

            var oOriginalProbability = new DataField<decimal?>(this.ReadProperty(ProbabilityProperty));
            this.OriginalValues.Add("OriginalProbability", oOriginalProbability);
        }
    }
}
