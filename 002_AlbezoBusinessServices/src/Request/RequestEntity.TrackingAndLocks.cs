/*
 * Records how a request changes and guards its saves with a record lock. SetupPropertyTracking
 * snapshots key fields into OriginalValues. GenerateTraceForUpdate later compares the live
 * properties against that snapshot and writes only the fields that differ, while
 * GenerateTraceForInsert writes every populated field. The CreateTraceHistoryRecord methods wrap a
 * trace in a new history item and add it to the History collection. Trace entries are
 * pipe-delimited label/value pairs whose labels and fallback texts come from page-content strings
 * fetched by key. Save reads the lock on the "REQ" record and proceeds only for the lock states it
 * accepts.
 */
#pragma warning disable 649

#region Using Statements

using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.Notifications;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;
using Csla.Data;
using System;
using System.Data.SqlClient;
using System.Text;
using System.Xml.Serialization;
using System.Transactions;
using System.ComponentModel;
using Albezo.BusinessServices.Contact;
using Albezo.BusinessServices.Project;
using Albezo.BusinessServices.Resource;
using System.Collections.Generic;
using System.Diagnostics.Eventing.Reader;
using System.Threading.Tasks;
using Albezo.BusinessServices.Publishers;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Newtonsoft.Json;

#endregion //Using Statements

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// A class representing a Request Business object.
    /// </summary>
    public partial class RequestEntity : CPBusinessBase<RequestEntity>, IRecordLock
    {
        #region Property Tracking (IChangeTracking & IPropertyTracking)

        /// <summary>
        /// Takes the baseline that GenerateTraceForUpdate diffs against, so it must run after the
        /// fields are loaded and before they are edited. Calling it again resets the baseline to
        /// the current values. GenerateTraceForUpdate reads the keys ProjectId, RequestType,
        /// RequestStatus, RequestPriority, HelpDeskId, Suspend and AssignmentId, so those names
        /// must stay in step with it.
        /// </summary>
        public void SetupPropertyTracking()
        {
            // A fresh dictionary each call, so the Add calls below never meet an existing key.
            this.OriginalValues = new MobileDictionary<string, IDataField>();
            // A null identity property is stored as an identity wrapping Guid.Empty (or
            // string.Empty for string ids). The later casts and Id comparisons therefore always
            // find an object, and a field that stays null compares against that empty id.
            DataField<IdentityField<Guid>> initiator = (this.ReadProperty<IdentityField<Guid>>(InitiatorProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(this.ReadProperty<IdentityField<Guid>>(InitiatorProperty)));
            this.OriginalValues.Add("Initiator", initiator);
            // CustomerId is the only field stored through Clone; the other identity fields wrap
            // the instance the property returns.
            DataField<IdentityField<Guid>> customerId = (this.ReadProperty<IdentityField<Guid>>(CustomerIdProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>((IdentityField<Guid>)(this.ReadProperty<IdentityField<Guid>>(CustomerIdProperty)).Clone()));
            this.OriginalValues.Add("CustomerId", customerId);
            DataField<IdentityField<Guid>> engagementId = (this.ReadProperty<IdentityField<Guid>>(EngagementIdProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(this.ReadProperty<IdentityField<Guid>>(EngagementIdProperty)));
            this.OriginalValues.Add("EngagementId", engagementId);
            DataField<IdentityField<string>> requestType = (this.ReadProperty<IdentityField<string>>(RequestTypeProperty) == null ? new DataField<IdentityField<string>>(new IdentityField<string>(string.Empty)) : new DataField<IdentityField<string>>(this.ReadProperty<IdentityField<string>>(RequestTypeProperty)));
            this.OriginalValues.Add("RequestType", requestType);
            DataField<IdentityField<string>> requestStatus = (this.ReadProperty<IdentityField<string>>(RequestStatusProperty) == null ? new DataField<IdentityField<string>>(new IdentityField<string>(string.Empty)) : new DataField<IdentityField<string>>(this.ReadProperty<IdentityField<string>>(RequestStatusProperty)));
            this.OriginalValues.Add("RequestStatus", requestStatus);
            DataField<IdentityField<Guid>> requestPriority = (this.ReadProperty<IdentityField<Guid>>(RequestPriorityProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(this.ReadProperty<IdentityField<Guid>>(RequestPriorityProperty)));
            this.OriginalValues.Add("RequestPriority", requestPriority);
            DataField<IdentityField<Guid>> projectId = (this.ReadProperty<IdentityField<Guid>>(ProjectIdProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(this.ReadProperty<IdentityField<Guid>>(ProjectIdProperty)));
            this.OriginalValues.Add("ProjectId", projectId);
            DataField<IdentityField<Guid>> helpDeskId = (this.ReadProperty<IdentityField<Guid>>(HelpDeskIdProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(this.ReadProperty<IdentityField<Guid>>(HelpDeskIdProperty)));
            this.OriginalValues.Add("HelpDeskId", helpDeskId);
            // Suspend is a plain byte, so it needs no null fallback.
            DataField<Byte> suspend = new DataField<byte>(this.ReadProperty<Byte>(SuspendProperty));
            this.OriginalValues.Add("Suspend", suspend);
            DataField<IdentityField<Guid?>> requestSubCategory = (this.ReadProperty<IdentityField<Guid?>>(RequestSubCategoryProperty) == null ? new DataField<IdentityField<Guid?>>(new IdentityField<Guid?>(Guid.Empty)) : new DataField<IdentityField<Guid?>>(this.ReadProperty<IdentityField<Guid?>>(RequestSubCategoryProperty)));
            this.OriginalValues.Add("SubCategory", requestSubCategory);
            DataField<IdentityField<Guid>> product = (this.ReadProperty<IdentityField<Guid>>(ProductProperty) == null ? new DataField<IdentityField<Guid>>(new IdentityField<Guid>(Guid.Empty)) : new DataField<IdentityField<Guid>>(this.ReadProperty<IdentityField<Guid>>(ProductProperty)));
            this.OriginalValues.Add("Product", product);
            // Quantity is kept as the text of the nullable short, not as the number.
            DataField<string> quantity = new DataField<string>(this.ReadProperty<short?>(QuantityProperty).ToString());
            this.OriginalValues.Add("Quantity", quantity);

            // Assignment key: a non-empty resource wins over a non-empty queue, and with neither
            // the REQUEST_NOT_ASSIGNED marker is stored. GenerateTraceForUpdate builds its
            // comparison string with the same precedence, so an unchanged assignment gives an
            // equal string. Example: with resource R and queue Q both set, the key is R's id text.
            var id = string.Empty;
            if (this.ResourceId != null && !this.ResourceId.IsEmpty)
            {
                id = this.ResourceId.Id.ToString();
            }
            else if (this.QueueId != null && !this.QueueId.IsEmpty)
            {
                id = this.QueueId.Id.ToString();
            }
            else
            {
                id = REQUEST_NOT_ASSIGNED;
            }
            DataField<string> assignmentId = new DataField<string>(id);
            this.OriginalValues.Add("AssignmentId", assignmentId);
        }
        #endregion //Property Tracking

        #region Private Utility Functions

        /// <summary>
        /// Builds the history entry for a new request. The trace comes from GenerateTraceForInsert
        /// and the status from the current request status id. The comment fields are copied only
        /// when HistoryComment has text; otherwise Details and PublicComment keep whatever
        /// NewRequestHistoryItem gave them.
        /// </summary>
        public void CreateTraceHistoryRecordForInsert()
        {
            var historyEntity = History.NewRequestHistoryItem();
            historyEntity.Trace = this.GenerateTraceForInsert();
            historyEntity.Status = ReadProperty(RequestStatusProperty).Id;

            if (!string.IsNullOrEmpty(this.HistoryComment))
            {
                historyEntity.Details = this.HistoryComment;
                historyEntity.PublicComment = this.HistoryCommentOnClientPortal;
            }
            History.Add(historyEntity);
        }

        /// <summary>
        /// Produces the full-snapshot trace for a new record. Each segment is written as
        /// "{label}|2||{value}|1||", so label L with value V adds "L|2||V|1||", and segments are
        /// simply concatenated. The order is initiator, project, type, status, priority, help desk,
        /// suspend flag, assignment. The initiator, suspend and assignment segments are always
        /// written; the others only when their field holds a value.
        /// </summary>
        public string GenerateTraceForInsert()
        {
            StringBuilder builder = new StringBuilder();
            string descriptionString;
            GetDescriptionCommand descriptionCommand;

            // Here the queue is checked before the resource, and an Id equal to Guid.Empty counts
            // as unassigned. When neither applies, assignmentType stays empty and the final else
            // branch below writes the fallback text.
            string assignmentType = "";
            if (this.QueueId != null && !this.QueueId.IsEmpty && this.QueueId.Id != System.Guid.Empty)
            {
                assignmentType = "QUE";
            }
            else if (this.ResourceId != null && !this.ResourceId.IsEmpty && this.ResourceId.Id != System.Guid.Empty)
            {
                assignmentType = "RES";
            }

            // One batched lookup of every label and fallback string this method uses; a key used
            // below but left out of this list would not have been fetched.
            var pageContentMap = PageContentNameValueList.GetStrings(new string[] { "64466", "64467", "64468", "64469", "64473", "91284", "91516", "97643", "97632", "97633", "56504", "56505", "56506" });

            // The current user id is read from the Csla global context and parsed as a Guid, so a
            // missing or non-Guid "LoggedInUser" entry makes the trace fail here. The user is
            // looked up first as an active resource; GetResourceInfo returns null rather than
            // throwing when that lookup fails.
            var resourceInfo = GetResourceInfo(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            string initiator;
            if (resourceInfo != null)
            {
                initiator = resourceInfo.Name;
            }
            else
            {
                // Not found as a resource, so the user is looked up as a contact.
                ContactInfo contact = ContactInfo.GetContact(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                if (contact.Name.Length > 0)
                {
                    initiator = contact.Name;
                }
                else
                {
                    // An empty contact name falls back to a page-content text, so the initiator
                    // segment is never written with an empty value by this path.
                    initiator = pageContentMap.GetPageContentValue("91516");
                }
            }
            // The initiator segment always comes first.
            builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64466"), initiator);


            // Written only for a non-empty project id. A project whose name lookup is not found
            // still gets a segment, with a fallback text as its value.
            if (this.ProjectId != null && ProjectId.Id != System.Guid.Empty)
            {
                GetDescriptionCommand projectCommand = GetDescriptionCommand.GetProjectName(ProjectId.Id);
                if (projectCommand.Found)
                {
                    builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("56504"), projectCommand.Description);
                }
                else
                {
                    // The fallback text stands in for a project name that could not be found.
                    builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("56504"), pageContentMap.GetPageContentValue("97643"));
                }
            }

            // A type or status lookup that misses writes an empty value instead of skipping the
            // segment.
            if (!System.String.IsNullOrEmpty(this.RequestType.Id))
            {
                descriptionCommand = GetDescriptionCommand.GetRequestTypeDescription(this.RequestType.Id);
                if (descriptionCommand.Found)
                {
                    descriptionString = descriptionCommand.Description;
                }
                else
                {
                    descriptionString = "";
                }
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("91284"), descriptionString);
            }

            if (!(System.String.IsNullOrEmpty(RequestStatus.Id)))
            {
                descriptionCommand = GetDescriptionCommand.GetRequestStatusDescription(RequestStatus.Id);
                if (descriptionCommand.Found)
                {
                    descriptionString = descriptionCommand.Description;
                }
                else
                {
                    descriptionString = "";
                }
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64467"), descriptionString);
            }

            // Priority is skipped when null or Guid.Empty; a missed description again gives an
            // empty value.
            if (this.RequestPriority != null && RequestPriority.Id != System.Guid.Empty)
            {
                descriptionCommand = GetDescriptionCommand.GetRequestPriorityDescription(RequestPriority.Id);
                if (descriptionCommand.Found)
                {
                    descriptionString = descriptionCommand.Description;
                }
                else
                {
                    descriptionString = "";
                }
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64468"), descriptionString);
            }

            // The help-desk description is written directly, without the Found check used for the
            // project and queue lookups.
            if(this.HelpDeskId != null && HelpDeskId.Id != System.Guid.Empty)
            {
                GetDescriptionCommand helpDeskCommand = GetDescriptionCommand.GetHelpdeskDescription(HelpDeskId.Id);
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("56505"), helpDeskCommand.Description);
            }

            // A Suspend value of 1 selects one label; any other value selects the other.
            builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("56506"), this.Suspend == 1 ? pageContentMap.GetPageContentValue("97632") : pageContentMap.GetPageContentValue("97633"));

            // The assignment segment always uses the same label. Its value is the resource name,
            // the queue name, or a fallback text when the lookup fails or nothing is assigned.
            if (assignmentType == "RES")
            {
                // Reaching this branch already requires a non-empty resource id, so Id.Value is
                // the one looked up.
                resourceInfo = GetResourceInfo(this.ResourceId.IsEmpty ? Guid.Empty : ResourceId.Id.Value);
                if (resourceInfo != null)
                {
                    builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64469"), resourceInfo.Name);
                }
                else
                {
                    builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64469"), pageContentMap.GetPageContentValue("64473"));
                }
            }
            else if (assignmentType == "QUE")
            {
                GetDescriptionCommand queueCommand = GetDescriptionCommand.GetQueueName(this.QueueId.Id.HasValue ? this.QueueId.Id.Value : Guid.Empty);
                if (queueCommand.Found)
                {
                    builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64469"), queueCommand.Description);
                }
                else
                {
                    builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64469"), pageContentMap.GetPageContentValue("64473"));
                }
            }
            else
            {
                // Neither a queue nor a resource is set, so only the fallback text is written.
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64469"), pageContentMap.GetPageContentValue("64473"));
            }

            return builder.ToString();
        }

        /// <summary>
        /// Wraps the active-resource lookup so that any exception becomes a null result. Callers
        /// read null as not an active resource and fall back to contact names or page-content text.
        /// </summary>
        private static ResourceInfo GetResourceInfo(Guid resourceId)
        {
            ResourceInfo resourceInfo = null;
            try
            {
                resourceInfo = ResourceInfo.GetActiveResource(resourceId);
            }
            catch (Exception)
            {
                // Eat the exception
            }

            // Null when the lookup threw; otherwise whatever GetActiveResource returned.
            return resourceInfo;

        }


        /// <summary>
        /// Same steps as the insert version but with GenerateTraceForUpdate. When no tracked field
        /// changed, the trace holds only the initiator segment.
        /// </summary>
        public void CreateTraceHistoryRecordForUpdate()
        {
            var historyEntity = History.NewRequestHistoryItem();
            historyEntity.Trace = this.GenerateTraceForUpdate();
            historyEntity.Status = ReadProperty(RequestStatusProperty).Id;

            if (!string.IsNullOrEmpty(this.HistoryComment))
            {
                historyEntity.Details = this.HistoryComment;
                historyEntity.PublicComment = this.HistoryCommentOnClientPortal;
            }

            History.Add(historyEntity);
        }

        /// <summary>
        /// Builds the change-only trace. It relies on OriginalValues, filled by
        /// SetupPropertyTracking, holding every key read here. A tracked field gets a segment only
        /// when its current id differs from the snapshot, and the segment shows the new value's
        /// description. Example: a status change from A to B adds one status segment with B's
        /// description; unchanged fields add nothing.
        /// </summary>
        public string GenerateTraceForUpdate()
        {
            StringBuilder builder = new StringBuilder();
            ResourceInfo resource = null;

            
            // The labels here differ from the insert trace's, marking changed values rather than
            // initial ones.
            var pageContentMap = PageContentNameValueList.GetStrings(new string[] { "64466", "64467", "64468", "64469", "64473", "64474", "64475", "91516", "97425", "92476", "97632", "97633", "97643", "91284", "91285", "64472", "92475", "64471" });

            // The initiator is the resource name when the user is an active resource, otherwise
            // the contact name.
            var resourceInfo = GetResourceInfo(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            string initiatedTrace = string.Empty;
            if (resourceInfo != null)
            {
                initiatedTrace = resourceInfo.Name;
            }
            // Unlike the insert trace there is no page-content fallback, so an empty contact name
            // leaves the initiator value empty.
            if (initiatedTrace.Length == 0)
            {
                initiatedTrace = ContactInfo.GetContact(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())).Name;
            }

            // The initiator segment always comes first, even when nothing else changed.
            builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64475"), initiatedTrace);

            // Keep track of changes to the Project (in case this is a Task)
            if (this.ProjectId != null && !((IdentityField<Guid>)OriginalValues["ProjectId"].Value).Id.Equals(this.ProjectId.Id))
            {
                GetDescriptionCommand projectCommand = GetDescriptionCommand.GetProjectName(ProjectId.Id);
                if (projectCommand.Found)
                {
                    builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("97425"), projectCommand.Description);
                }
                else
                {
                    builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("97425"), pageContentMap.GetPageContentValue("97643"));
                }
            }
            // Keep track of Type changes as well
            if (!((IdentityField<string>)OriginalValues["RequestType"].Value).Id.Equals(this.RequestType.Id))
            {
                GetDescriptionCommand requestTypeCommand = GetDescriptionCommand.GetRequestTypeDescription(RequestType.Id);
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("91285"), requestTypeCommand.Description);
            }
            // Keep track of Status changes as well
            if (!((IdentityField<string>)OriginalValues["RequestStatus"].Value).Id.Equals(this.RequestStatus.Id))
            {
                GetDescriptionCommand requestStatusCommand = GetDescriptionCommand.GetRequestStatusDescription(RequestStatus.Id);
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64471"), requestStatusCommand.Description);
            }
            // Keep track of Priority changes as well (if request is changed to a task)
            if (!((IdentityField<Guid>)OriginalValues["RequestPriority"].Value).Id.Equals(this.RequestPriority.Id))
            {
                GetDescriptionCommand priorityCommand = GetDescriptionCommand.GetRequestPriorityDescription(RequestPriority.Id);
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64472"), priorityCommand.Description);
            }

            // The project and help desk are compared only when the current property is non-null. A
            // snapshot of Guid.Empty against a newly set id counts as a change.
            if(this.HelpDeskId != null && !((IdentityField<Guid>)OriginalValues["HelpDeskId"].Value).Id.Equals(this.HelpDeskId.Id))
            {
                GetDescriptionCommand helpdeskCommand = GetDescriptionCommand.GetHelpdeskDescription(HelpDeskId.Id);
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("92475"), helpdeskCommand.Description);

            }

            // Compares the boxed snapshot byte with the current Suspend value. A change adds a
            // segment whose value follows the same Suspend == 1 rule as the insert trace.
            if (!(OriginalValues["Suspend"].Value).Equals(this.Suspend))
            {
                builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("92476"), this.Suspend == 1 ? pageContentMap.GetPageContentValue("97632") : pageContentMap.GetPageContentValue("97633"));
            }

            // Rebuilt with the same resource-first precedence and text form as the AssignmentId
            // snapshot. Example: replacing queue Q with resource R changes the string from Q's id
            // to R's, so an assignment segment is written.
            string assignmentValue;
            if (ResourceId != null && !ResourceId.IsEmpty)
            {
                assignmentValue = (ResourceId.Id).ToString();
            }
            else if (QueueId != null && !QueueId.IsEmpty)
            {
                assignmentValue = (QueueId.Id).ToString();
            }
            else
            {
                assignmentValue = REQUEST_NOT_ASSIGNED;
            }

            // Define what the object is assigned to
            string assignmentType = string.Empty;
            // For the segment value the queue is checked first and Guid.Empty counts as
            // unassigned, as in GenerateTraceForInsert.
            if (this.QueueId != null && !this.QueueId.IsEmpty && this.QueueId.Id != System.Guid.Empty)
            {
                assignmentType = "QUE";
            }
            else if (this.ResourceId != null && !this.ResourceId.IsEmpty && this.ResourceId.Id != System.Guid.Empty)
            {
                assignmentType = "RES";
            }

            // Keep track for changes in the ResourceId / QueueId
            if (!OriginalValues["AssignmentId"].Value.Equals(assignmentValue))
            {
                // On a change, the value is the new resource or queue name, or the fallback text
                // when the lookup fails or the request is now unassigned.
                if (assignmentType == "RES")
                {
                    resource = GetResourceInfo(this.ResourceId.IsEmpty ? Guid.Empty : ResourceId.Id.Value);
                    if (resource != null)
                    {
                        builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64474"), resource.Name);
                    }
                    else
                    {
                        builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64474"), pageContentMap.GetPageContentValue("64473"));
                    }
                }
                else if (assignmentType == "QUE")
                {
                    GetDescriptionCommand queueCommand = GetDescriptionCommand.GetQueueName(this.QueueId.Id.HasValue ? this.QueueId.Id.Value : Guid.Empty);
                    if (queueCommand.Found)
                    {
                        builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64474"), queueCommand.Description);
                    }
                    else
                    {
                        builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64474"), pageContentMap.GetPageContentValue("64473"));
                    }
                }
                else
                {
                    builder.AppendFormat("{0}|2||{1}|1||", pageContentMap.GetPageContentValue("64474"), pageContentMap.GetPageContentValue("64473"));
                }
            }

            return builder.ToString();
        }

        private void CreateTraceHistoryRecordForApprove()
        {
            var historyEntity = History.NewRequestHistoryItem();
            historyEntity.Trace = this.GenerateTraceForApprove();
            historyEntity.Status = ReadProperty(RequestStatusProperty).Id;

            if (!string.IsNullOrEmpty(this.HistoryComment))
            {
                historyEntity.Details = this.HistoryComment;
                historyEntity.PublicComment = this.HistoryCommentOnClientPortal;
            }

            History.Add(historyEntity);
        }

        private string GenerateTraceForApprove()
        {
            throw new Exception("TODO: Implement trace for request approval process");
        }

        private void CreateTraceHistoryRecordForReject()
        {
            var historyEntity = History.NewRequestHistoryItem();
            historyEntity.Trace = this.GenerateTraceForReject();
            historyEntity.Status = ReadProperty(RequestStatusProperty).Id;

            if (!string.IsNullOrEmpty(this.HistoryComment))
            {
                historyEntity.Details = this.HistoryComment;
                historyEntity.PublicComment = this.HistoryCommentOnClientPortal;
            }

            History.Add(historyEntity);
        }

        private string GenerateTraceForReject()
        {
            throw new Exception("TODO: Implement trace for request rejection process");
        }
        #endregion

        #region Record Locking

        /// <summary>
        /// Holds the lock state last loaded by AquireLock or ReadLock; the getter does not query
        /// the lock store itself.
        /// </summary>
        public RecordLockEntity RecordLock
        {
            get { return GetProperty<RecordLockEntity>(RecordLockProperty); }
        }

        public void AquireLock()
        {
            // Locks this request under the "REQ" record type and keeps the returned entity, so
            // RecordLock and Save see the new lock.
            LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.LockRecord("REQ", RequestId, RequestNum));
        }

        /// <summary>
        /// Overload for callers that have only the id and number; the resulting lock entity is not
        /// kept.
        /// </summary>
        public static void AquireLock(System.Guid requestId, string requestNum)
        {
            RecordLockEntity.LockRecord("REQ", requestId, requestNum);
        }

        public void ReleaseLock()
        {
            // Releases this request's lock under the same "REQ" record type that AquireLock uses.
            RecordLockEntity.UnLockRecord("REQ", RequestId, "", false);

            // Re-read the record lock entity so that the properties
            // denoting the lock type and timeout duration are up-to-date.
            ReadLock();
        }

        /// <summary>
        /// Static release with no re-read, since there is no instance whose lock property needs
        /// refreshing.
        /// </summary>
        public static void ReleaseLock(System.Guid requestId)
        {
            RecordLockEntity.UnLockRecord("REQ", requestId, "", false);
        }

        /// <summary>
        /// Refreshes RecordLockProperty from the lock store.
        /// </summary>
        public void ReadLock()
        {
            LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.GetRecordLock("REQ", RequestId));
        }

        /// <summary>
        /// Ensures the requested business object is saved with record lock validation (Handled by RequestEntity)
        /// </summary>
        /// <returns>The saved business object</returns>
        public override RequestEntity Save()
        {
            // Client-portal saves skip every lock check.
            if (IsClientPortal)
            {
                return base.Save();
            }

            // New records and request templates are saved without lock checks; only existing,
            // non-template requests need the lock.
            if (!IsRequestTemplate && !IsNew)
            {
                // Reloads the lock first so the checks below use its current state, not what was
                // loaded earlier.
                ReadLock();
                if (!ExternalClient)
                {
                    // An internal client must hold the lock itself, from this machine or from
                    // another one.
                    if (RecordLock.LockStatus == LockStatus.LockOwnedByCurrentUser ||
                        RecordLock.LockStatus == LockStatus.LockOwnedByCurrentUserFromDifferentMachine)
                    {
                        // A delete keeps the lock until base.Save returns and then releases it. If
                        // base.Save throws, the release is not reached.
                        if (IsDeleted)
                        {
                            RequestEntity requestentitySaveResult = base.Save();
                            // ReleaseLock also re-reads the lock, so the saved object reflects the
                            // unlocked state.
                            this.ReleaseLock();
                            return requestentitySaveResult;
                        }

                        return base.Save();
                    }
                }

                // An external client may save only when no one holds the lock.
                if (ExternalClient && RecordLock.LockStatus == LockStatus.Unlocked)
                {
                    return base.Save();
                }

                // Every other case, such as a lock held by another user or an internal client
                // without the lock, ends here and nothing is saved.
                throw new RecordLockException();
            }
            return base.Save();
        }
        #endregion //Record Locking


        /// <summary>
        /// Sends an assigned-request notification naming the current resource and request.
        /// </summary>
        private void CreatePushNotification()
        {
            // Returns without sending when the resource id has no value, so a queue-only
            // assignment notifies no one.
            if (!ResourceId.Id.HasValue)
            {
                return;
            }

            var cmd = new RequestAssignedPushNotification();
            cmd.Create(new RequestAssignedEventInfo()
            {
                ResourceId = ResourceId.Id.Value,
                RequestId = RequestId
            });
        }

        /// <summary>
        /// Created once with the object and has no setter, so callers change its contents in place.
        /// </summary>
        public IList<DemandChange> DemandChanges { get; } = new List<DemandChange>();
    }
}
