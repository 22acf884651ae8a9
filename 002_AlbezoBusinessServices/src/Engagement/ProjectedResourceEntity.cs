/*
 * Holds one projected resource line of an engagement as a CSLA child business object. Its fields
 * are loaded from a data reader, checked by metadata-driven and custom rules, and written to the
 * ProjectedResources table inside the caller's transaction. Child_Create and Child_Fetch prepare
 * identity fields and then run CheckRules. Child_Insert and Child_Update stamp the logged-in user,
 * recompute WorkingDays and ConversionToDay from a resource, request or workgroup id, then run SQL
 * that also rebuilds the line's daily distribution. After the row is written, qualifications are
 * saved when QualificationXML is non-empty and a resource request is created when SubmitReq is
 * set, while updates and deletes record a DemandChange on the parent EngagementEntity reached as
 * Parent.Parent.
 */
using Albezo.BusinessServices.Resource;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla.Rules;
using System;
using System.Data.Common;
using System.Text;
using System.Data;
using Csla;
using Csla.Core;
using Albezo.BusinessServices.Publishers;
using Albezo.CommonServices.Framework;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// Child object held in a ProjectedResourceEntityList whose own parent is an EngagementEntity;
    /// the save methods and ValidateResourceRequestRule cast Parent and Parent.Parent to those
    /// types, so they assume that chain is in place.
    /// </summary>
    [Serializable]
    public class ProjectedResourceEntity : CPBusinessBase<ProjectedResourceEntity>, IMetadata
    {
        #region Metadata
        /// <summary>
        /// Used in place of an absent id: the rules treat an id whose DBValue equals it as unset,
        /// and the save and request code parse it into a Guid when no other id is available.
        /// </summary>
        private const string NULLID = "00000000-0000-0000-0000-000000000000";
        /// <summary>
        /// Each read builds a new MetadataCache and asks it for the ProjectedResourceEntity entry;
        /// nothing is kept on the instance between reads.
        /// </summary>
        public MetaDataEntityList MetaData { get { return new MetadataCache().Get("ProjectedResourceEntity"); } }
        #endregion
        #region Property Definitions
        /// <summary>
        /// Key of the row: the WHERE key of the update, the only id handed to the daily
        /// distribution procedure, the EntityId of a created resource request, and required to be a
        /// non-empty Guid by a GuidRequiredRule.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> ProjectedResourceIDProperty = RegisterProperty<System.Guid>(p => p.ProjectedResourceID);
        public System.Guid ProjectedResourceID
        {
          get {   return GetProperty(ProjectedResourceIDProperty); }
          set {   SetProperty(ProjectedResourceIDProperty, value); }
        }
        /// <summary>
        /// Identity fields pair an id with display text taken from extra reader columns; only their
        /// DBValue is sent to the database on save.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> BillingRoleIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.BillingRoleId);
        public IdentityField<System.Guid?> BillingRoleId
        {
          get {   return GetProperty(BillingRoleIdProperty); }
          set {   SetProperty(BillingRoleIdProperty, value); }
        }
        /// <summary>
        /// StartDate and FinishDate bound the working-day count computed at save time and are
        /// compared by ValidateStartFinishDateRule; both are cast to DateTime in the save methods.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(p => p.StartDate);
        public SmartDate StartDate
        {
          get {   return GetProperty(StartDateProperty); }
          set {   SetProperty(StartDateProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> FinishDateProperty = RegisterProperty<SmartDate>(p => p.FinishDate);
        public SmartDate FinishDate
        {
          get {   return GetProperty(FinishDateProperty); }
          set {   SetProperty(FinishDateProperty, value); }
        }
        /// <summary>
        /// With RequestedResourceId, one of the two ids ValidateResourceRequestRule guards for
        /// external clients; ResourceId also comes first when the save methods pick the working-day
        /// source.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> ResourceIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.ResourceId);
        public IdentityField<System.Guid?> ResourceId
        {
          get {   return GetProperty(ResourceIdProperty); }
          set {   SetProperty(ResourceIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<System.Guid?>> RequestedResourceIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.RequestedResourceId);
        public IdentityField<System.Guid?> RequestedResourceId
        {
          get {   return GetProperty(RequestedResourceIdProperty); }
          set {   SetProperty(RequestedResourceIdProperty, value); }
        }
        /// <summary>
        /// Loaded from the reader but never sent back: the insert stamps CreatedOn and UpdatedOn
        /// with the server's GetDate(), and the update stamps UpdatedOn the same way.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
          get {   return GetProperty(CreatedOnProperty); }
          set {   SetProperty(CreatedOnProperty, value); }
        }
        /// <summary>
        /// Replaced with the logged-in user on insert and kept on update; its id is also sent as
        /// the user to Qualification_SaveAll and as the initiator to CreateResourceRequest.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);
        public IdentityField<System.Guid> CreatedBy
        {
          get {   return GetProperty(CreatedByProperty); }
          set {   SetProperty(CreatedByProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
          get {   return GetProperty(UpdatedOnProperty); }
          set {   SetProperty(UpdatedOnProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<System.Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.UpdatedBy);
        public IdentityField<System.Guid?> UpdatedBy
        {
          get {   return GetProperty(UpdatedByProperty); }
          set {   SetProperty(UpdatedByProperty, value); }
        }
        /// <summary>
        /// Bounded by the min and max rules registered in AddRules; on update, a change to it makes
        /// AddDemandChangeToPublish record a demand change.
        /// </summary>
        public static readonly PropertyInfo<System.Decimal?> EstimatedHoursProperty = RegisterProperty<System.Decimal?>(p => p.EstimatedHours);
        public System.Decimal? EstimatedHours
        {
          get {   return GetProperty(EstimatedHoursProperty); }
          set {   SetProperty(EstimatedHoursProperty, value); }
        }
        public static readonly PropertyInfo<System.String> CommentsProperty = RegisterProperty<System.String>(p => p.Comments);
        public System.String Comments
        {
          get {   return GetProperty(CommentsProperty); }
          set {   SetProperty(CommentsProperty, value); }
        }
        public static readonly PropertyInfo<System.Boolean> IgnoreRoleInSearchProperty = RegisterProperty<System.Boolean>(p => p.IgnoreRoleInSearch);
        public System.Boolean IgnoreRoleInSearch
        {
          get {   return GetProperty(IgnoreRoleInSearchProperty); }
          set {   SetProperty(IgnoreRoleInSearchProperty, value); }
        }
        public static readonly PropertyInfo<System.Boolean> AllSkillsProperty = RegisterProperty<System.Boolean>(p => p.AllSkills);
        public System.Boolean AllSkills
        {
          get {   return GetProperty(AllSkillsProperty); }
          set {   SetProperty(AllSkillsProperty, value); }
        }
        public static readonly PropertyInfo<System.Boolean> TaskCreatedProperty = RegisterProperty<System.Boolean>(p => p.TaskCreated);
        public System.Boolean TaskCreated
        {
          get {   return GetProperty(TaskCreatedProperty); }
          set {   SetProperty(TaskCreatedProperty, value); }
        }
        /// <summary>
        /// Plain nullable Guid, passed to SQL as it is rather than through a DBValue.
        /// </summary>
        public static readonly PropertyInfo<System.Guid?> TaskIDProperty = RegisterProperty<System.Guid?>(p => p.TaskID);
        public System.Guid? TaskID
        {
          get {   return GetProperty(TaskIDProperty); }
          set {   SetProperty(TaskIDProperty, value); }
        }
        /// <summary>
        /// Loaded for display only; neither the insert nor the update statement writes it.
        /// </summary>
        public static readonly PropertyInfo<System.String> TaskNameProperty = RegisterProperty<System.String>(p => p.TaskName);
        public System.String TaskName
        {
          get {   return GetProperty(TaskNameProperty); }
          set {   SetProperty(TaskNameProperty, value); }
        }
        /// <summary>
        /// Loaded with the CurrentStatus and RequestNumber columns as its display parts.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> RequestIDProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.RequestID);
        public IdentityField<System.Guid?> RequestID
        {
          get {   return GetProperty(RequestIDProperty); }
          set {   SetProperty(RequestIDProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<System.Guid?>> FunctionIdProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.FunctionId);
        public IdentityField<System.Guid?> FunctionId
        {
          get {   return GetProperty(FunctionIdProperty); }
          set {   SetProperty(FunctionIdProperty, value); }
        }
        public static readonly PropertyInfo<System.Boolean> ResPlanningUpdatedProperty = RegisterProperty<System.Boolean>(p => p.ResPlanningUpdated);
        public System.Boolean ResPlanningUpdated
        {
          get {   return GetProperty(ResPlanningUpdatedProperty); }
          set {   SetProperty(ResPlanningUpdatedProperty, value); }
        }
        public static readonly PropertyInfo<System.Boolean> CapitalProperty = RegisterProperty<System.Boolean>(p => p.Capital);
        public System.Boolean Capital
        {
          get {   return GetProperty(CapitalProperty); }
          set {   SetProperty(CapitalProperty, value); }
        }
        public static readonly PropertyInfo<System.Boolean> SoftBookedProperty = RegisterProperty<System.Boolean>(p => p.SoftBooked);
        public System.Boolean SoftBooked
        {
          get {   return GetProperty(SoftBookedProperty); }
          set {   SetProperty(SoftBookedProperty, value); }
        }
        /// <summary>
        /// Required by a GuidRequiredRule; this is the line's own office, apart from the
        /// engagement's BillingOfficeId that ValidateResourceRequestRule reads.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> BillingOfficeIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.BillingOfficeId);
        public IdentityField<System.Guid> BillingOfficeId
        {
          get {   return GetProperty(BillingOfficeIdProperty); }
          set {   SetProperty(BillingOfficeIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<System.Guid>> InitiatorIdProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.InitiatorId);
        public IdentityField<System.Guid> InitiatorId
        {
          get {   return GetProperty(InitiatorIdProperty); }
          set {   SetProperty(InitiatorIdProperty, value); }
        }
        /// <summary>
        /// The setter is internal, so only this assembly can change it; it is loaded from the
        /// reader and written by neither save statement.
        /// </summary>
        public static readonly PropertyInfo<System.Int64> CPRowIDProperty = RegisterProperty<System.Int64>(p => p.CPRowID);
        public System.Int64 CPRowID
        {
          get {   return GetProperty(CPRowIDProperty); }
          internal set {   SetProperty(CPRowIDProperty, value); }
        }
        /// <summary>
        /// When true after an insert or update, SubmitResourceRequest runs in the same transaction;
        /// this flag and the Req fields below are not columns written to ProjectedResources and
        /// Fetch never loads them.
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> SubmitReqProperty = RegisterProperty<System.Boolean>(p => p.SubmitReq);
        public System.Boolean SubmitReq
        {
          get {   return GetProperty(SubmitReqProperty); }
          set {   SetProperty(SubmitReqProperty, value); }
        }
        /// <summary>
        /// Resource asked for in a submitted request; when null, the workgroup lookup uses NULLID
        /// instead, and a change to it on update counts as a demand change.
        /// </summary>
        public static readonly PropertyInfo<System.Guid?> ReqResourceIdProperty = RegisterProperty<System.Guid?>(p => p.ReqResourceId);
        public System.Guid? ReqResourceId
        {
          get {   return GetProperty(ReqResourceIdProperty); }
          set {   SetProperty(ReqResourceIdProperty, value); }
        }
        public static readonly PropertyInfo<System.String> ReqCommentsProperty = RegisterProperty<System.String>(p => p.ReqComments);
        public System.String ReqComments
        {
          get {   return GetProperty(ReqCommentsProperty); }
          set {   SetProperty(ReqCommentsProperty, value); }
        }
        public static readonly PropertyInfo<System.Decimal?> ReqQuantityProperty = RegisterProperty<System.Decimal?>(p => p.ReqQuantity);
        public System.Decimal? ReqQuantity
        {
          get {   return GetProperty(ReqQuantityProperty); }
          set {   SetProperty(ReqQuantityProperty, value); }
        }
        /// <summary>
        /// XML handed unchanged to Qualification_SaveAll; both save methods skip that step while
        /// its length is zero.
        /// </summary>
        public static readonly PropertyInfo<System.String> QualificationXMLProperty = RegisterProperty<System.String>(p => p.QualificationXML);
        public System.String QualificationXML
        {
          get {   return GetProperty(QualificationXMLProperty); }
          set {   SetProperty(QualificationXMLProperty, value); }
        }
        /// <summary>
        /// Recomputed on every insert and update from StartDate, FinishDate and the chosen
        /// resource, request or workgroup id, so a value set by a caller is replaced before it is
        /// written.
        /// </summary>
        public static readonly PropertyInfo<System.Int32> WorkingDaysProperty = RegisterProperty<System.Int32>(p => p.WorkingDays);
        public System.Int32 WorkingDays
        {
          get {   return GetProperty(WorkingDaysProperty); }
          set {   SetProperty(WorkingDaysProperty, value); }
        }
        /// <summary>
        /// Recomputed at each save from the same id as WorkingDays and written beside it.
        /// </summary>
        public static readonly PropertyInfo<System.Decimal> ConversionToDayProperty = RegisterProperty<System.Decimal>(p => p.ConversionToDay);
        public System.Decimal ConversionToDay
        {
          get {   return GetProperty(ConversionToDayProperty); }
          set {   SetProperty(ConversionToDayProperty, value); }
        }
        /// <summary>
        /// EstimatedDays and EstimatedFTE are loaded from the reader but are part of neither save
        /// statement.
        /// </summary>
        public static readonly PropertyInfo<System.Decimal?> EstimatedDaysProperty = RegisterProperty<System.Decimal?>(p => p.EstimatedDays);
        public System.Decimal? EstimatedDays
        {
          get { return GetProperty(EstimatedDaysProperty); }
          set { SetProperty(EstimatedDaysProperty, value); }
        }
        public static readonly PropertyInfo<System.Decimal?> EstimatedFTEProperty = RegisterProperty<System.Decimal?>(p => p.EstimatedFTE);
        public System.Decimal? EstimatedFTE
        {
          get { return GetProperty(EstimatedFTEProperty); }
          set { SetProperty(EstimatedFTEProperty, value); }
        }

        #endregion
        #region Business Rules

        /// <summary>
        /// CSLA calls this once per type; it loads translated page content and the entity's
        /// metadata through BusinessRulesLoaderCommand, then registers both sets of rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            #region Get rule data

            // Page content keys whose translated messages the loader returns in rules.PageContent,
            // from which AddRules takes the message text for its rules.
            MobileList<String> args = new MobileList<string>();
            args.Add("95031");
            args.Add("96952");
            args.Add("56556");

            // Its PageContent and MetaData may each be null; AddRules then skips the matching
            // group of rules.
            BusinessRulesLoaderCommand rules = BusinessRulesLoaderCommand.Execute(args, "ProjectedResourceEntity");

            #endregion

            AddRules(rules.PageContent, rules.MetaData);
        }

        /// <summary>
        /// Metadata rules are added in UI mode first; the fixed rules follow only when page content
        /// was loaded, so without it the entity keeps just the base and metadata rules.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
                metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.UI);

            if (pc != null)
            {
                // Both ids must hold a non-empty Guid; the message text is looked up under the X-
                // keys of the loaded page content.
                BusinessRules.AddRule(new GuidRequiredRule(ProjectedResourceIDProperty, pc.GetPageContentValue("X-ProjectedResourceID"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(BillingOfficeIdProperty, pc.GetPageContentValue("X-BillingOfficeId"), "60055", -9));

                //This is to validate EstimatedHours whichever positive decimal value is allowed.
                BusinessRules.AddRule(new MinValueRule<decimal>(EstimatedHoursProperty, pc.GetPageContentValue("62337"), "95031", 0.0m));
                // Together with the minimum rule this bounds EstimatedHours: a value of -1 breaks
                // the minimum of 0.0 and 100000 breaks the maximum of 99999.999.
                BusinessRules.AddRule(new MaxValueRule<decimal>(EstimatedHoursProperty, pc.GetPageContentValue("62337"), "96952", 99999.999m));

                // Object-level rule with no primary property, comparing StartDate with FinishDate;
                // its message is the page content for key 56556.
                BusinessRules.AddRule(new ValidateStartFinishDateRule(null, pc.GetPageContentValue("56556"), "", -9));
                // Object-level rule whose captions are the translated singular titles of Resource
                // and Engagement, later lowercased into the messages it raises.
                BusinessRules.AddRule(new ValidateResourceRequestRule(null, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Engagement").Description, -1));
            }
        }

        /// <summary>
        /// Keeps external-client lines consistent with the billing office's task restriction
        /// setting, which it reads through CheckCommand.TaskRestrict each time it runs.
        /// </summary>
        private class ValidateResourceRequestRule : CPBusinessRule
        {
            /// <summary>
            /// Captions are stored as given; Execute lowercases them when it formats a message.
            /// </summary>
            public string EngagementCaption
            {
                get;
                private set;
            }
            public string ResourceCaption
            {
                get;
                private set;
            }

            /// <summary>
            /// Passes the captions on to the base rule and keeps copies for building messages.
            /// </summary>
            public ValidateResourceRequestRule(IPropertyInfo primaryProperty, String resourceCaption, String engagementCaption, int apiErrorCode) : base(primaryProperty, resourceCaption, engagementCaption, apiErrorCode)
            {
                EngagementCaption = engagementCaption;
                ResourceCaption = resourceCaption;
            }

            /// <summary>
            /// Adds at most one error per run, returning after the first; it does nothing when
            /// ExternalClient is false, when the engagement's BillingOfficeId is empty, or for an
            /// existing line that is unchanged or deleted.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                // These hold the string form of the current ids for comparison; they stay empty
                // unless the update branch fills them.
                String sResourceId;
                String sRequestedResourceId;
                //Adding the empty guid to check the Advanced setting define in the Billing office level i.e Enable project task level restriction.
                //If this setting enabled then the resource Id assign at the project level is empty and the user change to project team level it must not allow.
                //Similary If the setting disabled than the Requested resource id must be empty and when user disable the Resource in Request RIM engine through 
                //Resource request it must not allow to switch Team sharing to project level.
                sResourceId = string.Empty;
                sRequestedResourceId = string.Empty;
                // The target is cast directly, since only this class registers the rule.
                ProjectedResourceEntity prEntity = (ProjectedResourceEntity)context.Target;

                //if this is an external client, then we do not allow to remove or change the resource ids
                //this is because we do not want the internal user to take away the external client's control over assigning a resource
                if (prEntity.ExternalClient)
                {
                    // Grandparent reached through the owning list; its BillingOfficeId decides
                    // which restriction applies.
                    var eeEntity = (EngagementEntity)prEntity.Parent.Parent;

                    //When the new projected resource is added is should not contain the resource id.
                    if (prEntity.IsNew)
                    {
                        if (!eeEntity.BillingOfficeId.IsEmpty)
                        {
                            //Check the task restricted or not from Billing Office Level either it should resource or No restriction.
                            //Here define the caption of resource as well as engagement translated based on the user language setting and validation message also.
                            if (CheckCommand.TaskRestrict((Guid)eeEntity.BillingOfficeId.Id).EnablePrjTskRestriction)
                            {
                                // With the restriction enabled, a new line may not carry a
                                // resource: an empty field or one whose DBValue equals NULLID
                                // passes, and any other id raises message 62788.
                                if (!prEntity.ResourceId.IsEmpty && (Guid)prEntity.ResourceId.DBValue != new Guid(NULLID))
                                {
                                    // Message 62788 is formatted with the engagement caption and
                                    // then the resource caption, both lowercased.
                                    String strCaption = PageContentNameValueList.GetStrings("62788").GetPageContentValue("62788", EngagementCaption.ToLower(), ResourceCaption.ToLower());
                                    context.AddErrorResult(strCaption);
                                    return;
                                }
                            }
                            else
                            {
                                // With the restriction disabled, a new line may not carry a
                                // requested resource; the same emptiness test is applied to
                                // RequestedResourceId.
                                if (!prEntity.RequestedResourceId.IsEmpty && (Guid)prEntity.RequestedResourceId.DBValue != new Guid(NULLID))
                                {
                                    String strCaption = PageContentNameValueList.GetStrings("62791").GetPageContentValue("62791", EngagementCaption.ToLower(),
                                                     ResourceCaption.ToLower());
                                    context.AddErrorResult(strCaption);
                                    return;
                                }
                            }
                        }
                    }
                        //When an projected resource is UPDATED..Then check the following:
                        //    1. If the task restrict option is enabled in Billing office level, Check Resource Exist in Projected Resource for the engagement.If Resource Exist than must not allow to remove the Resource.
                        //     2.If the Task restricted or No Restrict YES,If the resource Id is assigned already,the user trying to remove the resource by enabling RR Team sharing.
                        else if (prEntity.IsDirty && !prEntity.IsDeleted && !eeEntity.BillingOfficeId.IsEmpty)
                    {
                        //Check the task restricted or not from Billing Office Level either it should resource or Resource request.
                        if (CheckCommand.TaskRestrict((Guid)eeEntity.BillingOfficeId.Id).EnablePrjTskRestriction)
                        {
                            //if resource Id not exist then assign the empty guid to string variable.
                            if (prEntity.ResourceId.IsEmpty) sResourceId = NULLID;
                            else sResourceId = prEntity.ResourceId.Id.ToString();

                            //Checking the original value of the resource and comparing to new value.Resource Id cannot be changed to empty.
                            if (prEntity.OriginalValueMaps.ContainsKey("ResourceId") && string.Compare(prEntity.OriginalValueMaps["ResourceId"].Value.ToString(), sResourceId, true) != 0)
                            {
                                // Reached when the current ResourceId string, NULLID when empty,
                                // differs case-insensitively from the recorded original; an
                                // original id replaced by an empty field compares against NULLID
                                // and fails, as does a switch to another id, while no original
                                // entry for ResourceId means no error.
                                String strCaption = PageContentNameValueList.GetStrings("62806").GetPageContentValue("62806", EngagementCaption.ToLower(), ResourceCaption.ToLower());
                                context.AddErrorResult(strCaption);
                                return;
                            }
                        }
                        else
                        {
                            //if resource request Id not exist then assign the empty guid to string variable.
                            if (prEntity.RequestedResourceId.IsEmpty) sRequestedResourceId = NULLID;
                            else sRequestedResourceId = prEntity.RequestedResourceId.Id.ToString();

                            //Checking the original value of the resource request and comparing to new value.Resource request Id cannot be changed to empty.
                            if (prEntity.OriginalValueMaps.ContainsKey("RequestedResourceId") && string.Compare(prEntity.OriginalValueMaps["RequestedResourceId"].Value.ToString(), sRequestedResourceId, true) != 0)
                            {
                                // Same comparison for RequestedResourceId when the restriction is
                                // disabled; it is the last check, so no return follows.
                                String strCaption = PageContentNameValueList.GetStrings("62807").GetPageContentValue("62807", EngagementCaption.ToLower(),
                                                    ResourceCaption.ToLower());
                                context.AddErrorResult(strCaption);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Object-level rule that flags a start date later than the finish date.
        /// </summary>
        private class ValidateStartFinishDateRule : CPBusinessRule
        {
            /// <summary>
            /// strCaption1 is the message Execute raises when the dates are out of order.
            /// </summary>
            public string strCaption1
            {
                get;
                private set;
            }
            public string strCaption2
            {
                get;
                private set;
            }
            public ValidateStartFinishDateRule(IPropertyInfo primaryProperty, String sCaption1, String sCaption2, int apiErrorCode) : base(primaryProperty, sCaption1, sCaption2, apiErrorCode)
            {
                strCaption1 = sCaption1;
                strCaption2 = sCaption2;
            }

            /// <summary>
            /// Both dates must be set; if either is empty no check is made.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                ProjectedResourceEntity prEntity = (ProjectedResourceEntity)context.Target;
                if (!prEntity.StartDate.IsEmpty)
                {
                    if (!prEntity.FinishDate.IsEmpty)
                    {
                        // An error is added only when CompareTo returns 1: start on day 10 with
                        // finish on day 9 fails, while equal dates pass.
                        if (prEntity.StartDate.CompareTo(prEntity.FinishDate) == 1)
                        {
                            context.AddErrorResult(strCaption1);
                        }
                    }
                }
            }
        }


        #endregion
        #region Factory Methods
        /// <summary>
        /// Turns off CSLA's IEditableObject handling so data binding calls do not open or close
        /// edit levels on this object.
        /// </summary>
        public ProjectedResourceEntity()
        {
            DisableIEditableObject = true;
        }
        /// <summary>
        /// Child creation through the data portal, which lands in Child_Create with the parent
        /// engagement as criteria.
        /// </summary>
        internal static ProjectedResourceEntity NewProjectedResourceEntity(EngagementEntity parent)
        {
            return DataPortal.CreateChild<ProjectedResourceEntity>(new SingleCriteria<ProjectedResourceEntity, EngagementEntity>(parent));
        }

        /// <summary>
        /// Builds one child from the reader's current row through Child_Fetch; the caller owns the
        /// reader and its position.
        /// </summary>
        internal static ProjectedResourceEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectedResourceEntity>(reader);
        }
        /// <summary>
        /// Root creation with a fresh Guid as criteria; the overload below lets the caller supply
        /// the id.
        /// </summary>
        public static ProjectedResourceEntity NewProjectedResource()
        {
            return DataPortal.Create<ProjectedResourceEntity>(new SingleCriteria<ProjectedResourceEntity, Guid>(Guid.NewGuid()));
        }
        public static ProjectedResourceEntity NewProjectedResource(Guid newProjectedResourceEntityId)
        {
            return DataPortal.Create<ProjectedResourceEntity>(new SingleCriteria<ProjectedResourceEntity, Guid>(newProjectedResourceEntityId));
        }

        /// <summary>
        /// Root fetch and delete both key on a single ProjectedResourceID Guid.
        /// </summary>
        public static ProjectedResourceEntity GetProjectedResource(Guid id)
        {
            return DataPortal.Fetch<ProjectedResourceEntity>(new SingleCriteria<ProjectedResourceEntity, Guid>(id));
        }
        public static void DeleteProjectedResource(Guid id)
        {
            DataPortal.Delete<ProjectedResourceEntity>(new SingleCriteria<ProjectedResourceEntity, Guid>(id));
        }
        
        /// <summary>
        /// Empty hook that Child_Create and Child_Fetch both call before rules run.
        /// </summary>
        protected void InitializeLists()
        {

        }
        /// <summary>
        /// RunLocal keeps creation on the client. Rules are checked last so a new object starts
        /// with its broken rules listed, such as the empty ids the GuidRequiredRules flag; the
        /// parent criteria is not read.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<ProjectedResourceEntity, EngagementEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            BusinessRules.CheckRules();
        }


        /// <summary>
        /// Fields are loaded before CheckRules so the rules judge the fetched values rather than
        /// defaults.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// LoadProperty bypasses rules and change tracking, so a fetched object starts unchanged;
        /// identity fields take their display text from the name and alternate-name columns listed
        /// with each id.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(ProjectedResourceIDProperty, reader.GetGuid("ProjectedResourceID"));
            LoadProperty(BillingRoleIdProperty, reader.GetNullableIdentityField("BillingRoleId", "BillingRoleDescription"));
            LoadProperty(StartDateProperty, reader.GetSmartDate("StartDate"));
            LoadProperty(FinishDateProperty, reader.GetSmartDate("FinishDate"));
            LoadProperty(ResourceIdProperty, reader.GetNullableIdentityField("ResourceId", "ResourceName", "ResourceAlternateName"));
            LoadProperty(RequestedResourceIdProperty, reader.GetNullableIdentityField("RequestedResourceId", "RequestedResourceName", "RequestedResourceAlternateName"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(EstimatedHoursProperty, reader.GetNullableDecimal("EstimatedHours"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(IgnoreRoleInSearchProperty, reader.GetBoolean("IgnoreRoleInSearch"));
            LoadProperty(AllSkillsProperty, reader.GetBoolean("AllSkills"));
            LoadProperty(TaskCreatedProperty, reader.GetBoolean("TaskCreated"));
            LoadProperty(TaskIDProperty, reader.GetNullableGuid("TaskID"));
            LoadProperty(TaskNameProperty, reader.GetString("TaskName"));
            LoadProperty(RequestIDProperty, reader.GetNullableIdentityField("RequestID", "CurrentStatus", "RequestNumber"));
            LoadProperty(FunctionIdProperty, reader.GetNullableIdentityField("FunctionId", "FunctionDescription"));
            LoadProperty(ResPlanningUpdatedProperty, reader.GetBoolean("ResPlanningUpdated"));
            LoadProperty(CapitalProperty, reader.GetBoolean("Capital"));
            LoadProperty(SoftBookedProperty, reader.GetBoolean("SoftBooked"));
            LoadProperty(BillingOfficeIdProperty, reader.GetIdentityField("BillingOfficeId", "BillingOfficeName"));
            LoadProperty(InitiatorIdProperty, reader.GetIdentityField("InitiatorId", "InitiatorName", "InitiatorAlternateName"));
            LoadProperty(CPRowIDProperty, reader.GetInt64("CPRowID"));
            LoadProperty(EstimatedDaysProperty, reader.GetNullableDecimal("EstimatedDays"));
            LoadProperty(EstimatedFTEProperty, reader.GetNullableDecimal("EstimatedFTE"));
        }

        /// <summary>
        /// Runs inside the caller's transaction tx; the row insert, daily distribution, children,
        /// qualifications and any resource request all share it.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            //get logged in user
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            // The logged-in user is read from the global context and parsed as a Guid, which
            // throws if the entry is missing or not in Guid form, before anything is written.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // Parent is the owning list and its parent the engagement, whose AssociatedWorkgroup
            // is the last fallback below.
            EngagementEntity eEEntity = ((EngagementEntity)((ProjectedResourceEntityList)Parent).Parent);

            //Get the workgroup from the path using the resource/resource request id
            String resOrReqforWorkingDay = string.Empty;
            // Working-day source order: ResourceId if set, else RequestedResourceId, else the
            // engagement's AssociatedWorkgroup, else NULLID; a line with only a requested resource
            // uses that id. The chosen value's string form is parsed back into a Guid below.
            if (!ResourceId.IsEmpty)
                resOrReqforWorkingDay = ResourceId.ToString();
            else if (!RequestedResourceId.IsEmpty)
                resOrReqforWorkingDay = RequestedResourceId.ToString();
            else if ((!eEEntity.AssociatedWorkgroup.IsEmpty))
                resOrReqforWorkingDay = eEEntity.AssociatedWorkgroup.ToString();
            else
                resOrReqforWorkingDay = NULLID;

            /*
             * get the number of working day based on workgroup Id
             * and convert type based on the selection of the user
             */
            WorkingDays = System.Convert.ToInt32(PlanningInDays.GetNumberofWorkingDay(new Guid(resOrReqforWorkingDay), (DateTime)StartDate, (DateTime)FinishDate));
            // Both computed values go through the public setters and are then read back as command
            // parameters.
            ConversionToDay = PlanningInDays.GetConversionToDay(new Guid(resOrReqforWorkingDay));

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            #region Query
            // One batch with two parts: the row insert, then a table variable holding only this
            // line's id that is passed to SaveProjectedResourcesDailyDistribution, so the daily
            // distribution is rebuilt for this line in the same command.
            sb.Append("INSERT INTO  [ProjectedResources] (");
            sb.Append("             CustomerId ");
            sb.Append("            ,EngagementId ");
            sb.Append("            ,ProjectedResourceID ");
            sb.Append("            ,BillingRoleId ");
            sb.Append("            ,StartDate ");
            sb.Append("            ,FinishDate ");
            sb.Append("            ,ResourceId ");
            sb.Append("            ,CreatedOn ");
            sb.Append("            ,CreatedBy ");
            sb.Append("            ,UpdatedOn ");
            sb.Append("            ,UpdatedBy ");
            sb.Append("            ,EstimatedHours ");
            sb.Append("            ,Comments ");
            sb.Append("            ,IgnoreRoleInSearch ");
            sb.Append("            ,AllSkills ");
            sb.Append("            ,TaskCreated ");
            sb.Append("            ,TaskID ");
            sb.Append("            ,RequestID ");
            sb.Append("            ,FunctionId ");
            sb.Append("            ,ResPlanningUpdated ");
            sb.Append("            ,Capital ");
            sb.Append("            ,SoftBooked ");
            sb.Append("            ,BillingOfficeId ");
            sb.Append("            ,RequestedResourceId ");
            sb.Append("            ,ConversionToDay ");
            sb.Append("            ,WorkingDays ");
            sb.Append(") VALUES (");
            sb.Append("             @CustomerId ");
            sb.Append("            ,@EngagementId ");
            sb.Append("            ,@ProjectedResourceID ");
            sb.Append("            ,@BillingRoleId ");
            sb.Append("            ,@StartDate ");
            sb.Append("            ,@FinishDate ");
            sb.Append("            ,@ResourceId ");
            // CreatedOn and UpdatedOn take server time; the in-memory dates are not sent.
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@CreatedBy ");
            sb.Append("            ,GetDate() ");
            sb.Append("            ,@UpdatedBy ");
            sb.Append("            ,@EstimatedHours ");
            sb.Append("            ,@Comments ");
            sb.Append("            ,@IgnoreRoleInSearch ");
            sb.Append("            ,@AllSkills ");
            sb.Append("            ,@TaskCreated ");
            sb.Append("            ,@TaskID ");
            sb.Append("            ,@RequestID ");
            sb.Append("            ,@FunctionId ");
            sb.Append("            ,@ResPlanningUpdated ");
            sb.Append("            ,@Capital ");
            sb.Append("            ,@SoftBooked ");
            sb.Append("            ,@BillingOfficeId ");
            sb.Append("            ,@RequestedResourceId ");
            sb.Append("            ,@ConversionToDay ");
            sb.Append("            ,@WorkingDays ");
            sb.Append(")");
            sb.Append(" DECLARE @TT_ProjecteResourcesData AS TT_EntityData, @TT_ProjectedResourcesDailyData  AS TT_EntityDailyData  ");
            sb.Append(" INSERT INTO @TT_ProjecteResourcesData(EntityId) SELECT @ProjectedResourceID ");
            sb.Append(" EXEC SaveProjectedResourcesDailyDistribution  @TT_ProjecteResourcesData , @TT_ProjectedResourcesDailyData ");
            #endregion 

            // The command is bound to tx's connection and transaction so it commits or rolls back
            // with the rest of the save.
            using (DbCommand cm = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                cm.Connection = tx.Connection;
                cm.Transaction = tx;

                // CustomerId and EngagementId come from the grandparent engagement; identity
                // fields send their DBValue, while plain nullables such as EstimatedHours and
                // TaskID are sent as they are.
                db.AddInParameter(cm, "@CustomerId", DbType.Guid, ((EngagementEntity)Parent.Parent).CustomerId.Id);
                db.AddInParameter(cm, "@EngagementId", DbType.Guid, ((EngagementEntity)Parent.Parent).EngagementId);
                db.AddInParameter(cm, "@ProjectedResourceID", DbType.Guid, ReadProperty(ProjectedResourceIDProperty));
                db.AddInParameter(cm, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                db.AddInParameter(cm, "@StartDate", DbType.DateTime, ReadProperty(StartDateProperty).DBValue);
                db.AddInParameter(cm, "@FinishDate", DbType.DateTime, ReadProperty(FinishDateProperty).DBValue);
                db.AddInParameter(cm, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                db.AddInParameter(cm, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                db.AddInParameter(cm, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(cm, "@EstimatedHours", DbType.Decimal, ReadProperty(EstimatedHoursProperty));
                db.AddInParameter(cm, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                db.AddInParameter(cm, "@IgnoreRoleInSearch", DbType.Boolean, ReadProperty(IgnoreRoleInSearchProperty));
                db.AddInParameter(cm, "@AllSkills", DbType.Boolean, ReadProperty(AllSkillsProperty));
                db.AddInParameter(cm, "@TaskCreated", DbType.Boolean, ReadProperty(TaskCreatedProperty));
                db.AddInParameter(cm, "@TaskID", DbType.Guid, ReadProperty(TaskIDProperty));
                db.AddInParameter(cm, "@RequestID", DbType.Guid, ReadProperty(RequestIDProperty).DBValue);
                db.AddInParameter(cm, "@FunctionId", DbType.Guid, ReadProperty(FunctionIdProperty).DBValue);
                db.AddInParameter(cm, "@ResPlanningUpdated", DbType.Boolean, ReadProperty(ResPlanningUpdatedProperty));
                db.AddInParameter(cm, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                db.AddInParameter(cm, "@SoftBooked", DbType.Boolean, ReadProperty(SoftBookedProperty));
                db.AddInParameter(cm, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);
                db.AddInParameter(cm, "@RequestedResourceId", DbType.Guid, ReadProperty(RequestedResourceIdProperty).DBValue);
                db.AddInParameter(cm, "@ConversionToDay", DbType.Decimal, (ReadProperty(ConversionToDayProperty)));
                db.AddInParameter(cm, "@WorkingDays", DbType.Int32, (ReadProperty(WorkingDaysProperty)));
                cm.ExecuteNonQuery();
            }

            // Runs after the row exists, so child objects are saved after their parent line.
            FieldManager.UpdateChildren(tx);
            // Qualifications and the resource request come after the insert, so the request's
            // EntityId names a row already written in this transaction.
            if (ReadProperty(QualificationXMLProperty).Length > 0)
            {
                UpdateQualification(tx);
            }
            if (ReadProperty(SubmitReqProperty))
            {
                SubmitResourceRequest(tx);
            }
        }

        /// <summary>
        /// Follows the same steps as Child_Insert but restamps only UpdatedBy, keeps CreatedBy, and
        /// ends by recording a demand change when relevant fields changed.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            //get logged in user
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            EngagementEntity eEEntity = ((EngagementEntity)((ProjectedResourceEntityList)Parent).Parent);

            //Get the workgroup from the path using the resource/resource request id
            String resOrReqforWorkingDay = string.Empty;
            // Same order as Child_Insert for picking the working-day id.
            if (!ResourceId.IsEmpty)
                resOrReqforWorkingDay = ResourceId.ToString();
            else if (!RequestedResourceId.IsEmpty)
                resOrReqforWorkingDay = RequestedResourceId.ToString();
            else if ((!eEEntity.AssociatedWorkgroup.IsEmpty))
                resOrReqforWorkingDay = eEEntity.AssociatedWorkgroup.ToString();
            else
                resOrReqforWorkingDay = NULLID;

            /*
             * get the number of working day based on workgroup Id
             * and convert type based on the selection of the user
             */
            WorkingDays = System.Convert.ToInt32(PlanningInDays.GetNumberofWorkingDay(new Guid(resOrReqforWorkingDay), (DateTime)StartDate, (DateTime)FinishDate));
            ConversionToDay = PlanningInDays.GetConversionToDay(new Guid(resOrReqforWorkingDay));

            SqlDatabase db = CPUtilities.CreateDatabase();
            // ProjectedResourceID is only the WHERE key; WorkingDaysUpdatedOn and UpdatedOn take
            // server time, and the same daily distribution procedure runs for this line.
            string query = @"UPDATE [ProjectedResources]
  SET
      CustomerId = @CustomerId,
      EngagementId = @EngagementId,
      BillingRoleId = @BillingRoleId,
      StartDate = @StartDate,
      FinishDate = @FinishDate,
      ResourceId = @ResourceId,
      UpdatedOn = GETDATE(),
      UpdatedBy = @UpdatedBy,
      EstimatedHours = @EstimatedHours,
      Comments = @Comments,
      IgnoreRoleInSearch = @IgnoreRoleInSearch,
      AllSkills = @AllSkills,
      TaskCreated = @TaskCreated,
      TaskID = @TaskID,
      RequestID = @RequestID,
      FunctionId = @FunctionId,
      ResPlanningUpdated = @ResPlanningUpdated,
      Capital = @Capital,
      SoftBooked = @SoftBooked,
      BillingOfficeId = @BillingOfficeId,
      RequestedResourceId = @RequestedResourceId,
      ConversionToDay = @ConversionToDay,
      WorkingDays = @WorkingDays,
      WorkingDaysUpdatedOn = GETDATE()
WHERE ProjectedResourceID = @ProjectedResourceID;

DECLARE @TT_ProjecteResourcesData AS TT_ENTITYDATA, @TT_ProjectedResourcesDailyData AS TT_ENTITYDAILYDATA;

INSERT INTO @TT_ProjecteResourcesData(EntityId)
       SELECT @ProjectedResourceID;

EXEC SaveProjectedResourcesDailyDistribution
     @TT_ProjecteResourcesData,
     @TT_ProjectedResourcesDailyData; ";
            // Bound to tx like the insert command.
            using (DbCommand cm = CPUtilities.GetSqlStringCommand(db, query))
            {
                cm.Connection = tx.Connection;
                cm.Transaction = tx;

                db.AddInParameter(cm, "@CustomerId", DbType.Guid, ((EngagementEntity)Parent.Parent).CustomerId.Id);
                db.AddInParameter(cm, "@EngagementId", DbType.Guid, ((EngagementEntity)Parent.Parent).EngagementId);
                db.AddInParameter(cm, "@ProjectedResourceID", DbType.Guid, ReadProperty(ProjectedResourceIDProperty));
                db.AddInParameter(cm, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                db.AddInParameter(cm, "@StartDate", DbType.DateTime, ReadProperty(StartDateProperty).DBValue);
                db.AddInParameter(cm, "@FinishDate", DbType.DateTime, ReadProperty(FinishDateProperty).DBValue);
                db.AddInParameter(cm, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                db.AddInParameter(cm, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(cm, "@EstimatedHours", DbType.Decimal, ReadProperty(EstimatedHoursProperty));
                db.AddInParameter(cm, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                db.AddInParameter(cm, "@IgnoreRoleInSearch", DbType.Boolean, ReadProperty(IgnoreRoleInSearchProperty));
                db.AddInParameter(cm, "@AllSkills", DbType.Boolean, ReadProperty(AllSkillsProperty));
                db.AddInParameter(cm, "@TaskCreated", DbType.Boolean, ReadProperty(TaskCreatedProperty));
                db.AddInParameter(cm, "@TaskID", DbType.Guid, ReadProperty(TaskIDProperty));
                db.AddInParameter(cm, "@RequestID", DbType.Guid, ReadProperty(RequestIDProperty).DBValue);
                db.AddInParameter(cm, "@FunctionId", DbType.Guid, ReadProperty(FunctionIdProperty).DBValue);
                db.AddInParameter(cm, "@ResPlanningUpdated", DbType.Boolean, ReadProperty(ResPlanningUpdatedProperty));
                db.AddInParameter(cm, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                db.AddInParameter(cm, "@SoftBooked", DbType.Boolean, ReadProperty(SoftBookedProperty));
                db.AddInParameter(cm, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);
                db.AddInParameter(cm, "@RequestedResourceId", DbType.Guid, ReadProperty(RequestedResourceIdProperty).DBValue);
                db.AddInParameter(cm, "@ConversionToDay", DbType.Decimal, (ReadProperty(ConversionToDayProperty)));
                db.AddInParameter(cm, "@WorkingDays", DbType.Int32, (ReadProperty(WorkingDaysProperty)));
                cm.ExecuteNonQuery();
            }

            // Children, qualifications and the request are saved in the same order as on insert.
            FieldManager.UpdateChildren(tx);

            if (ReadProperty(QualificationXMLProperty).Length > 0)
                UpdateQualification(tx);
            if (ReadProperty(SubmitReqProperty))
                SubmitResourceRequest(tx);

            // Runs last, after all writes, and reads the field dirty flags left by this edit.
            AddDemandChangeToPublish(ChangeType.Update, ProjectedResourceID);
        }

        /// <summary>
        /// Deletes through DeleteProjectedResources with this line's id and the engagement id,
        /// saves children, then always records a Delete demand change.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand cm = CPUtilities.GetStoredProcCommand(db, "DeleteProjectedResources"))
            {
                cm.Connection = tx.Connection;
                cm.Transaction = tx;

                db.AddInParameter(cm, "@ProjectedResourceId", DbType.Guid, ReadProperty(ProjectedResourceIDProperty));
                db.AddInParameter(cm, "@EngagementId", DbType.Guid, ((EngagementEntity)Parent.Parent).EngagementId);
                cm.ExecuteNonQuery();
            }
            FieldManager.UpdateChildren(tx);
            AddDemandChangeToPublish(ChangeType.Delete, ProjectedResourceID);
        }

        /// <summary>
        /// Records a change on every delete, and on an update only when StartDate, FinishDate,
        /// EstimatedHours, ReqResourceId or ResourceId is dirty; an update that changes only
        /// Comments records nothing. If the grandparent is not an EngagementEntity the as-cast
        /// gives null and nothing is recorded.
        /// </summary>
        private void AddDemandChangeToPublish(ChangeType changeType, Guid entityId)
        {
            if ((changeType == ChangeType.Delete) ||
                (changeType == ChangeType.Update &&
                 (FieldManager.IsFieldDirty(StartDateProperty)
                 || FieldManager.IsFieldDirty(FinishDateProperty)
                 || FieldManager.IsFieldDirty(EstimatedHoursProperty)
                 || FieldManager.IsFieldDirty(ReqResourceIdProperty)
                 || FieldManager.IsFieldDirty(ResourceIdProperty))))
            {
                var engagementEntity = Parent.Parent as EngagementEntity;
                engagementEntity?.DemandChanges.Add(new DemandChange(changeType, entityId));
            }
        }

        private void UpdateQualification(DbTransaction tx)
        {
            if (ReadProperty(QualificationXMLProperty).Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                using (DbCommand cm = CPUtilities.GetStoredProcCommand(db, "Qualification_SaveAll"))
                {
                    cm.Connection = tx.Connection;
                    cm.Transaction = tx;

                    db.AddInParameter(cm, "@UpdatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                    db.AddInParameter(cm, "@STRXML", DbType.String, ReadProperty(QualificationXMLProperty));
                    cm.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Two steps: look up the request workgroup with F_GetRRWorkgroupId, then call
        /// CreateResourceRequest in tx with this line's id as EntityId and the Req fields as
        /// details.
        /// </summary>
        private void SubmitResourceRequest(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            string workgroupid = null;
            sb.Append("Select dbo.F_GetRRWorkgroupId (@ResourceID, @EntityID, @Level)");
            // This lookup command is not given tx's connection; it runs through db.ExecuteReader
            // on its own.
            using (DbCommand cm1 = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // A null ReqResourceId becomes NULLID for the lookup, while the procedure call
                // below receives the raw nullable value.
                if (!ReadProperty(ReqResourceIdProperty).HasValue)
                    db.AddInParameter(cm1, "@ResourceID", DbType.Guid, new Guid(NULLID));
                else
                    db.AddInParameter(cm1, "@ResourceID", DbType.Guid, ReadProperty(ReqResourceIdProperty));
                db.AddInParameter(cm1, "@EntityID", DbType.Guid, ((EngagementEntity)Parent.Parent).EngagementId);
                db.AddInParameter(cm1, "@Level", DbType.String, "ENG");
                using (var cpdr = new CPSafeDataReader(db.ExecuteReader(cm1)))
                {
                    // Only the first column of the first row is read; with no row, workgroupid
                    // stays null and the Guid constructor at the procedure call throws.
                    if (cpdr.Read())
                    {
                        workgroupid = cpdr.GetGuid(0).ToString();
                    }
                }
            }
            using (DbCommand cm = CPUtilities.GetStoredProcCommand(db, "CreateResourceRequest"))
            {
                cm.Connection = tx.Connection;
                cm.Transaction = tx;
                // The initiator is the CreatedBy id, which on insert is the logged-in user.
                db.AddInParameter(cm, "@InitiatorId", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                db.AddInParameter(cm, "@EntityId", DbType.Guid, ReadProperty(ProjectedResourceIDProperty));
                db.AddInParameter(cm, "@WorkGroupid", DbType.Guid, new Guid(workgroupid));
                db.AddInParameter(cm, "@Comments", DbType.String, (ReadProperty(ReqCommentsProperty)));
                db.AddInParameter(cm, "@RequestedResourceId", DbType.Guid, ReadProperty(ReqResourceIdProperty));
                db.AddInParameter(cm, "@Level", DbType.String, "ENG");
                db.AddInParameter(cm, "@Quantity", DbType.Int16, ReadProperty(ReqQuantityProperty));
                cm.ExecuteNonQuery();
            }

        }

        #endregion

    }
}
