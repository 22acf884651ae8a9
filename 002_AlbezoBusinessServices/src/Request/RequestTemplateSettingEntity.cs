/*
 * Holds one request template's settings as a CSLA business object, and loads, saves and deletes it
 * through stored procedures. The static factory methods go through the DataPortal to
 * DataPortal_Fetch, which reads three result sets in a fixed order: the template row, then its UDF
 * sections, then its assignments. DataPortal_Update writes the scalar fields and then saves the
 * child lists on the same open connection. It then runs a second procedure keyed only by the
 * template id. Fetch, update and delete all read values such as LoggedInUser from
 * ApplicationContext.GlobalContext, so those keys must be set before any data portal call.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq.Expressions;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Csla;
using Csla.Core;
using Csla.Rules.CommonRules;

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// Disables IEditableObject in its constructor, so data binding does not start or cancel edit
    /// levels on this object.
    /// </summary>
    [Serializable]
    public class RequestTemplateSettingEntity : CPBusinessBase<RequestTemplateSettingEntity>
    {
        /// <summary>
        /// Identifies the template; fetch fills it from the row read, update uses it as the key,
        /// and DataPortal_DeleteSelf passes it as the delete criteria value.
        /// </summary>
        public static readonly PropertyInfo<Guid> RequestTemplateIdProperty = RegisterProperty(p => p.RequestTemplateId);
        public Guid RequestTemplateId
        {
            get { return GetProperty(RequestTemplateIdProperty); }
            set { SetProperty(RequestTemplateIdProperty, value); }
        }

        /// <summary>
        /// The field name differs from the property it registers (TemplateName), and the max-length
        /// rule, fetch and update all use this field.
        /// </summary>
        public static readonly PropertyInfo<String> RequestTemplateNameProperty = RegisterProperty<String>(p => p.TemplateName);
        public String TemplateName
        {
            get { return GetProperty(RequestTemplateNameProperty); }
            set { SetProperty(RequestTemplateNameProperty, value); }
        }

        /// <summary>
        /// On update an empty value is not sent as is; the logged-in user's id from GlobalContext
        /// is sent in its place.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty(p => p.ResourceId);
        public Guid ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> DefaultTemplateProperty = RegisterProperty(p => p.DefaultTemplate);
        public Boolean DefaultTemplate
        {
            get { return GetProperty(DefaultTemplateProperty); }
            set { SetProperty(DefaultTemplateProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> PromptForTemplateProperty = RegisterProperty(p => p.PromptForTemplate);
        public Boolean PromptForTemplate
        {
            get { return GetProperty(PromptForTemplateProperty); }
            set { SetProperty(PromptForTemplateProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> HideRequestDetailsProperty = RegisterProperty(p => p.HideRequestDetails);
        public Boolean HideRequestDetails
        {
            get { return GetProperty(HideRequestDetailsProperty); }
            set { SetProperty(HideRequestDetailsProperty, value); }
        }

        /// <summary>
        /// Unlike the Hide flags beside it, this is free text and is sent to the update procedure
        /// as a DbType.String.
        /// </summary>
        public static readonly PropertyInfo<string> DescriptionMappingUdfFieldProperty = RegisterProperty(p => p.DescriptionMappingUDFfield);
        public string DescriptionMappingUDFfield
        {
            get { return GetProperty(DescriptionMappingUdfFieldProperty); }
            set { SetProperty(DescriptionMappingUdfFieldProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> HideDetailsProperty = RegisterProperty(p => p.HideDetails);
        public Boolean HideDetails
        {
            get { return GetProperty(HideDetailsProperty); }
            set { SetProperty(HideDetailsProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> HideReasonProperty = RegisterProperty(p => p.HideReason);
        public Boolean HideReason
        {
            get { return GetProperty(HideReasonProperty); }
            set { SetProperty(HideReasonProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> HideResolutionProperty = RegisterProperty(p => p.HideResolution);
        public Boolean HideResolution
        {
            get { return GetProperty(HideResolutionProperty); }
            set { SetProperty(HideResolutionProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> HideHistoryProperty = RegisterProperty(p => p.HideHistory);
        public Boolean HideHistory
        {
            get { return GetProperty(HideHistoryProperty); }
            set { SetProperty(HideHistoryProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> HideEstimatesProperty = RegisterProperty(p => p.HideEstimates);
        public Boolean HideEstimates
        {
            get { return GetProperty(HideEstimatesProperty); }
            set { SetProperty(HideEstimatesProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> HideResourceDemandsProperty = RegisterProperty(p => p.HideResourceDemands);
        public Boolean HideResourceDemands
        {
            get { return GetProperty(HideResourceDemandsProperty); }
            set { SetProperty(HideResourceDemandsProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> HideConfigurableFieldsProperty = RegisterProperty(p => p.HideConfigurableFields);
        public Boolean HideConfigurableFields
        {
            get { return GetProperty(HideConfigurableFieldsProperty); }
            set { SetProperty(HideConfigurableFieldsProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> SetCreatorAsInitiatorProperty = RegisterProperty(p => p.SetCreatorAsInitiator);
        public Boolean SetCreatorAsInitiator
        {
            get { return GetProperty(SetCreatorAsInitiatorProperty); }
            set { SetProperty(SetCreatorAsInitiatorProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> DefaultForCreateProperty = RegisterProperty(p => p.DefaultForCreate);
        public Boolean DefaultForCreate
        {
            get { return GetProperty(DefaultForCreateProperty); }
            set { SetProperty(DefaultForCreateProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> MandatoryForCreateProperty = RegisterProperty(p => p.MandatoryForCreate);
        public Boolean MandatoryForCreate
        {
            get { return GetProperty(MandatoryForCreateProperty); }
            set { SetProperty(MandatoryForCreateProperty, value); }
        }

        /// <summary>
        /// Fetch reads this from a 16-bit column and widens it to int, while update sends it as
        /// DbType.Int32, so values above 32767 can be set here but would not come back through
        /// GetInt16.
        /// </summary>
        public static readonly PropertyInfo<int> PriorityForCreateProperty = RegisterProperty(p => p.PriorityForCreate);
        public int PriorityForCreate
        {
            get { return GetProperty(PriorityForCreateProperty); }
            set { SetProperty(PriorityForCreateProperty, value); }
        }

        /// <summary>
        /// Paired with DefaultForCreate and MandatoryForCreate; the three Edit settings travel
        /// through fetch and update exactly as the Create ones do.
        /// </summary>
        public static readonly PropertyInfo<Boolean> DefaultForEditProperty = RegisterProperty(p => p.DefaultForEdit);
        public Boolean DefaultForEdit
        {
            get { return GetProperty(DefaultForEditProperty); }
            set { SetProperty(DefaultForEditProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> MandatoryForEditProperty = RegisterProperty(p => p.MandatoryForEdit);
        public Boolean MandatoryForEdit
        {
            get { return GetProperty(MandatoryForEditProperty); }
            set { SetProperty(MandatoryForEditProperty, value); }
        }

        /// <summary>
        /// Registered among the Edit settings, but it is loaded last in fetch and sent next to last
        /// in update.
        /// </summary>
        public static readonly PropertyInfo<Boolean> AvailToExternalProperty = RegisterProperty(p => p.AvailToExternal);
        public Boolean AvailToExternal
        {
            get { return GetProperty(AvailToExternalProperty); }
            set { SetProperty(AvailToExternalProperty, value); }
        }

        /// <summary>
        /// Same widening as PriorityForCreate: read with GetInt16 and written as DbType.Int32.
        /// </summary>
        public static readonly PropertyInfo<int> PriorityForEditProperty = RegisterProperty(p => p.PriorityForEdit);
        public int PriorityForEdit
        {
            get { return GetProperty(PriorityForEditProperty); }
            set { SetProperty(PriorityForEditProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> IncludeChildrenWorkgroupsProperty = RegisterProperty(p => p.IncludeChildrenWorkgroups);
        public Boolean IncludeChildrenWorkgroups
        {
            get { return GetProperty(IncludeChildrenWorkgroupsProperty); }
            set { SetProperty(IncludeChildrenWorkgroupsProperty, value); }
        }

        /// <summary>
        /// Read and written like the other flags; nothing in this class branches on it.
        /// </summary>
        public static readonly PropertyInfo<Boolean> IsSystemLevelTemplateProperty = RegisterProperty(p => p.IsSystemLevelTemplate);
        public Boolean IsSystemLevelTemplate
        {
            get { return GetProperty(IsSystemLevelTemplateProperty); }
            set { SetProperty(IsSystemLevelTemplateProperty, value); }
        }

        /// <summary>
        /// Child list built from the second result set of the fetch procedure;
        /// FieldManager.UpdateChildren saves it during update.
        /// </summary>
        public static readonly PropertyInfo<RequestTemplateSettingUDFSectionEntityList> UdfSectionsProperty = RegisterProperty(p => p.UdfSections);
        public RequestTemplateSettingUDFSectionEntityList UdfSections
        {
            get { return GetProperty(UdfSectionsProperty); }
            set { SetProperty(UdfSectionsProperty, value); }
        }

        /// <summary>
        /// Child list built from the third result set of the fetch procedure, and saved with
        /// UdfSections by FieldManager.UpdateChildren.
        /// </summary>
        public static readonly PropertyInfo<RequestTemplateAssignmentList> AssignmentsProperty = RegisterProperty(p => p.Assignments);
        public RequestTemplateAssignmentList Assignments
        {
            get { return GetProperty(AssignmentsProperty); }
            set { SetProperty(AssignmentsProperty, value); }
        }

        #region BusinessRules

        /// <summary>
        /// Runs once per type in CSLA and loads the rules for the page content ids listed here, so
        /// rule text comes from stored page content, not constants.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            // The same id string is used again in AddRules to pick the message for the name length
            // rule.
            var mlPageContentIDs = new MobileList<string> { "60206" };
            // The empty second argument is passed as is; the result carries PageContent and
            // MetaData, which AddRules checks for null one by one.
            var businessRules = BusinessRulesLoaderCommand.Execute(mlPageContentIDs, "");
            AddRules(businessRules.PageContent, businessRules.MetaData);
        }

        /// <summary>
        /// Each source is applied only when present, so a missing metadata list still lets the name
        /// rule be added, and a missing page content list skips it.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // Adds whatever rules the metadata defines to this object's rule set and field
            // manager.
            if (metaData != null)
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);
            if (pc != null)
            {
                // Caps TemplateName at 255 characters, using the page content value as the
                // message; for example a 256-character name breaks the rule and makes the object
                // invalid.
                this.BusinessRules.AddRule(new StringMaxLengthRule(RequestTemplateNameProperty, pc.GetPageContentValue("60206"), 255));
            }
        }

        #endregion BusinessRules

        #region Constructors

        /// <summary>
        /// The public parameterless constructor lets the data portal create the instance before it
        /// calls a DataPortal_ method.
        /// </summary>
        public RequestTemplateSettingEntity()
        {
            DisableIEditableObject = true;
        }

        #endregion Constructors

        #region Static Methods

        /// <summary>
        /// Leaves TargetUserId empty, so DataPortal_Fetch queries on behalf of the logged-in user.
        /// </summary>
        public static RequestTemplateSettingEntity GetRequestTemplate(Guid requestTemplateId)
        {
            return DataPortal.Fetch<RequestTemplateSettingEntity>(new CriteriaGetRequestTemplate(requestTemplateId));
        }
        
        public static RequestTemplateSettingEntity GetRequestTemplate(Guid requestTemplateId, Guid targetUserId)
        {
            return DataPortal.Fetch<RequestTemplateSettingEntity>(new CriteriaGetRequestTemplate(requestTemplateId, targetUserId));
        }

        /// <summary>
        /// Deletes by id without loading the object first; the data portal routes the
        /// SingleCriteria to DataPortal_Delete.
        /// </summary>
        public static void DeleteRequestTemplate(Guid requestTemplateId)
        {
            DataPortal.Delete<RequestTemplateSettingEntity>(new SingleCriteria<RequestTemplateSettingEntity, Guid>(requestTemplateId));
        }
        #endregion Static Methods

        #region Data Access Methods

        /// <summary>
        /// RunLocal makes the data portal run this fetch in the calling process instead of sending
        /// it to a remote server.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Fetch(CriteriaGetRequestTemplate criteria)
        {
            // Guid.Empty means no target was given; for example GetRequestTemplate(id) yields an
            // empty TargetUserId, so the LoggedInUser string from GlobalContext is parsed into a
            // Guid.
            var targetUserId = criteria.TargetUserId != Guid.Empty
                    ? criteria.TargetUserId
                    : new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());

            var db = CPUtilities.CreateDatabase();
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "daRequsetTemplateSetting_GetPK"))
            {
                db.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, criteria.RequestTemplateId);
                // Language and CompanyProfile are read from GlobalContext with ToString, so both
                // keys must be present for the fetch to run.
                db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                // True only when CompanyProfile, upper-cased, equals the literal compared here;
                // any other profile sends false.
                db.AddInParameter(cmd, "@ITDFlag", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));
                // The resolved target user travels as @ResourceId; ResourceId itself is loaded
                // from the row the procedure returns.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, targetUserId);
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row of the first result set is read; any more rows in that
                    // set are skipped by NextResult.
                    if (dr.Read())
                    {
                        // LoadProperty sets values without running rules or marking the object
                        // dirty, so a fetched object starts clean.
                        LoadProperty(RequestTemplateIdProperty, dr.GetGuid("RequestTemplateId"));
                        LoadProperty(RequestTemplateNameProperty, dr.GetString("TemplateName"));
                        LoadProperty(ResourceIdProperty, dr.GetGuid("ResourceId"));
                        LoadProperty(DefaultTemplateProperty, dr.GetBoolean("DefaultTemplate"));
                        LoadProperty(PromptForTemplateProperty, dr.GetBoolean("PromptForTemplate"));
                        LoadProperty(HideRequestDetailsProperty, dr.GetBoolean("HideRequestDetails"));
                        LoadProperty(DescriptionMappingUdfFieldProperty, dr.GetString("DescriptionMappingUDFfield"));
                        LoadProperty(HideDetailsProperty, dr.GetBoolean("HideDetails"));
                        LoadProperty(HideReasonProperty, dr.GetBoolean("HideReason"));
                        LoadProperty(HideResolutionProperty, dr.GetBoolean("HideResolution"));
                        LoadProperty(HideHistoryProperty, dr.GetBoolean("HideHistory"));
                        LoadProperty(HideEstimatesProperty, dr.GetBoolean("HideEstimates"));
                        LoadProperty(HideResourceDemandsProperty, dr.GetBoolean("HideResourceDemands"));
                        LoadProperty(HideConfigurableFieldsProperty, dr.GetBoolean("HideConfigurableFields"));
                        LoadProperty(SetCreatorAsInitiatorProperty, dr.GetBoolean("SetCreatorAsInitiator"));
                        LoadProperty(DefaultForCreateProperty, dr.GetBoolean("DefaultForCreate"));
                        LoadProperty(MandatoryForCreateProperty, dr.GetBoolean("MandatoryForCreate"));
                        // The column is read as 16-bit and stored in an int property.
                        LoadProperty(PriorityForCreateProperty, dr.GetInt16("PriorityForCreate"));
                        LoadProperty(DefaultForEditProperty, dr.GetBoolean("DefaultForEdit"));
                        LoadProperty(MandatoryForEditProperty, dr.GetBoolean("MandatoryForEdit"));
                        LoadProperty(PriorityForEditProperty, dr.GetInt16("PriorityForEdit"));
                        LoadProperty(IncludeChildrenWorkgroupsProperty, dr.GetBoolean("IncludeChildrenWorkgroups"));
                        LoadProperty(IsSystemLevelTemplateProperty, dr.GetBoolean("IsSystemLevelTemplate"));
                        LoadProperty(AvailToExternalProperty, dr.GetBoolean("AvailToExternal"));
                    }
                    else
                    {
                        // With no template row the fetch throws before reaching the child result
                        // sets, so a caller never gets a half-loaded object.
                        throw new RecordNotFoundException();
                    }

                    // Moves to the second result set; the procedure must return template, UDF
                    // sections and assignments in this order or the wrong rows feed each list.
                    dr.NextResult();
                    LoadProperty(UdfSectionsProperty, RequestTemplateSettingUDFSectionEntityList.GetRequestTemplateUDFSections(dr));

                    // Moves to the third result set, which holds the assignments.
                    dr.NextResult();
                    LoadProperty(AssignmentsProperty, RequestTemplateAssignmentList.GetRequestTemplateAssignments(dr));
                }
            }

            // Rules run once after loading, because LoadProperty skipped them; this sets broken
            // rules such as the name length from stored data.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Update the Request Template Settings.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // Same fallback as fetch: an empty ResourceId becomes the logged-in user's id, while
            // the property itself stays empty.
            var resourceId = ReadProperty(ResourceIdProperty) != Guid.Empty
                ? ReadProperty(ResourceIdProperty)
                : new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());

            var db = CPUtilities.CreateDatabase();
            // The connection is opened here rather than by the database helper so that the main
            // update, the child updates and the default update all run on one connection.
            using (var connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                using (var cmd = CPUtilities.GetStoredProcCommand(db, "daRequestTemplateSettings_Update"))
                {
                    // Assigning the open connection makes the command run on it instead of on one
                    // the helper would create.
                    cmd.Connection = connection;
                    db.AddInParameter(cmd, "@TemplateName", DbType.String, ReadProperty(RequestTemplateNameProperty));
                    db.AddInParameter(cmd, "@DefaultTemplate", DbType.Boolean, ReadProperty(DefaultTemplateProperty));
                    db.AddInParameter(cmd, "@PromptForTemplate", DbType.Boolean, ReadProperty(PromptForTemplateProperty));
                    db.AddInParameter(cmd, "@HideRequestDetails", DbType.Boolean, ReadProperty(HideRequestDetailsProperty));
                    db.AddInParameter(cmd, "@DescriptionMappingUDFfield", DbType.String, ReadProperty(DescriptionMappingUdfFieldProperty));
                    db.AddInParameter(cmd, "@HideDetails", DbType.Boolean, ReadProperty(HideDetailsProperty));
                    db.AddInParameter(cmd, "@HideReason", DbType.Boolean, ReadProperty(HideReasonProperty));
                    db.AddInParameter(cmd, "@HideResolution", DbType.Boolean, ReadProperty(HideResolutionProperty));
                    db.AddInParameter(cmd, "@HideHistory", DbType.Boolean, ReadProperty(HideHistoryProperty));
                    db.AddInParameter(cmd, "@HideEstimates", DbType.Boolean, ReadProperty(HideEstimatesProperty));
                    db.AddInParameter(cmd, "@HideResourceDemands", DbType.Boolean, ReadProperty(HideResourceDemandsProperty));
                    db.AddInParameter(cmd, "@HideConfigurableFields", DbType.Boolean, ReadProperty(HideConfigurableFieldsProperty));
                    db.AddInParameter(cmd, "@SetCreatorAsInitiator", DbType.Boolean, ReadProperty(SetCreatorAsInitiatorProperty));
                    db.AddInParameter(cmd, "@DefaultForCreate", DbType.Boolean, ReadProperty(DefaultForCreateProperty));
                    db.AddInParameter(cmd, "@MandatoryForCreate", DbType.Boolean, ReadProperty(MandatoryForCreateProperty));
                    // PriorityForCreate and PriorityForEdit go out as Int32 here, though fetch
                    // reads them as 16-bit.
                    db.AddInParameter(cmd, "@PriorityForCreate", DbType.Int32, ReadProperty(PriorityForCreateProperty));
                    db.AddInParameter(cmd, "@DefaultForEdit", DbType.Boolean, ReadProperty(DefaultForEditProperty));
                    db.AddInParameter(cmd, "@MandatoryForEdit", DbType.Boolean, ReadProperty(MandatoryForEditProperty));
                    db.AddInParameter(cmd, "@PriorityForEdit", DbType.Int32, ReadProperty(PriorityForEditProperty));
                    db.AddInParameter(cmd, "@IncludeChildrenWorkgroups", DbType.Boolean, ReadProperty(IncludeChildrenWorkgroupsProperty));
                    db.AddInParameter(cmd, "@IsSystemLevelTemplate", DbType.Boolean, ReadProperty(IsSystemLevelTemplateProperty));
                    db.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, ReadProperty(RequestTemplateIdProperty));
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    db.AddInParameter(cmd, "@AvailToExternal", DbType.Boolean, ReadProperty(AvailToExternalProperty));
                    // UpdatedBy is always the logged-in user, even when a different ResourceId is
                    // being saved.
                    db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                    // The template row is written before the children, so child updates run after
                    // the parent row is updated.
                    cmd.ExecuteNonQuery();
                    // Passes the open connection to each child's update method, so UdfSections and
                    // Assignments are saved on the same connection as the template.
                    FieldManager.UpdateChildren(connection);
                }
                // Runs after the main update and the children, with only the template id, so it
                // sees the values just written.
                using (var cmd = CPUtilities.GetStoredProcCommand(db, "daRequestTemplateSettings_UpdateDefault"))
                {
                    cmd.Connection = connection;

                    db.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, ReadProperty(RequestTemplateIdProperty));
                    cmd.ExecuteNonQuery();
                }

                // Closes explicitly; leaving the using block would dispose the connection anyway.
                connection.Close();
            }
        }

        /// <summary>
        /// Delete Request Template
        /// </summary>
        [Transactional(TransactionalTypes.TransactionScope)]
        protected override void DataPortal_DeleteSelf()
        {
            this.DataPortal_Delete(new SingleCriteria<RequestTemplateSettingEntity, Guid>(this.RequestTemplateId));
        }
        /// <summary>
        /// Delete Request Template
        /// </summary>
        [Transactional(TransactionalTypes.TransactionScope)]
        protected void DataPortal_Delete(SingleCriteria<RequestTemplateSettingEntity, Guid> criteria)
        {
            // The delete runs on its own opened connection, like update, and binds the command to
            // it.
            var db = CPUtilities.CreateDatabase();
            using (var connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                using (var cmd = CPUtilities.GetStoredProcCommand(db, "daRequestTemplate_Delete"))
                {
                    cmd.Connection = connection;
                    db.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, criteria.Value);
                    // The acting user is always taken from GlobalContext; no user is taken from
                    // the criteria.
                    db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid,
                        new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    cmd.ExecuteNonQuery();
                }

                connection.Close();
            }
        }

        #endregion Data Access Methods

        #region Nested Classes        

        /// <summary>
        /// criteria for the fetch
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRequestTemplate : CPCriteriaBase<CriteriaGetRequestTemplate>
        {
            /// <summary>
            /// ReadProperty and LoadProperty below skip authorization and rule checks, which
            /// criteria objects have no need of.
            /// </summary>
            public static readonly PropertyInfo<Guid> RequestTemplateIdProperty = RegisterProperty(c => c.RequestTemplateId);
            internal Guid RequestTemplateId
            {
                get { return ReadProperty(RequestTemplateIdProperty); }
                set { LoadProperty(RequestTemplateIdProperty, value); }
            }

            /// <summary>
            /// Guid.Empty here is the signal DataPortal_Fetch uses to fall back to the logged-in
            /// user.
            /// </summary>
            public static readonly PropertyInfo<Guid> TargetUserIdProperty = RegisterProperty(c => c.TargetUserId);
            internal Guid TargetUserId
            {
                get { return ReadProperty(TargetUserIdProperty); }
                set { LoadProperty(TargetUserIdProperty, value); }
            }

            /// <summary>
            /// Leaves both ids at Guid.Empty; a fetch with it would query an empty template id as
            /// the logged-in user.
            /// </summary>
            internal CriteriaGetRequestTemplate()
            {
            }

            /// <summary>
            /// TargetUserId keeps its default of Guid.Empty, so the fetch resolves the user from
            /// GlobalContext.
            /// </summary>
            internal CriteriaGetRequestTemplate(Guid requestTemplateId)
            {
                this.RequestTemplateId = requestTemplateId;
            }
            
            internal CriteriaGetRequestTemplate(Guid requestTemplateId, Guid targetUserId)
            {
                this.RequestTemplateId = requestTemplateId;
                this.TargetUserId = targetUserId;
            }
        }

        #endregion Nested Classes
    }
}
