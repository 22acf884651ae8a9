/*
 * Models one resource request as a CSLA editable business object: registered properties hold its
 * fields, the static factories go through the DataPortal, and the DataPortal_* methods load and
 * save rows through stored procedures and inline SQL. A new request either starts empty under a
 * given id or copies a source request read by daResourceRequestEdit_GetPK. Fetching reads the
 * request row and then its history rows from that same procedure. An update runs in one SQL
 * transaction: the level-specific ProjectedResources, projectteam or TaskAssignment row first,
 * then qualifications, the ProjectedResourcesRequest row, a new history item, workflow procedures
 * and children, with a demand change published only after commit. Rules come from page content and
 * metadata, and two change flags set in PropertyHasChanged decide whether the cancel and MSP-link
 * rules do any work.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Transactions;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.ResourceRequest
{
    [Serializable]
    public partial class ResourceRequestEntity : CPBusinessBase<ResourceRequestEntity>, IMetadata
    {
        private const string NULLID = "00000000-0000-0000-0000-000000000000";

        //Flags indicating changes
        private bool _cancelChanged;
        /// <summary>
        /// Cached answer of UserHasFullEditAccess for _currentLoggedInResourceId. Null means the
        /// command has not been run yet for that resource. UserHasInitiatorRights resets it to null
        /// when the resource changes.
        /// </summary>
        private bool? _hasEditRights;
        /// <summary>
        /// Cached answer of UserHasInitiatorRights for _currentLoggedInResourceId.
        /// UserHasFullEditAccess resets it to null when a different resource asks, so the two
        /// caches always describe the same resource.
        /// </summary>
        private bool? _hasInitiatorRights;
        /// <summary>
        /// Filled lazily by the IsAssigned getter on its first read. Later reads return this value
        /// without calling ResourceRequestCommand again.
        /// </summary>
        private bool? _isAssigned;
        /// <summary>
        /// Set to true by PropertyHasChanged when RoutingResourceId or RequestedResourceId is set
        /// through a property setter. ValidateLinkToMSP returns at once while this is false, so
        /// values loaded by Fetch alone never trigger that rule's check.
        /// </summary>
        private bool _linkToMspChanged;
        /// <summary>
        /// Identifies the resource whose rights are held in _hasEditRights and _hasInitiatorRights.
        /// Guid.Empty until one of the rights methods is first called.
        /// </summary>
        private Guid _currentLoggedInResourceId = Guid.Empty;
        /// <summary>
        /// Loaded only by Fetch from the AssignedResourceId column. DataPortal_Insert and
        /// DataPortal_Update do not write it back; the assigned resource is saved from
        /// RoutingResourceId instead.
        /// </summary>
        public static readonly PropertyInfo<Guid> AssignedResourceIdProperty = RegisterProperty<Guid>(p => p.AssignedResourceId);
        public static readonly PropertyInfo<IdentityField<Guid?>> BillingOfficeIdProperty = RegisterProperty(c => c.BillingOfficeId);
        public static readonly PropertyInfo<IdentityField<Guid?>> BillingRoleIdProperty = RegisterProperty(c => c.BillingRoleId);
        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty(c => c.Comments);
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty(p => p.CreatedBy);
        public static readonly PropertyInfo<string> CreatedFromProperty = RegisterProperty(p => p.CreatedFrom);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty(p => p.CreatedOn);
        public static readonly PropertyInfo<IdentityField<string>> CurrentStatusProperty = RegisterProperty(c => c.CurrentStatus);
        public static readonly PropertyInfo<IdentityField<Guid?>> CustomerIdProperty = RegisterProperty(c => c.CustomerId);
        public static readonly PropertyInfo<string> DependencyTypeProperty = RegisterProperty(c => c.DependencyType);
        public static readonly PropertyInfo<IdentityField<Guid?>> EngagementIdProperty = RegisterProperty(c => c.EngagementId);
        public static readonly PropertyInfo<decimal> EstimatedHoursProperty = RegisterProperty(c => c.EstimatedHours);
        public static readonly PropertyInfo<SmartDate> FinishDateProperty = RegisterProperty(c => c.FinishDate);
        public static readonly PropertyInfo<bool> FromUIProperty = RegisterProperty(c => c.FromUI);
        public static readonly PropertyInfo<IdentityField<Guid?>> FunctionIdProperty = RegisterProperty(c => c.FunctionId);
        /// <summary>
        /// Child list saved by FieldManager.UpdateChildren inside the update transaction.
        /// InitializeLists sets it to an empty list on create, and Fetch replaces it with the rows
        /// of the procedure's second result set.
        /// </summary>
        public static readonly PropertyInfo<ResourceRequestHistoryEntityList> HistorysProperty = RegisterProperty(c => c.Historys);
        public static readonly PropertyInfo<string> InitialLevelProperty = RegisterProperty(c => c.InitialLevel);
        public static readonly PropertyInfo<IdentityField<Guid>> InitiatorProperty = RegisterProperty(c => c.Initiator);
        /// <summary>
        /// Fetch sets this from the integer column msp_projectid, as true exactly when that column
        /// equals 1. DisableField and ValidateLinkToMSP read it.
        /// </summary>
        public static readonly PropertyInfo<bool> IsLinkedToMSPProperty = RegisterProperty(c => c.IsLinkedToMSP);
        public static readonly PropertyInfo<string> LevelProperty = RegisterProperty(c => c.Level);
        public static readonly PropertyInfo<byte> LoadingMethodProperty = RegisterProperty(p => p.LoadingMethod);
        public static readonly PropertyInfo<IdentityField<Guid>> ManagerWorkgroupIdProperty = RegisterProperty(c => c.ManagerWorkgroupId);
        public static readonly PropertyInfo<IdentityField<Guid?>> ProjectedResourceIdProperty = RegisterProperty(c => c.ProjectedResourceId);
        public static readonly PropertyInfo<IdentityField<Guid?>> ProjectIdProperty = RegisterProperty(c => c.ProjectId);
        public static readonly PropertyInfo<string> QualificationXMLProperty = RegisterProperty(c => c.QualificationXML);
        public static readonly PropertyInfo<IdentityField<Guid?>> RequestedResourceIdProperty = RegisterProperty(c => c.RequestedResourceId);
        public static readonly PropertyInfo<string> RequestNumberProperty = RegisterProperty(c => c.RequestNumber);
        public static readonly PropertyInfo<Guid> ResourceRequestIdProperty = RegisterProperty(p => p.ResourceRequestId);
        public static readonly PropertyInfo<IdentityField<string>> ResourceRequestTypeProperty = RegisterProperty(c => c.ResourceRequestType);
        public static readonly PropertyInfo<IdentityField<Guid?>> RMResourceIdProperty = RegisterProperty(c => c.RMResourceId);
        public static readonly PropertyInfo<IdentityField<Guid?>> RoutingResourceIdProperty = RegisterProperty(c => c.RoutingResourceId);
        public static readonly PropertyInfo<Guid> SessionRequestIdProperty = RegisterProperty(c => c.SessionRequestId);
        public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty(c => c.StartDate);
        /// <summary>
        /// Loaded by Fetch and handed to PublishDemandChanges after a committed update as the id of
        /// the changed demand.
        /// </summary>
        public static readonly PropertyInfo<Guid> TargetEntityIdProperty = RegisterProperty(p => p.TargetEntityId);
        public static readonly PropertyInfo<IdentityField<Guid?>> TaskIdProperty = RegisterProperty(c => c.TaskId);
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty(p => p.UpdatedBy);
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty(p => p.UpdatedOn);

        /// <summary>
        /// Turning off IEditableObject makes the data-binding BeginEdit, CancelEdit and EndEdit
        /// calls no-ops for this object. Binding controls therefore cannot take or roll back
        /// edit-level snapshots of it.
        /// </summary>
        public ResourceRequestEntity()
        {
            DisableIEditableObject = true;
        }

        public IdentityField<Guid?> BillingOfficeId
        {
            get { return GetProperty(BillingOfficeIdProperty); }
            set { SetProperty(BillingOfficeIdProperty, value); }
        }

        public IdentityField<Guid?> BillingRoleId
        {
            get { return GetProperty(BillingRoleIdProperty); }
            set { SetProperty(BillingRoleIdProperty, value); }
        }

        public string Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }

        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }

        public string CreatedFrom
        {
            get { return GetProperty(CreatedFromProperty); }
            set { SetProperty(CreatedFromProperty, value); }
        }

        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

        public IdentityField<string> CurrentStatus
        {
            get { return GetProperty(CurrentStatusProperty); }
            set { SetProperty(CurrentStatusProperty, value); }
        }

        public IdentityField<Guid?> CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// Read-only value filled by Fetch from the DependencyType column. No save path in this
        /// class writes it.
        /// </summary>
        public string DependencyType
        {
            get { return GetProperty(DependencyTypeProperty); }
        }

        public IdentityField<Guid?> EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        public decimal EstimatedHours
        {
            get { return GetProperty(EstimatedHoursProperty); }
            set { SetProperty(EstimatedHoursProperty, value); }
        }

        public SmartDate FinishDate
        {
            get { return GetProperty(FinishDateProperty); }
            set { SetProperty(FinishDateProperty, value); }
        }

        public bool FromUI
        {
            get { return GetProperty(FromUIProperty); }
            set { SetProperty(FromUIProperty, value); }
        }

        public IdentityField<Guid?> FunctionId
        {
            get { return GetProperty(FunctionIdProperty); }
            set { SetProperty(FunctionIdProperty, value); }
        }

        public ResourceRequestHistoryEntityList Historys
        {
            get { return GetProperty(HistorysProperty); }
            set { SetProperty(HistorysProperty, value); }
        }

        public string InitialLevel
        {
            get { return GetProperty(InitialLevelProperty); }
            set { SetProperty(InitialLevelProperty, value); }
        }

        public IdentityField<Guid> Initiator
        {
            get { return GetProperty(InitiatorProperty); }
            set { SetProperty(InitiatorProperty, value); }
        }

        /// <summary>
        /// The first read asks ResourceRequestCommand whether ResourceRequestId is assigned, which
        /// is a round trip. The result is then kept in _isAssigned for every later read on this
        /// instance.
        /// </summary>
        public bool IsAssigned
        {
            get
            {
                if (_isAssigned == null)
                    _isAssigned = ResourceRequestCommand.IsResourceRequestAssigned(ResourceRequestId).bRet;

                return _isAssigned.Value;
            }
        }

        public bool IsLinkedToMSP
        {
            get { return GetProperty(IsLinkedToMSPProperty); }
            set { SetProperty(IsLinkedToMSPProperty, value); }
        }

        public string Level
        {
            get { return GetProperty(LevelProperty); }
            set { SetProperty(LevelProperty, value); }
        }

        public byte LoadingMethod
        {
            get { return GetProperty(LoadingMethodProperty); }
            set { SetProperty(LoadingMethodProperty, value); }
        }

        public IdentityField<Guid> ManagerWorkgroupId
        {
            get { return GetProperty(ManagerWorkgroupIdProperty); }
            set { SetProperty(ManagerWorkgroupIdProperty, value); }
        }

        /// <summary>
        /// A new MetadataCache is built on each read and asked for the "ResourceRequestEntity"
        /// entry. Any caching therefore lives inside MetadataCache and not in this object.
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get { return new MetadataCache().Get("ResourceRequestEntity"); }
        }

        public IdentityField<Guid?> ProjectedResourceId
        {
            get { return GetProperty(ProjectedResourceIdProperty); }
            set { SetProperty(ProjectedResourceIdProperty, value); }
        }

        public IdentityField<Guid?> ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        public string QualificationXML
        {
            get { return GetProperty(QualificationXMLProperty); }
            set { SetProperty(QualificationXMLProperty, value); }
        }

        public IdentityField<Guid?> RequestedResourceId
        {
            get { return GetProperty(RequestedResourceIdProperty); }
            set { SetProperty(RequestedResourceIdProperty, value); }
        }

        public string RequestNumber
        {
            get { return GetProperty(RequestNumberProperty); }
            set { SetProperty(RequestNumberProperty, value); }
        }

        public Guid ResourceRequestId
        {
            get { return GetProperty(ResourceRequestIdProperty); }
            set { SetProperty(ResourceRequestIdProperty, value); }
        }

        public IdentityField<string> ResourceRequestType
        {
            get { return GetProperty(ResourceRequestTypeProperty); }
            set { SetProperty(ResourceRequestTypeProperty, value); }
        }

        public IdentityField<Guid?> RMResourceId
        {
            get { return GetProperty(RMResourceIdProperty); }
            set { SetProperty(RMResourceIdProperty, value); }
        }

        public IdentityField<Guid?> RoutingResourceId
        {
            get { return GetProperty(RoutingResourceIdProperty); }
            set { SetProperty(RoutingResourceIdProperty, value); }
        }

        public Guid SessionRequestId
        {
            get { return GetProperty(SessionRequestIdProperty); }
            set { SetProperty(SessionRequestIdProperty, value); }
        }

        public SmartDate StartDate
        {
            get { return GetProperty(StartDateProperty); }
            set { SetProperty(StartDateProperty, value); }
        }

        public Guid TargetEntityId
        {
            get { return GetProperty(TargetEntityIdProperty); }
            set { SetProperty(TargetEntityIdProperty, value); }
        }

        public IdentityField<Guid?> TaskId
        {
            get { return GetProperty(TaskIdProperty); }
            set { SetProperty(TaskIdProperty, value); }
        }

        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }


        public Guid AssignedResourceId
        {
            get { return GetProperty(AssignedResourceIdProperty); }
            set { SetProperty(AssignedResourceIdProperty, value); }
        }

        #region Factory methods

        /// <summary>
        /// Deletes directly through DataPortal_Delete with only the id. No object is fetched first,
        /// and no rules are checked.
        /// </summary>
        public static void DeleteResourceRequest(Guid id)
        {
            DataPortal.Delete<ResourceRequestEntity>(new SingleCriteria<ResourceRequestEntity, Guid>(id));
        }

        public static ResourceRequestEntity GetResourceRequest(Guid id, string requestLevel)
        {
            return DataPortal.Fetch<ResourceRequestEntity>(new CriteriaGetResourceRequest(id, requestLevel));
        }

        /// <summary>
        /// Generates a fresh Guid as the new request's id. Nothing is written until the object is
        /// saved, which runs DataPortal_Insert.
        /// </summary>
        public static ResourceRequestEntity NewResourceRequest()
        {
            return DataPortal.Create<ResourceRequestEntity>(new SingleCriteria<ResourceRequestEntity, Guid>(Guid.NewGuid()));
        }

        public static ResourceRequestEntity NewResourceRequest(Guid newResourceRequestEntityId)
        {
            return
                DataPortal.Create<ResourceRequestEntity>(new SingleCriteria<ResourceRequestEntity, Guid>(newResourceRequestEntityId));
        }

        /// <summary>
        /// Reads the source request into a new object that carries newResourceRequestId. The copy
        /// has an empty request number and status, has the current user as initiator, and starts
        /// with an empty history list.
        /// </summary>
        public static ResourceRequestEntity CopyResourceRequest(Guid newResourceRequestId, Guid sourceResourceRequestId,
                                                                string requestLevel)
        {
            return
                DataPortal.Create<ResourceRequestEntity>(new CriteriaCopyResourceRequest(newResourceRequestId,
                                                                                         sourceResourceRequestId, requestLevel));
        }

        #endregion

        #region Permission Checks

        /// <summary>
        /// Returns true when the given form field must be read-only for this user. If readOnly is
        /// passed, or the user has neither full edit nor initiator rights, every field is disabled.
        /// Otherwise, initiator-only users lose the first group of fields, and an MSP-linked
        /// request also locks the second group when sFrom is "T" or Level is "TSK". For example, a
        /// full-edit user on a linked TSK request gets true for StartDate and false for Initiator.
        /// Status, Comments and None always fall through to false.
        /// </summary>
        public bool DisableField(EntityFormField fieldName, string sFrom, bool readOnly, string loggedInResourceId)
        {
            if (readOnly || UserHasReadOnlyAccess(loggedInResourceId))
            {
                return true;
            }

            var disabled = false;
            var disableFieldDueToLinkedMSP = false;
            // The && short-circuits, so the initiator check and its command call run only when
            // full edit access is missing. Initiator-only means initiator rights without full
            // edit.
            var disableFieldDueToInitiatorOnly = !UserHasFullEditAccess(loggedInResourceId) && UserHasInitiatorRights(loggedInResourceId);

            if (IsLinkedToMSP)
            {
                // Both comparisons ignore case, so "t" or "tsk" match as well. Outside the
                // MSP-linked case these two values have no effect.
                if (string.Compare(sFrom, "T", true) == 0 || string.Compare(Level, "TSK", true) == 0)
                    disableFieldDueToLinkedMSP = true;
            }

            switch (fieldName)
            {
                case EntityFormField.Initiator:
                case EntityFormField.AssignedResource:
                case EntityFormField.ResourceManager:
                case EntityFormField.Function:
                case EntityFormField.BillingOffice:
                case EntityFormField.BillingRole:
                {
                    disabled = disableFieldDueToInitiatorOnly;
                }
                    break;
                case EntityFormField.RequestedResource:
                case EntityFormField.StaffingWorkgroup:
                case EntityFormField.StartDate:
                case EntityFormField.FinishDate:
                case EntityFormField.PlannedHours:
                {
                    disabled = disableFieldDueToLinkedMSP || disableFieldDueToInitiatorOnly;
                }
                    break;
            }

            return disabled;
        }

        /// <summary>
        /// Parses loggedInResourceId as a Guid, so a malformed string throws before any lookup.
        /// When the same resource asks again and an answer is cached, no command runs. Otherwise
        /// ResourceRequestCommand.HasFullEditAccess is called for this request and resource, and
        /// its result is cached.
        /// </summary>
        public bool UserHasFullEditAccess(string loggedInResourceId)
        {
            var resourceId = new Guid(loggedInResourceId);

            if (resourceId == _currentLoggedInResourceId && _hasEditRights.HasValue)
                return _hasEditRights.Value;

            // A different resource invalidates the other cache too, so _hasInitiatorRights can
            // never hold an answer that belongs to the previous resource.
            if (resourceId != _currentLoggedInResourceId)
                _hasInitiatorRights = null;
            _currentLoggedInResourceId = resourceId;
            _hasEditRights = ResourceRequestCommand.HasFullEditAccess(ResourceRequestId, resourceId).bRet;

            return _hasEditRights.Value;
        }

        /// <summary>
        /// True only when both checks fail. The full-edit check runs first, and the initiator
        /// command is skipped when full edit is granted.
        /// </summary>
        public bool UserHasReadOnlyAccess(string loggedInResourceId)
        {
            return !UserHasFullEditAccess(loggedInResourceId) && !UserHasInitiatorRights(loggedInResourceId);
        }

        #endregion

        /// <summary>
        /// BusinessRulesLoaderCommand fetches the page content strings for the listed ids together
        /// with the type's metadata in one command. AddRules then registers metadata rules and the
        /// custom rules. "96617" and "62334" are among the listed ids and also appear in the rule
        /// set: the first as the EstimatedHours minimum message, the second as
        /// StartDateAndEndDateRule's default.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            var pageContentIds = new MobileList<string>();

            pageContentIds.Add("94899");
            pageContentIds.Add("92879");
            pageContentIds.Add("41198");
            pageContentIds.Add("96707");
            pageContentIds.Add("92877");
            pageContentIds.Add("62334");
            pageContentIds.Add("96617");

            var command = BusinessRulesLoaderCommand.Execute(pageContentIds, typeof(ResourceRequestEntity).Name);

            AddRules(command.PageContent, command.MetaData);
        }

        #region Data Access

        /// <summary>
        /// Builds a blank request. Identity fields and the empty history list are set up before the
        /// id is loaded, and CheckRules runs last so that required-field rules are already broken
        /// on the new object.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<ResourceRequestEntity, Guid> criteria)
        {
            // Set the properties for a new Resource Request
            
            InitializeIdentityFields();
            InitializeLists();

            // Store the criteria property
            LoadProperty(ResourceRequestIdProperty, criteria.Value);
            
            //Check rules
            BusinessRules.CheckRules();
                       
        }

        /// <summary>
        /// Reads the source request through the same procedure and Fetch method as
        /// DataPortal_Fetch, but does not read the history result set, so Historys stays the empty
        /// list from InitializeLists. The overrides below must come after Fetch, because Fetch also
        /// loads ResourceRequestId, RequestNumber, Initiator and CurrentStatus from the source row.
        /// </summary>
        protected void DataPortal_Create(CriteriaCopyResourceRequest criteria)
        {
            // Set the properties for a new Resource Request - Copy Case

            InitializeIdentityFields();
            InitializeLists();

            // The LoggedInUser context value must hold a Guid string, or the Guid constructor
            // throws and no copy is made.
            var currentUserId = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());


            // get values from source record from database using criteria.SourceResourceRequestId
            var db = CPUtilities.CreateDatabase();

            using (var cmd = CPUtilities.GetStoredProcCommand(db, "daResourceRequestEdit_GetPK"))
            {
                db.AddInParameter(cmd, "@ResourceRequestId", DbType.Guid, criteria.SourceResourceRequestId);
                db.AddInParameter(cmd, "@RequestLevel", DbType.String, criteria.RequestLevel);

                // Only the first row of the first result set is read. With no matching source row,
                // the copy fails with RecordNotFoundException.
                using (var dr = new CPSafeDataReader(db.ExecuteReader((cmd))))
                {
                    if (dr.Read())
                    {
                        Fetch(dr);
                    }
                    else
                        throw new RecordNotFoundException();
                }
            }


            // override resource request id with new guid
            LoadProperty(ResourceRequestIdProperty, criteria.ResourceRequestId);

            // The copy gets an empty request number. Dates, hours, customer, engagement, project,
            // task, billing and resource fields stay as they were copied from the source.
            LoadProperty(RequestNumberProperty,string.Empty);
            
            // The user doing the copy becomes the initiator, whoever initiated the source request.
            LoadProperty(InitiatorProperty, new IdentityField<Guid>(currentUserId));
            
            // Clearing the status means DataPortal_Insert sends an empty string for
            // @CurrentStatus, because the property is empty.
            LoadProperty(CurrentStatusProperty, new IdentityField<string>(string.Empty));

            //Check rules
            BusinessRules.CheckRules();
        }

        protected override void DataPortal_DeleteSelf()
        {
            // Passes the id held in this object, so deleting an instance removes the same rows as
            // the static DeleteResourceRequest would.
            DataPortal_Delete(new SingleCriteria<ResourceRequestEntity, Guid>(ReadProperty(ResourceRequestIdProperty)));
        }

        /// <summary>
        /// Deletes the request's history rows and then the request row, in one transaction.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<ResourceRequestEntity, Guid> criteria)
        {
            var db = CPUtilities.CreateDatabase();
            using (var cn = (SqlConnection) db.CreateConnection())
            {
                cn.Open();
                // Both DELETE statements run in one batch under this transaction. If either fails,
                // both are undone by the rollback below, and the exception is rethrown to the
                // caller.
                var tx = cn.BeginTransaction();

                try
                {
                    using (var cmd = CPUtilities.GetSqlStringCommand(db,
                               @"DELETE ProjectedResourcesHistory WHERE RequestId = @RequestId;
DELETE ProjectedResourcesRequest WHERE RequestId = @RequestId;"))
                    {
                        cmd.Connection = cn;
                        cmd.Transaction = tx;
                        db.AddInParameter(cmd, "@RequestId", DbType.Guid, criteria.Value);
                        cmd.ExecuteNonQuery();
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// Fills the object from daResourceRequestEdit_GetPK: the first result set must contain the
        /// request row, and the second contains its history. CheckRules runs after loading, so
        /// broken rules reflect the stored values. LoadProperty does not call PropertyHasChanged,
        /// so both change flags stay false after a fetch.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetResourceRequest criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            
            //Get the data
            var db = CPUtilities.CreateDatabase();
            
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "daResourceRequestEdit_GetPK"))
            {
                db.AddInParameter(cmd, "@ResourceRequestId", DbType.Guid, criteria.ResourceRequestId);
                db.AddInParameter(cmd, "@RequestLevel", DbType.String, criteria.RequestLevel);

                using (var sdr = new CPSafeDataReader(db.ExecuteReader((cmd))))
                {
                    //Fill the BO
                    if (sdr.Read())
                        Fetch(sdr);
                    else
                        throw new RecordNotFoundException();

                    // Moves the reader on to the procedure's second result set.
                    // ResourceRequestHistoryEntityList.GetList reads the history rows from that
                    // same reader.
                    sdr.NextResult();
                    LoadProperty(HistorysProperty,ResourceRequestHistoryEntityList.GetList(sdr));
                }
            }
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Inserts through DaResourceRequest_Insert in its own transaction. Working days and the
        /// conversion-to-day factor are computed in .NET for the chosen resource and sent as
        /// parameters. No history item is written here, and no demand change is published.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            var db = CPUtilities.CreateDatabase();
            var sQuery = @"DaResourceRequest_Insert";
            using (var cn = (SqlConnection) db.CreateConnection())
            {
                cn.Open();
                var tx = cn.BeginTransaction();

                try
                {
                    //Insert to ResourceRequest table
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, sQuery))
                    {
                        // The resource used for the calendar is the requested resource when there
                        // is one. Otherwise it is the manager workgroup, and if that is Guid.Empty
                        // too, Guid.Empty is passed. For example, with no requested resource and
                        // workgroup W set, both PlanningInDays calls use W.
                        var resourceIdToCalculate = Guid.Empty;

                        if (RequestedResourceId.Id.HasValue)
                        {
                            resourceIdToCalculate = RequestedResourceId.Id.Value;
                        }
                        else if (!ManagerWorkgroupId.Id.Equals(Guid.Empty))
                        {
                            resourceIdToCalculate = ManagerWorkgroupId.Id;
                        }

                        // Working days between StartDate and FinishDate for that resource,
                        // converted to Int32 for the @WorkingDays parameter.
                        var workdays =
                            Convert.ToInt32(
                                PlanningInDays.GetNumberofWorkingDay(resourceIdToCalculate, StartDate, FinishDate));
                        var conversionToDay = PlanningInDays.GetConversionToDay(resourceIdToCalculate);

                        cmd.Connection = cn;
                        cmd.Transaction = tx;

                        db.AddInParameter(cmd, "@ResourceRequestLevel", DbType.String,
                                                 ReadProperty(LevelProperty));
                        db.AddInParameter(cmd, "@InitiatorId", DbType.Guid,
                                                 ReadProperty(InitiatorProperty).DBValue);
                        db.AddInParameter(cmd, "@CustomerId", DbType.Guid,
                                                 ReadProperty(CustomerIdProperty).DBValue);
                        db.AddInParameter(cmd, "@EngagementId", DbType.Guid,
                                                 ReadProperty(EngagementIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ProjectId", DbType.Guid,
                                                 ReadProperty(ProjectIdProperty).DBValue);
                        db.AddInParameter(cmd, "@TaskId", DbType.Guid,
                                                 ReadProperty(TaskIdProperty).DBValue);
                        // The projected resource id goes into the procedure's @EntityId parameter.
                        // The column mapping is different on update.
                        db.AddInParameter(cmd, "@EntityId", DbType.Guid,
                                                 ReadProperty(ProjectedResourceIdProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingRoleId", DbType.Guid,
                                                 ReadProperty(BillingRoleIdProperty).DBValue);
                        db.AddInParameter(cmd, "@StartDate", DbType.DateTime,
                                                 ReadProperty(StartDateProperty).DBValue);
                        db.AddInParameter(cmd, "@FinishDate", DbType.DateTime,
                                                 ReadProperty(FinishDateProperty).DBValue);
                        // The creator is always the logged-in user from the global context, not
                        // the CreatedBy property, which is read-only and empty on new objects.
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid,
                                                 new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@EstimatedHours", DbType.Decimal,
                                                 ReadProperty(EstimatedHoursProperty));
                        db.AddInParameter(cmd, "@Comments", DbType.String,
                                                 ReadProperty(CommentsProperty));
                        db.AddInParameter(cmd, "@RequestId", DbType.Guid,
                                                 ReadProperty(ResourceRequestIdProperty));
                        db.AddInParameter(cmd, "@FunctionId", DbType.Guid,
                                                 ReadProperty(FunctionIdProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid,
                                                 ReadProperty(BillingOfficeIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ResourceManagerId", DbType.Guid,
                                                 ReadProperty(RMResourceIdProperty).DBValue);
                        // RoutingResourceId is what the insert procedure receives as the assigned
                        // resource. The AssignedResourceId property is not sent.
                        db.AddInParameter(cmd, "@AssignedResourceId", DbType.Guid,
                                                 ReadProperty(RoutingResourceIdProperty).DBValue);
                        db.AddInParameter(cmd, "@RequestedResourceId", DbType.Guid,
                                                 ReadProperty(RequestedResourceIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal,
                                                 conversionToDay);
                        // An empty status is sent as an empty string rather than through DBValue,
                        // so @CurrentStatus is never given the empty field's database value.
                        db.AddInParameter(cmd, "@CurrentStatus", DbType.String,
                                                 ReadProperty(CurrentStatusProperty).IsEmpty
                                                     ? (object) string.Empty
                                                     : ReadProperty(CurrentStatusProperty).DBValue);
                        db.AddInParameter(cmd, "@WorkingDays", DbType.Int32, workdays);
                        db.AddInParameter(cmd, "@QualificationXml", DbType.String, ReadProperty(QualificationXMLProperty));
                        db.AddInParameter(cmd, "@SessionRequestId", DbType.Guid, ReadProperty(SessionRequestIdProperty));
                        db.AddInParameter(cmd, "@LoadingMethod", DbType.Byte, ReadProperty(LoadingMethodProperty));
                        db.AddInParameter(cmd, "@CreatedFrom", DbType.String, ReadProperty(CreatedFromProperty));

                        cmd.ExecuteNonQuery();
                    }
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// Saves an existing request in one transaction. The order matters: UpdatedBy is loaded
        /// first because the projected-resource SQL and the request UPDATE both read it. The
        /// history item is created before FieldManager.UpdateChildren so that it is saved in the
        /// same transaction. The demand change is published only after Commit.
        /// </summary>
        protected override void DataPortal_Update()
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            var db = CPUtilities.CreateDatabase();

            using (var cn = (SqlConnection) db.CreateConnection())
            {
                cn.Open();

                var tx = cn.BeginTransaction();
                try
                {
                    // Rewrites the ENG, PRJ or TSK row chosen by Level and refreshes its daily
                    // distributions before the request row is touched. A failure here rolls back
                    // everything that follows.
                    UpdateProjectedResource(tx);

                    // Qualification_SaveAll runs only when the XML string is non-empty. It
                    // receives the XML and the logged-in user, but no request id.
                    if (ReadProperty(QualificationXMLProperty).Length > 0)
                    {
                        UpdateProjectedResourceQualification(tx);
                    }

                    // The UPDATE sets only the routing, ownership and status columns. Dates, hours
                    // and billing values are written by UpdateProjectedResource instead. fromUI is
                    // always set to 1, and UpdatedOn uses the database server's clock.
                    using (
                        var cmd = CPUtilities.GetSqlStringCommand(db,
                            @"UPDATE ProjectedResourcesRequest
  SET
      InitiatorId = @InitiatorId,
      RMResourceId = @RMResourceId,
      RoutingResourceId = @RoutingResourceId,
      RequestedResourceId = @RequestedResourceId,
      ManagerWorkgroupId = @ManagerWorkgroupId,
      CurrentStatus = @CurrentStatus,
      fromUI = 1,
      UpdatedOn = GETDATE(),
      UpdatedBy = @UpdatedBy
WHERE Requestid = @RequestId;"))
                    {
                        cmd.Connection = cn;
                        cmd.Transaction = tx;

                        //Initiator guid cannot be null
                        db.AddInParameter(cmd, "@InitiatorId", DbType.Guid,
                                             !ReadProperty(InitiatorProperty).IsEmpty
                                                 ? ReadProperty(InitiatorProperty).DBValue
                                                 : Guid.Empty);

                        // Empty RM, routing and requested resources are written as NULL. The
                        // initiator and manager workgroup are written as Guid.Empty instead when
                        // empty.
                        db.AddInParameter(cmd, "@RMResourceId", DbType.Guid, !ReadProperty(RMResourceIdProperty).IsEmpty
                                                                                 ? ReadProperty(RMResourceIdProperty).DBValue
                                                                                 : DBNull.Value);

                        db.AddInParameter(cmd, "@RoutingResourceId", DbType.Guid,
                                             !ReadProperty(RoutingResourceIdProperty).IsEmpty
                                                 ? ReadProperty(RoutingResourceIdProperty).DBValue
                                                 : DBNull.Value);

                        db.AddInParameter(cmd, "@RequestedResourceId", DbType.Guid,
                                             !ReadProperty(RequestedResourceIdProperty).IsEmpty
                                                 ? ReadProperty(RequestedResourceIdProperty).DBValue
                                                 : DBNull.Value);

                        db.AddInParameter(cmd, "@ManagerWorkgroupId", DbType.Guid,
                                             !ReadProperty(ManagerWorkgroupIdProperty).IsEmpty
                                                 ? ReadProperty(ManagerWorkgroupIdProperty).DBValue
                                                 : Guid.Empty);


                        //CurrentStatus guid cannot be null
                        db.AddInParameter(cmd, "@CurrentStatus", DbType.String,
                                             !ReadProperty(CurrentStatusProperty).IsEmpty
                                                 ? ReadProperty(CurrentStatusProperty).DBValue
                                                 : string.Empty);
                        // UpdatedBy was loaded from LoggedInUser at the start of this method, so
                        // this is the current user.
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid,
                                             ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@RequestId", DbType.Guid,
                                             ReadProperty(ResourceRequestIdProperty));

                        cmd.ExecuteNonQuery();
                    }

                    // Adds a history item describing what changed. It must be created before
                    // UpdateChildren below, or the item would not be saved in this transaction.
                    CreateTraceHistoryRecordForInsert();
                    
                    // Runs the workflow procedures for the new status, or the session
                    // post-processing procedure, on the same transaction. This happens after the
                    // request row already holds the new status.
                    ProcessWorkflowOperations(tx);

                    //Call this to update all children including HISTORY.
                    FieldManager.UpdateChildren(tx);
                    tx.Commit();

                    // Publishing happens after Commit, so a rolled-back update never produces a
                    // demand change.
                    PublishDemandChanges(ChangeType.Update, TargetEntityId);
                }
                catch (Exception)
                {
                    tx.Rollback();

                    throw;
                }
            }
        }

        /// <summary>
        /// Maps one row of daResourceRequestEdit_GetPK onto the properties through LoadProperty.
        /// This bypasses PropertyHasChanged, leaving the change flags untouched. Identity fields
        /// take an id column plus one or more display-name columns, and the code fields take a code
        /// column plus a description column.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(ResourceRequestIdProperty, reader.GetGuid("ResourceRequestId"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty,reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(LevelProperty, reader.GetString("Level"));
            LoadProperty(CustomerIdProperty,reader.GetNullableIdentityField("CustomerId", "CustomerName", "CustomerAlternateName", "CustomerFullName"));
            LoadProperty(EngagementIdProperty,reader.GetNullableIdentityField("EngagementId", "EngagementName"));
            LoadProperty(ProjectIdProperty,reader.GetNullableIdentityField("ProjectId", "ProjectName"));
            LoadProperty(TaskIdProperty,reader.GetNullableIdentityField("TaskId", "TaskName"));
            LoadProperty(FunctionIdProperty,reader.GetNullableIdentityField("FunctionId", "FunctionDescription"));
            LoadProperty(BillingOfficeIdProperty,reader.GetNullableIdentityField("BillingOfficeId", "BillingOfficeName"));
            LoadProperty(BillingRoleIdProperty,reader.GetNullableIdentityField("BillingRoleId", "BillingRoleDescription"));
            LoadProperty(ProjectedResourceIdProperty,reader.GetNullableIdentityField("ProjectedResourceId", "ProjectedResourceName", "ProjectedResourceAlternateName"));
            LoadProperty(StartDateProperty, reader.GetSmartDate("StartDate"));
            LoadProperty(FinishDateProperty, reader.GetSmartDate("FinishDate"));
            LoadProperty(EstimatedHoursProperty, reader.GetDecimal("EstimatedHours"));
            LoadProperty(RequestNumberProperty, reader.GetString("RequestNumber"));
            LoadProperty(CurrentStatusProperty,reader.GetCodeField("CurrentStatus", "CurrentStatusDescription"));
            LoadProperty(InitiatorProperty,reader.GetIdentityField("InitiatorId", "Initiatorname", "InitiatorAlternateName"));
            LoadProperty(RequestedResourceIdProperty,reader.GetNullableIdentityField("RequestedResourceId", "RequestedResourceName", "RequestedResourceAlternateName"));
            LoadProperty(RMResourceIdProperty,reader.GetNullableIdentityField("rmresourceid", "rmanager", "rmanagerAlternateName"));
            LoadProperty(RoutingResourceIdProperty,reader.GetNullableIdentityField("routingresourceid", "routingresourcename", "routingresourceAlternateName"));
            // ManagerWorkgroupId uses the non-nullable identity field, unlike the other resource
            // columns, which are read as nullable.
            LoadProperty(ManagerWorkgroupIdProperty,reader.GetIdentityField("managerworkgroupid", "rmworkgroupname"));
            // ResourceRequestType is built from the LEVEL column and rrtypedescription. Its Id is
            // what the rules pass to CheckAllowRequestChanges.
            LoadProperty(ResourceRequestTypeProperty,reader.GetCodeField("LEVEL", "rrtypedescription"));
            // msp_projectid is read as an integer flag: 1 means linked, and any other value means
            // not linked.
            LoadProperty(IsLinkedToMSPProperty, reader.GetInt32("msp_projectid") == 1);
            LoadProperty(AssignedResourceIdProperty, reader.GetGuid("AssignedResourceId"));
            LoadProperty(DependencyTypeProperty, reader.GetString("DependencyType"));
            LoadProperty(TargetEntityIdProperty, reader.GetGuid("TargetEntityId"));
        }

        /// <summary>
        /// Makes sure Historys is a list and never null after create or fetch.
        /// CreateTraceHistoryRecordForInsert relies on this.
        /// </summary>
        protected void InitializeLists()
        {
            LoadProperty(HistorysProperty, ResourceRequestHistoryEntityList.NewList());
        }

        /// <summary>
        /// Runs after each property set that goes through SetProperty. It sets the flags that let
        /// ValidateLinkToMSP and ValidateCancelRule skip their command calls until a user edits one
        /// of the watched properties.
        /// </summary>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            base.PropertyHasChanged(property);

            if (property.Name == RoutingResourceIdProperty.Name ||
                property.Name == RequestedResourceIdProperty.Name)
            {
                _linkToMspChanged = true;
            }
            else if (property.Name == CurrentStatusProperty.Name ||
                     property.Name == StartDateProperty.Name ||
                     property.Name == FinishDateProperty.Name)
            {
                _cancelChanged = true;
            }
        }

        #endregion

        #region Validation Rules

        /// <summary>
        /// Object-level rule (registered with a null primary property) that blocks cancelling a PRJ
        /// or TSK request when ResourceRequestCommand.CheckAllowRequestChanges, called with last
        /// argument 1, answers false. The two-argument constructor uses this class's default page
        /// content id and error code -9.
        /// </summary>
        private class ValidateCancelRule : CPBusinessRule
        {
            private const string DefaultPagecontentId = "99642";

            public ValidateCancelRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DefaultPagecontentId, fieldCaption, -9)
            {
            }

            public ValidateCancelRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                var target = (ResourceRequestEntity)context.Target;

                // No status or date has been set through a setter since fetch or create, so the
                // check is skipped entirely.
                if (!target._cancelChanged)
                    return;

                var bRet = true;

                // Only a status that appears in OriginalValueMaps, meaning it was edited, is
                // checked. The status must be CAN, CAI or CAR, and the level PRJ or TSK. For
                // example, setting CAN on an ENG request passes without a call.
                if (target.OriginalValueMaps.ContainsKey("CurrentStatus"))
                {
                    if (target.CurrentStatus.Id == "CAN" || target.CurrentStatus.Id == "CAI"
                        || target.CurrentStatus.Id == "CAR")
                    {
                        //Check if Resource Request can still be cancelled, thus validating against allocation
                        if (target.Level == "PRJ" || target.Level == "TSK")
                            bRet = ResourceRequestCommand.CheckAllowRequestChanges(target.ResourceRequestId, target.ResourceRequestType.Id,
                                                                                   target.StartDate, target.FinishDate, 1).bRet;
                    }
                }

                if (!bRet)
                {
                    context.AddErrorResult(
                        PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(
                            PageContentId));
                }
            }
        }

        /// <summary>
        /// Requires a comment when StartDate, FinishDate or EstimatedHours appears in
        /// OriginalValueMaps. The comparison is with String.Empty, so a null Comments value is not
        /// equal to it and passes. Only an empty string fails.
        /// </summary>
        private class ValidateCommentsRule : CPBusinessRule
        {
            private const string DefaultPagecontentId = "92862";

            public ValidateCommentsRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DefaultPagecontentId, fieldCaption, -9)
            {
            }

            public ValidateCommentsRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }


            protected override void Execute(IRuleContext context)
            {
                var target = (ResourceRequestEntity)context.Target;

                var bRet = true;

                if (target.OriginalValueMaps.ContainsKey("StartDate") ||
                    target.OriginalValueMaps.ContainsKey("FinishDate") ||
                    target.OriginalValueMaps.ContainsKey("EstimatedHours"))
                {
                    bRet = !String.Equals(target.Comments, String.Empty);
                }

                if (!bRet)
                {
                    context.AddErrorResult(
                        PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(
                            PageContentId));
                }
            }
        }

        /// <summary>
        /// For non-ENG requests with both dates set, an edited StartDate or FinishDate is checked
        /// through CheckAllowRequestChanges with last argument 0. The error message comes from
        /// PageContentId. Registered on FinishDate and rerun on StartDate changes through the
        /// Dependency rule.
        /// </summary>
        private class StartDateAndEndDateChangeRule : CPBusinessRule
        {
            private const string DefaultPagecontentId = "99643";

            public StartDateAndEndDateChangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DefaultPagecontentId, fieldCaption, -9)
            {
            }

            public StartDateAndEndDateChangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }


            protected override void Execute(IRuleContext context)
            {
                var target = (ResourceRequestEntity)context.Target;

                var bRet = true;

                // ENG requests skip the check, as do requests where either date is empty, whatever
                // was edited.
                if (target.Level != "ENG")
                {
                    if (!target.StartDate.IsEmpty)
                    {
                        if (!target.FinishDate.IsEmpty)
                        {
                            //Check that StartDate and EndDate has not changed, if it has, then check that there is no periods of time before/after
                            if (target.OriginalValueMaps.ContainsKey("StartDate") ||
                                target.OriginalValueMaps.ContainsKey("FinishDate"))
                            {
                                bRet =
                                    ResourceRequestCommand.CheckAllowRequestChanges(target.ResourceRequestId,
                                                                                    target.ResourceRequestType.Id,
                                                                                    target.StartDate, target.FinishDate,
                                                                                    0).bRet;
                            }
                        }
                    }
                }

                if (!bRet)
                {
                    context.AddErrorResult(
                        PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(
                            PageContentId));
                }
            }
        }

        /// <summary>
        /// Fails when StartDate is later than FinishDate under SmartDate comparison. Equal dates
        /// pass. For example, a start of 10 March and a finish of 9 March gives the error from
        /// PageContentId.
        /// </summary>
        private class StartDateAndEndDateRule : CPBusinessRule
        {
            private const string DefaultPagecontentId = "62334";

            public StartDateAndEndDateRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DefaultPagecontentId, fieldCaption, -9)
            {
            }

            public StartDateAndEndDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                var target = (ResourceRequestEntity)context.Target;

                if (!(target.StartDate <= target.FinishDate))
                    context.AddErrorResult(
                        PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(
                            PageContentId));
            }
        }

        /// <summary>
        /// On an MSP-linked request, the routing resource must match the requested resource once
        /// either has been edited. For example, routing A with requested B, or with no requested
        /// resource, fails. An empty routing resource passes.
        /// </summary>
        private class ValidateLinkToMSP : CPBusinessRule
        {
            private const string DefaultPagecontentId = "96707";

            public ValidateLinkToMSP(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DefaultPagecontentId, fieldCaption, -9)
            {
            }

            public ValidateLinkToMSP(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }


            protected override void Execute(IRuleContext context)
            {
                var target = (ResourceRequestEntity)context.Target;

                if (!target._linkToMspChanged)
                    return;

                var bRet = true;


                if (target.IsLinkedToMSP)
                {
                    if (target.RoutingResourceId.Id.HasValue)
                    {
                        // Equals compares the two nullable Guids, so a routing value paired with a
                        // null requested value counts as different.
                        if (!target.RoutingResourceId.Id.Equals(target.RequestedResourceId.Id))
                        {
                            //Routing resource cannot be changed on the staffing requestwhen tied to MSP.
                            bRet = false;
                        }
                    }
                }

                if (!bRet)
                {
                    context.AddErrorResult(
                        PageContentNameValueList.GetStrings(DefaultPagecontentId).GetPageContentValue(
                            DefaultPagecontentId));
                }
            }
        }

        /// <summary>
        /// Two checks on RoutingResourceId. A status of ASG needs a routing resource, and that
        /// failure returns at once with the "70075" message. An edited routing resource is then
        /// checked through CheckAllowRequestChanges with last argument 1, and its failure uses the
        /// "56515" message instead of PageContentId.
        /// </summary>
        private class ValidateStatusAndAssignedResource : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "70075";

            public ValidateStatusAndAssignedResource(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }

            public ValidateStatusAndAssignedResource(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }


            protected override void Execute(IRuleContext context)
            {
                var target = (ResourceRequestEntity)context.Target;

                var bRet = true;

                // The status is compared through its DBValue's string form against "ASG",
                // case-sensitively.
                if (target.CurrentStatus.DBValue.ToString() == "ASG")
                {
                    if (!target.RoutingResourceId.Id.HasValue)
                        bRet = false;
                }

                if (!bRet)
                {
                    var message = PageContentNameValueList.GetStrings(DEFAULT_PAGECONTENTID).GetPageContentValue(
                            DEFAULT_PAGECONTENTID);
                    context.AddErrorResult(message);
                    return;
                }

                // Only a routing resource present in OriginalValueMaps triggers the command call,
                // so unchanged requests make no round trip here.
                if (target.OriginalValueMaps.ContainsKey("RoutingResourceId"))
                {
                    bRet = ResourceRequestCommand.CheckAllowRequestChanges(target.ResourceRequestId, target.ResourceRequestType.Id,
                                                                           target.StartDate, target.FinishDate, 1).bRet;
                }

                if (!bRet)
                {
                    context.AddErrorResult(
                        PageContentNameValueList.GetStrings("56515").GetPageContentValue(
                                "56515"));
                }
            }
        }

        #endregion


        #region criteria

        /// <summary>
        /// Carries the request id and level to DataPortal_Fetch. It is serializable because it
        /// travels through the data portal.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetResourceRequest : CPCriteriaBase<CriteriaGetResourceRequest>
        {
            public static readonly PropertyInfo<string> RequestLevelProperty = RegisterProperty(c => c.RequestLevel);

            public static readonly PropertyInfo<Guid> ResourceRequestIdProperty =
                RegisterProperty(c => c.ResourceRequestId);

            #region Constructors

            internal CriteriaGetResourceRequest()
            {
                // for generator
            }

            internal CriteriaGetResourceRequest(Guid resourceRequestId, string requestLevel)
            {
                ResourceRequestId = resourceRequestId;
                RequestLevel = requestLevel;
            }

            #endregion

            internal string RequestLevel
            {
                get { return ReadProperty(RequestLevelProperty); }
                set { LoadProperty(RequestLevelProperty, value); }
            }

            internal Guid ResourceRequestId
            {
                get { return ReadProperty(ResourceRequestIdProperty); }
                set { LoadProperty(ResourceRequestIdProperty, value); }
            }
        }

        /// <summary>
        /// Carries the new id, the source id and the level to the copy overload of
        /// DataPortal_Create. ResourceRequestId is the id the copy will get, not the source.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCopyResourceRequest : CPCriteriaBase<CriteriaCopyResourceRequest>
        {
            public static readonly PropertyInfo<string> RequestLevelProperty = RegisterProperty(c => c.RequestLevel);

            public static readonly PropertyInfo<Guid> ResourceRequestIdProperty =
                RegisterProperty(c => c.ResourceRequestId);

            public static readonly PropertyInfo<Guid> SourceResourceRequestIdProperty =
                RegisterProperty(c => c.SourceResourceRequestId);

            #region Constructors

            internal CriteriaCopyResourceRequest()
            {
                // for generator
            }

            internal CriteriaCopyResourceRequest(Guid newResourceRequestId, Guid sourceResourceRequestId,
                                                 string requestLevel)
            {
                SourceResourceRequestId = sourceResourceRequestId;
                ResourceRequestId = newResourceRequestId;
                RequestLevel = requestLevel;
            }

            #endregion

            internal string RequestLevel
            {
                get { return ReadProperty(RequestLevelProperty); }
                set { LoadProperty(RequestLevelProperty, value); }
            }

            internal Guid ResourceRequestId
            {
                get { return ReadProperty(ResourceRequestIdProperty); }
                set { LoadProperty(ResourceRequestIdProperty, value); }
            }

            internal Guid SourceResourceRequestId
            {
                get { return ReadProperty(SourceResourceRequestIdProperty); }
                set { LoadProperty(SourceResourceRequestIdProperty, value); }
            }
        }

        #endregion


        #region local variables

        /// <summary>
        /// Form fields that DisableField can be asked about. None, Status and Comments are not in
        /// either of its groups, so they are disabled only for read-only callers.
        /// </summary>
        public enum EntityFormField
        {
            None,
            Initiator,
            AssignedResource,
            ResourceManager,
            RequestedResource,
            StaffingWorkgroup,
            Function,
            BillingOffice,
            BillingRole,
            StartDate,
            FinishDate,
            PlannedHours,
            Status,
            Comments
        }


        #region separated functions

        private void AddParameterForUpdateProjectedResource(SqlDatabase db, DbCommand cmd)
        {
            switch (Level)
            {
                case "ENG":
                {
                    db.AddInParameter(cmd, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                    db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid,
                                                 ReadProperty(BillingOfficeIdProperty).DBValue);
                    db.AddInParameter(cmd, "@EstimatedHours", DbType.Decimal,
                                                 ReadProperty(EstimatedHoursProperty));
                    db.AddInParameter(cmd, "@StartDate", DbType.DateTime,
                                                 ReadProperty(StartDateProperty).Date);
                    db.AddInParameter(cmd, "@FinishDate", DbType.DateTime,
                                                 ReadProperty(FinishDateProperty).Date);
                    db.AddInParameter(cmd, "@Functionid", DbType.Guid,
                                                 ReadProperty(FunctionIdProperty).DBValue);
                    db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid,
                                                 ReadProperty(UpdatedByProperty).DBValue);
                    db.AddInParameter(cmd, "@ProjectedResourceId", DbType.Guid,
                                                 ReadProperty(ProjectedResourceIdProperty).DBValue);
                }
                    break;
                case "PRJ":
                {
                    db.AddInParameter(cmd, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                    db.AddInParameter(cmd, "@EstimatedHours", DbType.Decimal,
                                                 ReadProperty(EstimatedHoursProperty));
                    db.AddInParameter(cmd, "@StartDate", DbType.DateTime,
                                                 ReadProperty(StartDateProperty).Date);
                    db.AddInParameter(cmd, "@FinishDate", DbType.DateTime,
                                                 ReadProperty(FinishDateProperty).Date);
                    db.AddInParameter(cmd, "@Functionid", DbType.Guid,
                                                 ReadProperty(FunctionIdProperty).DBValue);
                    db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid,
                                                 ReadProperty(UpdatedByProperty).DBValue);
                    db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid,
                                                 ReadProperty(BillingOfficeIdProperty).DBValue);
                    db.AddInParameter(cmd, "@projectteamid", DbType.Guid,
                                                 ReadProperty(ProjectedResourceIdProperty).DBValue);
                }
                    break;
                case "TSK":
                {
                    db.AddInParameter(cmd, "@plannedHours", DbType.Decimal,
                                                 ReadProperty(EstimatedHoursProperty));
                    db.AddInParameter(cmd, "@PlannedStart", DbType.DateTime,
                                                 ReadProperty(StartDateProperty).Date);
                    db.AddInParameter(cmd, "@PlannedFinish", DbType.DateTime,
                                                 ReadProperty(FinishDateProperty).Date);
                    db.AddInParameter(cmd, "@BillingRole", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                    db.AddInParameter(cmd, "@ForecastStart", DbType.DateTime,
                                                 ReadProperty(StartDateProperty).Date);
                    db.AddInParameter(cmd, "@ForecastFinish", DbType.DateTime,
                                                 ReadProperty(FinishDateProperty).Date);
                    db.AddInParameter(cmd, "@EstimatedHours", DbType.Decimal,
                                                 ReadProperty(EstimatedHoursProperty));
                    db.AddInParameter(cmd, "@Functionid", DbType.Guid,
                                                 ReadProperty(FunctionIdProperty).DBValue);
                    db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid,
                                                 ReadProperty(UpdatedByProperty).DBValue);
                    db.AddInParameter(cmd, "@TaskAssignmentId", DbType.Guid,
                                                 ReadProperty(ProjectedResourceIdProperty).DBValue);
                }
                    break;
            }

            // @EntityType carries Level, which every branch passes to
            // SaveResourceRequestDailyDistributions.
            db.AddInParameter(cmd, "@EntityType", DbType.String, Level);
        }

        /// <summary>
        /// Metadata rules are added first, whenever metadata is present. Without page content, only
        /// those rules exist and none of the custom rules below are added. The custom rules take
        /// their captions from the page content list.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }
            if (pc == null)
            {
                return;
            }
            #region Added Custom Rules

            //HIDDEN PCI RULE
            BusinessRules.AddRule(new GuidRequiredRule(BillingRoleIdProperty, pc.GetPageContentValue("x-"), "60055"));
            //HIDDEN PCI RULE
            BusinessRules.AddRule(new GuidRequiredRule(BillingOfficeIdProperty, pc.GetPageContentValue("x-"), "60055"));

            //HIDDEN PCI RULE
            //Initiator is required.
            BusinessRules.AddRule(new GuidRequiredRule(InitiatorProperty, pc.GetPageContentValue("x-"), "60055"));

            // Set Positive Estimated Hours Rule
            BusinessRules.AddRule(
                new MinValueRule<decimal>(EstimatedHoursProperty, pc.GetPageContentValue("96617"), 0));

            //Comment Mandatory
            BusinessRules.AddRule(
                new ValidateCommentsRule(CommentsProperty, pc.GetPageContentValue("x-")));

            //Start and Finish Rule
            BusinessRules.AddRule(
                new StartDateAndEndDateRule(FinishDateProperty, pc.GetPageContentValue("x-")));

            // A StartDate change also reruns the rules on FinishDate, which are
            // StartDateAndEndDateRule and StartDateAndEndDateChangeRule.
            BusinessRules.AddRule(new Dependency(StartDateProperty, FinishDateProperty));

            //Link to MSP
            BusinessRules.AddRule(
                new ValidateLinkToMSP(null, pc.GetPageContentValue("x-")));

            //Cancel
            BusinessRules.AddRule(
                new ValidateCancelRule(null, pc.GetPageContentValue("x-")));

            // Registered on RoutingResourceId. The Dependency below reruns it whenever
            // CurrentStatus changes.
            BusinessRules.AddRule(
                new ValidateStatusAndAssignedResource(RoutingResourceIdProperty, pc.GetPageContentValue("x-")));

            BusinessRules.AddRule(new Dependency(CurrentStatusProperty, RoutingResourceIdProperty));

            BusinessRules.AddRule(new StartDateAndEndDateChangeRule(FinishDateProperty, pc.GetPageContentValue("x-")));

            #endregion
        }

        /// <summary>
        /// Returns the property's id only if the property appears in OriginalValueMaps. Otherwise
        /// it returns an identity field with a null id, so history rows record only the resources
        /// that were edited.
        /// </summary>
        private IdentityField<Guid?> CheckChanged(PropertyInfo<IdentityField<Guid?>> property)
        {
            var result = new IdentityField<Guid?>(null);

            if (OriginalValueMaps.ContainsKey(property.Name))
            {
                result = new IdentityField<Guid?>(ReadProperty(property).Id);
            }

            return result;
        }

        /// <summary>
        /// Fills the item from Historys.NewItem with the current comment and the edited values. An
        /// unchanged status becomes a null status. Unchanged routing, RM and requested resources
        /// become null ids, while an unchanged manager workgroup becomes Guid.Empty. The item is
        /// saved when DataPortal_Update calls FieldManager.UpdateChildren.
        /// </summary>
        private void CreateTraceHistoryRecordForInsert()
        {
            
            var history = Historys.NewItem();
            history.RequestId = ReadProperty(ResourceRequestIdProperty);
            history.Details = ReadProperty(CommentsProperty);
            history.Status = new IdentityField<string>(OriginalValueMaps.ContainsKey(CurrentStatusProperty.Name)
                                                           ? ReadProperty(CurrentStatusProperty).DBValue.ToString()
                                                           : null);

            history.HistoryResourceId = CheckChanged(RoutingResourceIdProperty);
            history.HistoryRMResourceId = CheckChanged(RMResourceIdProperty);
            history.HistoryRequestedResourceId = CheckChanged(RequestedResourceIdProperty);
            history.HistoryRMWorkgroupId = new IdentityField<Guid?>(OriginalValueMaps.ContainsKey(ManagerWorkgroupIdProperty.Name)
                                                                              ? ReadProperty(ManagerWorkgroupIdProperty).Id
                                                                              : Guid.Empty);

            // History fields
            history.CreatedBy =
                   new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

        }

        /// <summary>
        /// Builds one SQL batch for the current Level that rewrites the projected demand row and
        /// refreshes its daily distributions. The batch recomputes WorkingDays with
        /// FT_GetNumberOfWorkingdays and ConversionToDay with FT_ResourceConversionToDay. Any Level
        /// other than ENG, PRJ or TSK yields only the DECLARE statement.
        /// </summary>
        private String GetUpdateProjectedResourceSQL()
        {
            var sb = new StringBuilder(1000);
            sb.Append(
                "DECLARE @NUllID UNIQUEIDENTIFIER= '"+ NULLID + "' ");
            switch (Level)
            {
                // ENG updates ProjectedResources. The resource for the calendar and the conversion
                // factor is chosen in this order: the assigned ResourceId, the
                // RequestedResourceId, the engagement's AssociatedWorkgroup, and finally @NUllID.
                case "ENG":
                {
                    sb.Append(" UPDATE pr SET ");
                    sb.Append(" BillingRoleId = @BillingRoleId ");
                    sb.Append(" ,BillingOfficeId = @BillingOfficeId ");
                    sb.Append(" ,EstimatedHours = @EstimatedHours ");
                    sb.Append(" ,StartDate = @StartDate ");
                    sb.Append(" ,FinishDate = @FinishDate ");
                    sb.Append(" ,Functionid = @Functionid ");
                    sb.Append(" ,ConversionToDay=t.ConversionToDay ");
                    sb.Append(" ,WorkingDays=f.NumDays ");
                    sb.Append(" ,UpdatedBy = @UpdatedBy, UpdatedOn = GetDate(), WorkingDaysUpdatedOn = getdate() ");
                    sb.Append(" from ProjectedResources pr ");
                    sb.Append(" inner join Engagement e With (Nolock) on pr.EngagementId=e.EngagementId  ");
                    //number of working days from the resource calendar assigned to the resource/workgroup
                    sb.Append(" cross apply dbo.FT_GetNumberOfWorkingdays (isnull(pr.ResourceId, isnull(pr.RequestedResourceId,isnull(e.AssociatedWorkgroup, @NUllID))), @StartDate, @FinishDate ) f ");


                    //info from resource conversion to day based on RequestedResourceId 
                    sb.Append(" cross apply dbo.FT_ResourceConversionToDay ( ");
                    //first, look for assigned Resource; if null, look at RequestedResourceId,
                    //if null, look at AssociatedWorkgroup from the Engagement
                    //if all fails, set to a null ID Guid

                    sb.Append("      Case When isnull(pr.ResourceId, @NUllID)=@NUllID Then ");
                    sb.Append("          Case When isnull(pr.RequestedResourceId, @NUllID)=@NUllID Then ");
                    sb.Append("             Case When isnull(e.AssociatedWorkgroup, @NUllID)=@NUllID Then ");
                    sb.Append("                 @NUllID ");
                    sb.Append("             Else ");
                    sb.Append("                  e.AssociatedWorkgroup ");
                    sb.Append("             End ");
                    sb.Append("          Else ");
                    sb.Append("               pr.RequestedResourceId ");
                    sb.Append("          End ");
                    sb.Append("     Else ");
                    sb.Append("         pr.ResourceId ");
                    sb.Append("     End) t ");


                    // Only the row whose id was sent as @ProjectedResourceId is updated. The
                    // distribution procedure then runs for that same id.
                    sb.Append(" WHERE pr.ProjectedResourceId = @ProjectedResourceId ");

                    // Records for daily usage
                    sb.Append(" EXEC  SaveResourceRequestDailyDistributions @EntityType , @ProjectedResourceId  ");

                    
                }
                    break;
                // PRJ updates projectteam. Without a RequestedResourceId step, the resource chain
                // falls from ResourceId directly to the engagement's AssociatedWorkgroup.
                case "PRJ":
                {
                    sb.Append(" UPDATE pt ");
                    sb.Append(" SET    BillingRoleId = @BillingRoleId ");
                    sb.Append("      , EstimatedHours = @EstimatedHours ");
                    // DemandHours follows the new estimate only while no resource is assigned.
                    // Once a ResourceId is set, the stored DemandHours is kept.
                    sb.Append("      , DemandHours = CASE When isnull(pt.ResourceId, @NUllID)=@NUllID Then @EstimatedHours ELSE  pt.DemandHours END ");
                    sb.Append("      , StartDate = @StartDate ");
                    sb.Append("      , FinishDate = @FinishDate ");
                    sb.Append("      , Functionid = @Functionid ");
                    sb.Append("      , ConversionToDay=t.ConversionToDay ");
                    sb.Append("      , WorkingDays=f.NumDays ");
                    sb.Append("      , updatedon = getdate() ");
                    sb.Append("      , updatedby = @updatedby ");
                    sb.Append("      , Billingofficeid = @Billingofficeid ");
                    sb.Append("      , WorkingDaysUpdatedOn = getdate() ");
                    sb.Append(" from projectteam pt ");
                    sb.Append(" Inner Join Project p With (Nolock) On pt.ProjectId =p.ProjectId  ");
                    sb.Append(" inner join Engagement e With (Nolock) on p.EngagementId=e.EngagementId  ");
                    //number of working days from the resource calendar assigned to the resource/workgroup
                    sb.Append(" cross apply dbo.FT_GetNumberOfWorkingdays (isnull(pt.ResourceId, isnull(e.AssociatedWorkgroup, @NUllID)), @StartDate, @FinishDate ) f ");

                    //info from resource conversion to day based on RequestedResourceId 
                    sb.Append(" cross apply dbo.FT_ResourceConversionToDay ( ");

                    //first, look for assigned Resource;
                    //if null, look at AssociatedWorkgroup from the Engagement
                    //if all fails, set to a null ID Guid
                    sb.Append("      Case When isnull(pt.ResourceId, @NUllID)=@NUllID Then ");
                    sb.Append("           Case When isnull(e.AssociatedWorkgroup, @NUllID)=@NUllID Then ");
                    sb.Append("                @NUllID ");
                    sb.Append("           Else ");
                    sb.Append("                 e.AssociatedWorkgroup ");
                    sb.Append("           End ");
                    sb.Append("      Else ");
                    sb.Append("         pt.ResourceId ");
                    sb.Append("      End) t ");


                    sb.Append(" WHERE pt.projectteamid = @projectteamid ");

                    sb.Append(" EXEC  SaveResourceRequestDailyDistributions @EntityType , @projectteamid ");
                   

                }
                    break;
                // TSK updates TaskAssignment. Planned values always change, forecast and remaining
                // values change only when Statused is 0x0, and SoftBooked is set.
                case "TSK":
                {
                    sb.Append(" DECLARE @ResourceId  UNIQUEIDENTIFIER,  @TaskId UNIQUEIDENTIFIER, @OldBillingRoleId   UNIQUEIDENTIFIER,  @AppliedDate DATE, @CurrentDate DATE = GETDATE() ");
                    // The current resource, task and billing role are captured before the UPDATE
                    // overwrites BillingRole. The history insert at the end needs the old billing
                    // role.
                    sb.Append(" SELECT @ResourceId = ISNULL(ResourceId, @NULLID), @TaskId = TaskId, @OldBillingRoleId = ISNULL(BillingRole, @NULLID)  FROM TaskAssignment  ta WITH(NOLOCK)  WHERE TaskAssignmentId = @TaskAssignmentId ");
                    sb.Append(" UPDATE ta  ");
                    sb.Append(" SET    plannedHours = @plannedHours ");
                    sb.Append("      , PlannedStart = @PlannedStart ");
                    sb.Append("      , PlannedFinish = @PlannedFinish ");
                    sb.Append("      , BillingRole = @BillingRole ");
                    // Statused = 0x0 gates the forecast dates, RemainingHours and
                    // WorkingDaysRemaining together. WorkingDaysRemaining comes from the
                    // forecast-date calendar lookup f1.
                    sb.Append("      , ForecastStart = CASE WHEN Statused = 0x0 THEN @ForecastStart ELSE ForecastStart END ");
                    sb.Append("      , ForecastFinish = CASE WHEN Statused = 0x0 THEN @ForecastFinish ELSE ForecastFinish END ");
                    sb.Append("      , RemainingHours = CASE WHEN Statused = 0x0 THEN @EstimatedHours ELSE RemainingHours END ");
                    sb.Append("      , WorkingDaysRemaining = CASE WHEN Statused = 0x0 THEN f1.NumDays ELSE WorkingDaysRemaining END ");
                    sb.Append("      , Functionid = @Functionid ");
                    sb.Append("      , ConversionToDay=t.ConversionToDay ");
                    sb.Append("      , WorkingDays=f.NumDays ");
                    sb.Append("      , updatedon = getdate() ");
                    sb.Append("      , updatedby = @updatedby ");
                    sb.Append("      , WorkingDaysUpdatedOn = getdate() ");
                    sb.Append("      , SoftBooked = 0x1 ");
                    sb.Append(" from TaskAssignment ta ");
                    sb.Append(" inner join Engagement e With (Nolock) on ta.EngagementId=e.EngagementId  ");
                    //number of working days from the resource calendar assigned to the resource/workgroup
                    //Based on Planned dates
                    sb.Append(" cross apply dbo.FT_GetNumberOfWorkingdays (isnull(ta.ResourceId, isnull(e.AssociatedWorkgroup, @NUllID)), @PlannedStart, @PlannedFinish ) f ");
                    //Based on Forecast dates
                    sb.Append(" cross apply dbo.FT_GetNumberOfWorkingdays (isnull(ta.ResourceId, isnull(e.AssociatedWorkgroup, @NUllID)), @ForecastStart, @ForecastFinish ) f1 ");

                    //info from resource conversion to day based on RequestedResourceId 
                    sb.Append(" cross apply dbo.FT_ResourceConversionToDay ( ");

                    //first, look for assigned Resource; 
                    //if null, look at AssociatedWorkgroup from the Engagement
                    //if all fails, set to a null ID Guid

                    sb.Append("      Case When isnull(ta.ResourceId, @NUllID)=@NUllID Then ");
                    sb.Append("          Case When isnull(e.AssociatedWorkgroup, @NUllID)=@NUllID Then ");
                    sb.Append("              @NUllID ");
                    sb.Append("          Else ");
                    sb.Append("               e.AssociatedWorkgroup ");
                    sb.Append("          End ");
                    sb.Append(" Else ");
                    sb.Append("      ta.ResourceId ");
                    sb.Append(" End) t ");


                    sb.Append(" WHERE TaskAssignmentId = @TaskAssignmentId ");


                    sb.Append(" EXEC  SaveResourceRequestDailyDistributions @EntityType , @TaskAssignmentId ");

                    // A history row is written only when the assignment has a resource, an old
                    // billing role was set, and the new role differs from it. A NULL new role
                    // counts as @NULLID in that comparison.
                    sb.Append(" IF @ResourceId <> @NULLID AND  @OldBillingRoleId <> @NULLID AND @OldBillingRoleId <> ISNULL(@BillingRole, @NULLID) ");
                    sb.Append(" BEGIN ");
                    sb.Append("      SELECT @AppliedDate = MAX(AppliedDate) FROM TaskAssignmentHistory  WITH(NOLOCK) WHERE TaskId = @TaskId AND ResourceId = @ResourceId ");
                    // The applied date is today when there is no earlier history or the latest
                    // entry is before today. Otherwise it is one day after the latest entry. For
                    // example, a latest AppliedDate of today yields tomorrow, and one of last week
                    // yields today.
                    sb.Append("      IF @AppliedDate IS NULL OR @AppliedDate<@CurrentDate ");
                    sb.Append("          SET @AppliedDate = @CurrentDate ");
                    sb.Append("      ELSE ");
                    sb.Append("          SET  @AppliedDate = DATEADD(dd, 1, @AppliedDate) ");
                    // The inserted row records the old billing role, taken from @OldBillingRoleId,
                    // with the current user as ChangedBy.
                    sb.Append(" INSERT INTO TaskAssignmentHistory(CustomerId, EngagementID, ProjectId, TaskId, GlobalWorkGroupId, WorkGroupId, ResourceId, TaskAssignmentHistoryId, BillingRole, ChangedDate, ChangedBy, AppliedDate) ");
                    sb.Append(" SELECT ta.CustomerId, ta.EngagementID, ta.ProjectId, ta.TaskId, ta.GlobalWorkGroupId, ta.WorkGroupId, ta.ResourceId, NEWID(), @OldBillingRoleId, GETDATE(), @updatedby, @AppliedDate ");
                    sb.Append(" FROM TaskAssignment ta  WITH (NOLOCK) WHERE ta.TaskAssignmentId= @TaskAssignmentId ");
                    sb.Append(" END ");

                }
                    break;
            }

            return sb.ToString();
        }


        /// <summary>
        /// Runs in the caller's transaction. An edited status, meaning CurrentStatus appears in
        /// OriginalValueMaps, selects a workflow procedure. Any other status code runs nothing. An
        /// unedited status runs session post-processing, and only when SessionRequestId is not
        /// Guid.Empty.
        /// </summary>
        private void ProcessWorkflowOperations(DbTransaction tx)
        {
            //if the status was changed, then run post-processing stored procedures based on the state 
            //engine:  Approved, Cancelled, Assigned

            if (OriginalValueMaps.ContainsKey(CurrentStatusProperty.Name))
            {
                var db = CPUtilities.CreateDatabase();

                // The status id is upper-cased, so the codes below match regardless of case.
                switch (ReadProperty(CurrentStatusProperty).Id.ToUpper())
                {
                    // WFCALC_Approve gets the request id, the entity name, an empty step id, the
                    // session request id and the current user. @strOutput is declared so the
                    // parameter list matches, but its value is not read here.
                    case "APR":
                    {
                        using (var cmd = CPUtilities.GetStoredProcCommand(db, "WFCALC_Approve"))
                        {
                            cmd.Connection = tx.Connection;
                            cmd.Transaction = tx;

                                db.AddInParameter(cmd, "@EntityId", DbType.Guid,
                                                      ReadProperty(ResourceRequestIdProperty));
                                db.AddInParameter(cmd, "@Entity", DbType.String,
                                                      "RESOURCEREQUEST");
                                db.AddInParameter(cmd, "@StepId", DbType.Guid,
                                                      Guid.Empty);
                                db.AddInParameter(cmd, "@InternalRequestId", DbType.Guid,
                                                      ReadProperty(SessionRequestIdProperty));
                                db.AddInParameter(cmd, "@ResourceId", DbType.Guid,
                                                      new Guid(
                                                          ApplicationContext.GlobalContext["LoggedInUser"].ToString()));



                            //Add default null parameters (needed for parameter matching)
                                db.AddOutParameter(cmd, "@strOutput", DbType.String,
                                                       255);

                            cmd.ExecuteNonQuery();
                        }
                        break;
                    }
                        // These four codes share WFCALC_Cancel, which unlike approve and assign is
                        // not given @InternalRequestId.
                        case "CAI":
                        case "CAN":
                        case "CAR":
                        case "REJ":
                    {
                        using (var cmd = CPUtilities.GetStoredProcCommand(db, "WFCALC_Cancel"))
                        {
                            cmd.Connection = tx.Connection;
                            cmd.Transaction = tx;

                                db.AddInParameter(cmd, "@EntityId", DbType.Guid,
                                                      ReadProperty(ResourceRequestIdProperty));
                                db.AddInParameter(cmd, "@Entity", DbType.String,
                                                  "RESOURCEREQUEST");
                                db.AddInParameter(cmd, "@StepId", DbType.Guid,
                                                  Guid.Empty);
                                db.AddInParameter(cmd, "@ResourceId", DbType.Guid,
                                                      new Guid(
                                                          ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                            //Add default null parameters (needed for parameter matching)
                                db.AddOutParameter(cmd, "@strOutput", DbType.String,
                                                       255);

                            cmd.ExecuteNonQuery();
                        }
                        break;
                    }
                    // WFCALC_Assign takes the same parameters as the approve call.
                    case "ASG":
                    {
                        using (var cmd = CPUtilities.GetStoredProcCommand(db, "WFCALC_Assign"))
                        {
                            cmd.Connection = tx.Connection;
                            cmd.Transaction = tx;

                                db.AddInParameter(cmd, "@EntityId", DbType.Guid,
                                                      ReadProperty(
                                                          ResourceRequestIdProperty));
                                db.AddInParameter(cmd, "@Entity", DbType.String,
                                                      "RESOURCEREQUEST");
                                db.AddInParameter(cmd, "@StepId", DbType.Guid,
                                                      Guid.Empty);
                                    db.AddInParameter(cmd, "@InternalRequestId", DbType.Guid,
                                                          ReadProperty(
                                                              SessionRequestIdProperty));
                                db.AddInParameter(cmd, "@ResourceId", DbType.Guid,
                                                      new Guid(
                                                          ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                            //Add default null parameters (needed for parameter matching)
                                db.AddOutParameter(cmd, "@strOutput", DbType.String,
                                                       255);

                            cmd.ExecuteNonQuery();
                        }
                        break;

                    }
                }
            }
            else
            {
                var db = CPUtilities.CreateDatabase();

                // Trigger this sp when Accept a request in session
                //Approve = "APR", Cancel = "CAN", Reject = "REJ", Draft = "LOC", Referral = "REF", Update = "ADJ", Assigned = "ASG"
                var guid = Guid.Empty;
                // Post-processing is skipped when SessionRequestId is Guid.Empty.
                if (!guid.Equals(SessionRequestId))
                {
                    // WFResourceRequestPostProcessing receives the session request id, the request
                    // id, the current user and Level as @RequestType.
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "WFResourceRequestPostProcessing"))
                    {
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;

                            db.AddInParameter(cmd, "@InternalRequestId", DbType.Guid,
                                                  ReadProperty(SessionRequestIdProperty));
                            db.AddInParameter(cmd, "@EntityId", DbType.Guid,
                                                  ReadProperty(ResourceRequestIdProperty));
                            db.AddInParameter(cmd, "@Updatedby", DbType.Guid,
                                                  new Guid(
                                                      ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                            db.AddInParameter(cmd, "@RequestType", DbType.String, ReadProperty(LevelProperty));

                        cmd.ExecuteNonQuery();
                    }
                }
            }
        }
        
       

        /// <summary>
        /// check if the user has access to the initiaor right
        /// this function is created for deal with the situation where a ResourceRequest is not created by the current logged in user
        /// and current logged in resource needs initiator access to give permissions
        /// </summary>
        /// <param name="loggedInResourceId">The logged in resource ID</param>
        /// <returns>boolean value</returns>
        private bool UserHasInitiatorRights(string loggedInResourceId)
        {
            // Same caching scheme as UserHasFullEditAccess. A new resource clears _hasEditRights,
            // so both cached answers always belong to _currentLoggedInResourceId. A malformed id
            // string throws on parsing.
            var resourceId = new Guid(loggedInResourceId);

            if (resourceId == _currentLoggedInResourceId && _hasInitiatorRights.HasValue)
                return _hasInitiatorRights.Value;

            if (resourceId != _currentLoggedInResourceId)
                _hasEditRights = null;
            _currentLoggedInResourceId = resourceId;
            _hasInitiatorRights = ResourceRequestCommand.HasInitiatorAccess(ResourceRequestId, resourceId).bRet;
            return _hasInitiatorRights ?? true;
        }

        private void PublishDemandChanges(ChangeType changeType, Guid entityId)
        {
            
            // TryParse leaves Guid.Empty when the context value is missing or not a Guid, so
            // publishing goes ahead with empty user or session ids instead of throwing.
            Guid.TryParse(ApplicationContext.GlobalContext["LoggedInUser"]?.ToString(), out var gLoggedInUser);
            Guid.TryParse(ApplicationContext.GlobalContext["SessionId"]?.ToString(), out var gSessionId);

            DemandType demandType;
            
            // The demand type comes from which ids are set. With no project and no task it is
            // Engagement, with a project but no task it is Project, and any request with a task is
            // Task, even without a project.
            if (ProjectId.IsEmpty && TaskId.IsEmpty)
            {
                demandType = DemandType.Engagement;
            }
            else if (!ProjectId.IsEmpty && TaskId.IsEmpty)
            {
                demandType = DemandType.Project;
            }
            else
            {
                demandType = DemandType.Task;
            }

            // Outside an HTTP request, HttpContext.Current is null and the URL argument is null.
            // Exactly one change, for the given entity id, is published per call.
            DemandChangePublisher.PublishDemandChanges(gLoggedInUser, gSessionId, System.Web.HttpContext.Current?.Request.Url, new List<DemandChange>()
            {
                new DemandChange(changeType, entityId)
            }, demandType);
        }

        /// <summary>
        /// Runs the Level-specific batch from GetUpdateProjectedResourceSQL on the transaction's
        /// connection. AddParameterForUpdateProjectedResource must supply the parameter names for
        /// the same Level.
        /// </summary>
        private void UpdateProjectedResource(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();

            using (var cmd = CPUtilities.GetSqlStringCommand(db, GetUpdateProjectedResourceSQL()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                AddParameterForUpdateProjectedResource(db, cmd);

                cmd.ExecuteNonQuery();
            }
        }

        private void UpdateProjectedResourceQualification(DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();

            // Qualification_SaveAll runs inside the caller's transaction. It receives only the
            // current user and the raw QualificationXML string.
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "Qualification_SaveAll"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                    db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid,
                                          new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    db.AddInParameter(cmd, "@STRXML", DbType.String,
                                          ReadProperty(QualificationXMLProperty));

                cmd.ExecuteNonQuery();
            }
        }

        #endregion

        #endregion
    }
}
