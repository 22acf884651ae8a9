using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Xml.Linq;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Rules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Xml;
using Csla.Core;

namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// This business object represents task history record that is used to update history.
    /// </summary>
    [Serializable]
    public partial class TaskHistoryEntity : CPBusinessBase<TaskHistoryEntity>, IReset
    { 
        #region Properties
        /// <summary>
        /// Returns task history ID.
        /// </summary>
        public Guid TaskHistoryId
        {
            get { return ReadProperty(TaskHistoryIdProperty); }
            set { SetProperty(TaskHistoryIdProperty, value); }
        }

        /// <summary>
        /// Returns customer ID.
        /// </summary>
        public Guid CustomerId
        {
            get { return ReadProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// Returns engagement ID.
        /// </summary>
        public Guid EngagementId
        {
            get { return ReadProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        /// <summary>
        /// Returns project ID.
        /// </summary>
        public Guid ProjectId
        {
            get { return ReadProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        /// <summary>
        /// Returns task ID.
        /// </summary>
        public Guid TaskId
        {
            get { return ReadProperty(TaskIdProperty); }
            set { SetProperty(TaskIdProperty, value); }
        }

        /// <summary>
        /// Returns true if the task is billable.
        /// </summary>
        public bool Billable
        {
            get { return ReadProperty(BillableProperty); }
            set { SetProperty(BillableProperty, value); }
        }

        /// <summary>
        /// Returns applied date.
        /// </summary>
        public Csla.SmartDate AppliedDate
        {
            get { return ReadProperty(AppliedDateProperty); }
            set { SetProperty(AppliedDateProperty, value); }
        }

        /// <summary>
        /// Returns change date.
        /// </summary>
        public Csla.SmartDate ChangeDate
        {
            get { return ReadProperty(ChangeDateProperty); }
            set { SetProperty(ChangeDateProperty, value); }
        }

        /// <summary>
        /// Returns <see cref="IdentityField{T}"/> for ChangedBy .
        /// </summary>
        public IdentityField<Guid> ChangedBy
        {
            get { return ReadProperty(ChangedByProperty); }
            set { SetProperty(ChangedByProperty, value); }
        }

        #endregion

        #region Business Methods

        /// <summary>
        /// Construct business rule
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            // The rules loader is handed three page-content codes; the "92407" entry supplies the
            // message for the required applied-date rule added below.
            var loadedRules = BusinessRulesLoaderCommand.Execute(new MobileList<string> { "99999", "99998", "92407" }, "");
            AddRules(loadedRules.PageContent, loadedRules.MetaData);
        }

        /// <summary>
        /// Adds the required validation rules.
        /// </summary>
        /// <param name="pc">Page Content</param>
        /// <param name="metaData">Meta Data</param>
        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // Property validation rules: 
            BusinessRules.AddRule(new DateRequiredRule(AppliedDateProperty, pc.GetPageContentValue("92407")));
            // The order-after-last-date check runs after the required check, and it skips an unset
            // date, so an empty applied date reports only the required error.
            BusinessRules.AddRule(new ValidateAppliedDateRule(AppliedDateProperty));
        }

        /// <summary>
        /// Private Class: Validate Applied Date
        /// </summary>
        private class ValidateAppliedDateRule : CPBusinessRule
        {
            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="_appliedDate">IPropertyInfo</param>
            public ValidateAppliedDateRule(Csla.Core.IPropertyInfo _appliedDate)
                : base(_appliedDate, string.Empty, string.Empty, Constants.MessageCodes.TASK_LINK_MINIMUM_AMOUNT_EXCEEDED)
            {
                // Declaring the applied date as the input property makes this rule re-run whenever
                // that property changes.
                InputProperties = new List<Csla.Core.IPropertyInfo> { _appliedDate };
            }

            /// <summary>
            /// When overridden in a derived class, contains the code to be executed by the rule.
            /// </summary>
            /// <param name="context"> Csla.Rules.RuleContext</param>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                string resultMsg = string.Empty;
                TaskHistoryEntity current = (TaskHistoryEntity)context.Target;

                // Only new records are checked; fetched history rows keep whatever applied date
                // they were saved with.
                if (current.IsNew)
                {
                    // An unset SmartDate compares equal to a null DateTime?, so the database
                    // lookup is skipped until a date is entered.
                    if (current.AppliedDate != default(DateTime?))
                    {
                        // This call reaches the database through TaskCommand every time the rule
                        // runs on a new record with a date.
                        var pc = TaskCommand.GetEffectiveAndAppInvoicedTimeDate(current.TaskId);

                        // The new applied date must be strictly later. Example: if the last
                        // effective or approved-invoiced date is 2 March, an applied date of 2
                        // March fails and 3 March passes.
                        if (pc.AppliedDate >= current.AppliedDate)
                        {
                            var val = PageContentNameValueList.GetStrings(new string[] { "64238" });
                            // The "64238" text is used as a format template, with the blocking
                            // date filled in so the user sees which date must be exceeded.
                            resultMsg = val.GetPageContentValue(val.GetPageContentValue("64238"), new string[] { pc.AppliedDate.ToString() });
                        }

                        // The error is added only when a message was built, so a date that passes
                        // adds no result.
                        if (resultMsg.Trim().Length > 0)
                            context.AddErrorResult(AppliedDateProperty, CPUtilities.AppendCodeToMessage(resultMsg, Albezo.CommonServices.BO.Constants.MessageCodes.APPLIED_DATE_CANNOT_BE_LESS_OR_EQUAL_TO_LAST_EFFECTIVE_OR_LAST_APP_INVOICED_DATE));
                    }
                }
            }
        }
        #endregion

        #region Construction

        /// <summary>
        /// Initializes a new instance of this business object.
        /// </summary>
        public TaskHistoryEntity()
        {
            // As a child object it is saved through its parent list rather than on its own.
            MarkAsChild();
            DisableIEditableObject = true;
        }

        #endregion

        #region Data Access

        internal static TaskHistoryEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<TaskHistoryEntity>(reader);
        }

        /// <summary>
        /// Initializes all ReferenceType properties when a new object is being created.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();
        }

        /// <summary>
        /// Initializes a new instance of the TaskHistoryEntity object.
        /// </summary>
        protected void Child_Create(SingleCriteria<TaskHistoryEntity, TaskEntity> criteria)
        {
            InitializeReferenceTypeProperties();

            // A new record gets its own id up front so the insert XML can carry it.
            LoadProperty(TaskHistoryIdProperty, Guid.NewGuid());
            // The customer, engagement and project ids are copied from the owning task when the
            // record is created; changes made later on the task are not picked up.
            LoadProperty(CustomerIdProperty, criteria.Value.Customer.Id);
            LoadProperty(EngagementIdProperty, criteria.Value.Engagement.Id);
            LoadProperty(ProjectIdProperty, criteria.Value.Project.Id);
            LoadProperty(TaskIdProperty, criteria.Value.TaskId);

            // This must come before CheckRules so any bypass taken from the parent task is in
            // effect when the rules first run.
            TaskTreeEntity.SetBypassValidationForGrandChild<TaskEntity, TaskHistoryEntity>(criteria.Value, this);
            
            // Checking rules at creation marks a fresh record invalid until an applied date is
            // set, because the date is required.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Initializes a new instance of the TaskHistoryEntity object.
        /// </summary>
        /// <param name="reader">The SafeDataReader object from which to retrieve this object.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            Fetch(reader);

            // Rules run again after loading, but the applied-date order check does nothing for
            // records that are not new.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Retrieves this leaf object by calling the appropriate stored procedure to get the information and then
        /// loads it into the object with the LoadProperty method so that the object identity is retained.
        /// </summary>
        /// <param name="reader">The Core SafeDataReader object retrieved by a stored procedure call.</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(TaskHistoryIdProperty, reader.GetGuid("TaskHistoryId"));
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty(ProjectIdProperty, reader.GetGuid("ProjectId"));
            LoadProperty(TaskIdProperty, reader.GetGuid("TaskId"));
            LoadProperty(ChangeDateProperty, reader.GetSmartDate("ChangeDate"));
            LoadProperty(AppliedDateProperty, reader.GetSmartDate("AppliedDate"));
            LoadProperty(ChangedByProperty, reader.GetIdentityField("ChangedBy", "ChangedByName"));
            LoadProperty(BillableProperty, reader.GetBoolean("Billable"));
        }

        /// <summary>
        /// Adds the insert of this object to the parent xml element.
        /// </summary>
        /// <param name="parentNode">xml element</param>
        protected void Child_Insert(XElement parentNode)
        {
            // Insert and delete share one serializer, which picks the action from IsNew rather
            // than from the operation being performed.
            SerializeItem(parentNode);
        }

        /// <summary>
        /// Adds the removal of this object to the parent xml element.
        /// </summary>
        /// <param name="parentNode">xml element</param>
        protected void Child_DeleteSelf(XElement parentNode)
        {
            SerializeItem(parentNode);
        }

        /// <summary>
        /// Add current task history to xml element if needed
        /// </summary>
        /// <param name="parentNode">xml element</param>
        private void SerializeItem(XElement parentNode)
        {
            XElement historyXml = null;
            if (parentNode != null)
            {
                // A new record writes dbaction 2 with its id, applied date and billable flag;
                // ChangeDate and ChangedBy are not written.
                if (IsNew)
                {
                    historyXml = new XElement("history",
                                  new XAttribute("dbaction", "2"),
                                  new XAttribute("taskhistoryid", ReadProperty(TaskHistoryIdProperty).ToString()),
                                  new XAttribute("applieddate", XmlConvert.ToString(ReadProperty(AppliedDateProperty).Date, XmlDateTimeSerializationMode.Unspecified)),
                                  new XAttribute("billable", ReadProperty(BillableProperty).ToString()));
                }
                else
                {
                    // Any record that is not new is written as dbaction 3 with its id, so the
                    // element names the row to remove.
                    historyXml = new XElement("history",
                                  new XAttribute("dbaction", "3"),
                                  new XAttribute("taskhistoryid", ReadProperty(TaskHistoryIdProperty).ToString()));
                }

                if (historyXml != null)
                    parentNode.Add(historyXml);
            }
        }

        /// <summary>
        /// This is for passing the parent data received from save in DataTable Manager
        /// </summary>       
        public void Reset()
        {
            // Called after the parent's save succeeds; marking clean stops the record from being
            // written again as new on the next save.
            MarkClean();
        }

        #endregion
    }
}
