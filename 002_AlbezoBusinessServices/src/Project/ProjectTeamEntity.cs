/*
 * CSLA-style child business object for one project team row, holding the assigned resource,
 * billing, dates, estimates and status of a team member. It comes into being in one of two ways.
 * Child_Create builds a new row from a parent ProjectEntity and copies the parent's ProjectId.
 * GetProjectTeamEntity goes through DataPortal.FetchChild to Child_Fetch and Fetch, which read the
 * current row of a CPSafeDataReader by column name. Validation rules are fetched per type by
 * AddBusinessRules and applied in AddRules. AssignTask is a separate static entry point that runs
 * a stored procedure directly on its own connection, outside the data portal.
 */
using System;
using System.Data.Common;
using System.Data.SqlClient;
using System.Web;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Data;

using Albezo.CommonServices.MetaDataV2;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;

using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules.CommonRules;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Serializable because CSLA's data portal and n-level undo serialize business objects, so
    /// every registered field value must be serializable as well.
    /// </summary>
    [Serializable()]
    public class ProjectTeamEntity : CPBusinessBase<ProjectTeamEntity>, IMetadata
    {
        #region Constructors
        /// <summary>
        /// MarkAsChild means the object is saved through its parent collection, not on its own.
        /// Disabling IEditableObject keeps data-bound grids from triggering BeginEdit and
        /// CancelEdit undo snapshots on this row.
        /// </summary>
        public ProjectTeamEntity()
        {
            MarkAsChild();
            DisableIEditableObject = true;
        }
        #endregion

        #region Properties
        /// <summary>
        /// Every public property stores its value in the field manager slot registered at the
        /// bottom of the class. Under CSLA, SetProperty checks authorization, marks the object
        /// dirty and re-runs the rules attached to that property. Setting a property from user code
        /// therefore triggers validation, while Fetch uses LoadProperty, which does not.
        /// </summary>
        public IdentityField<Guid> BillingOfficeId
        {
            get { return GetProperty(_billingOfficeIdProperty); }
            set { SetProperty(_billingOfficeIdProperty, value); }
        }

        public IdentityField<Guid?> BillingRoleId
        {
            get { return GetProperty(_billingRoleIdProperty); }
            set { SetProperty(_billingRoleIdProperty, value); }
        }

        public String Comments
        {
            get { return GetProperty(_commentsProperty); }
            set { SetProperty(_commentsProperty, value); }
        }
        
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(_createdByProperty); }
            set { SetProperty(_createdByProperty, value); }
        }

        public SmartDate CreatedOn
        {
            get { return GetProperty(_createdOnProperty); }
            set { SetProperty(_createdOnProperty, value); }
        }

        public IdentityField<String> CurrentStatusId
        {
            get { return GetProperty(_currentStatusIdProperty); }
            set { SetProperty(_currentStatusIdProperty, value); }
        }
        
        public Boolean Deleted
        {
            get { return GetProperty(_deletedProperty); }
            set { SetProperty(_deletedProperty, value); }
        }

        public Decimal DemandHours
        {
            get { return GetProperty(_demandHoursProperty); }
            set { SetProperty(_demandHoursProperty, value); }
        }

        public Decimal? EstimatedHours
        {
            get { return GetProperty(_estimatedHoursProperty); }
            set { SetProperty(_estimatedHoursProperty, value); }
        }

        public SmartDate FinishDate
        {
            get { return GetProperty(_finishDateProperty); }
            set { SetProperty(_finishDateProperty, value); }
        }

        public IdentityField<Guid?> FunctionId
        {
            get { return GetProperty(_functionIdProperty); }
            set { SetProperty(_functionIdProperty, value); }
        }

        public IdentityField<Guid> InitiatorId
        {
            get { return GetProperty(_initiatorIdProperty); }
            set { SetProperty(_initiatorIdProperty, value); }
        }

        public Boolean IsAssigned
        {
            get { return GetProperty(_isAssignedProperty); }
            set { SetProperty(_isAssignedProperty, value); }
        }

        public Boolean IsExemptFromResRequest
        {
            get { return GetProperty(_isExemptFromResRequestProperty); }
            set { SetProperty(_isExemptFromResRequestProperty, value); }
        }

        /// <summary>
        /// A new MetadataCache is built on every read and asked for the "ProjectTeamEntity" key.
        /// That is the same key AddBusinessRules passes to the rules loader, so the two must be
        /// changed together.
        /// </summary>
        public MetaDataEntityList MetaData
        {
            get
            {
                var mdc = new MetadataCache();
                return mdc.Get("ProjectTeamEntity");
            }
        }

        public IdentityField<Guid> ProjectedResourceId
        {
            get { return GetProperty(_projectedResourceIdProperty); }
            set { SetProperty(_projectedResourceIdProperty, value); }
        }

        public Guid ProjectId
        {
            get { return GetProperty(_projectIdProperty); }
            set { SetProperty(_projectIdProperty, value); }
        }

        public Guid ProjectTeamId
        {
            get { return GetProperty(_projectTeamIdProperty); }
            set { SetProperty(_projectTeamIdProperty, value); }
        }

        public Decimal? PTEstimatedDays
        {
            get { return GetProperty(_ptEstimatedDaysProperty); }
            set { SetProperty(_ptEstimatedDaysProperty, value); }
        }

        public Decimal? PTEstimatedFTE
        {
            get { return GetProperty(_ptEstimatedFTEProperty); }
            set { SetProperty(_ptEstimatedFTEProperty, value); }
        }

        public Decimal? PTEstimatedHours
        {
            get { return GetProperty(_ptEstimatedHoursProperty); }
            set { SetProperty(_ptEstimatedHoursProperty, value); }
        }

        public IdentityField<Guid?> RequestedResourceId
        {
            get { return GetProperty(_requestedResourceIdProperty); }
            set { SetProperty(_requestedResourceIdProperty, value); }
        }

        public Guid? RequestId
        {
            get { return GetProperty(_requestIdProperty); }
            set { SetProperty(_requestIdProperty, value); }
        }

        public String RequestNumber
        {
            get { return GetProperty(_requestNumberProperty); }
            set { SetProperty(_requestNumberProperty, value); }
        }

        public IdentityField<Guid?> ResourceId
        {
            get { return GetProperty(_resourceIdProperty); }
            set { SetProperty(_resourceIdProperty, value); }
        }

        public Boolean ResPlanningUpdated
        {
            get { return GetProperty(_resPlanningUpdatedProperty); }
            set { SetProperty(_resPlanningUpdatedProperty, value); }
        }

        public Boolean Softbooked
        {
            get { return GetProperty(_softbookedProperty); }
            set { SetProperty(_softbookedProperty, value); }
        }

        public SmartDate StartDate
        {
            get { return GetProperty(_startDateProperty); }
            set { SetProperty(_startDateProperty, value); }
        }

        public Boolean UpdateAvailability
        {
            get { return GetProperty(_updateAvailabilityProperty); }
            set { SetProperty(_updateAvailabilityProperty, value); }
        }

        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(_updatedByProperty); }
            set { SetProperty(_updatedByProperty, value); }
        }

        public SmartDate UpdatedOn
        {
            get { return GetProperty(_updatedOnProperty); }
            set { SetProperty(_updatedOnProperty, value); }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Assigns work to a resource by running the AssignProjectTeam stored procedure with one
        /// XML payload. The four id strings must be GUID text. They are parsed only after the
        /// connection is open, so a malformed or null id throws from the Guid constructor at that
        /// point, and the using block still disposes the connection. No result is read back, and no
        /// transaction wraps the call beyond what the procedure itself does.
        /// </summary>
        public static void AssignTask(string sResourceId, string sAssignTaskXML, string sManagerID, string sLevRequestId, string sEngagementId)
        {
            SqlDatabase R = CPUtilities.CreateDatabase();
            using (SqlConnection connect = (SqlConnection)R.CreateConnection())
            {
                connect.Open();
                // The command is attached to the connection opened above, so it runs on that
                // connection rather than one the Database object would open.
                using (DbCommand _DbCommand = CPUtilities.GetStoredProcCommand(R, "AssignProjectTeam"))
                {
                    _DbCommand.Connection = connect;
                    R.AddInParameter(_DbCommand, "@ResourceId", System.Data.DbType.Guid, new System.Guid(sResourceId));
                    R.AddInParameter(_DbCommand, "@ManagerId", System.Data.DbType.Guid, new System.Guid(sManagerID));
                    R.AddInParameter(_DbCommand, "@LevRequestId", System.Data.DbType.Guid, new System.Guid(sLevRequestId));
                    // The XML text is passed unchanged as a string parameter. Its shape is
                    // whatever AssignProjectTeam expects; this code does not check it.
                    R.AddInParameter(_DbCommand, "@STRXML", System.Data.DbType.String, sAssignTaskXML);
                    R.AddInParameter(_DbCommand, "@EngagementId", System.Data.DbType.Guid, new System.Guid(sEngagementId));
                    _DbCommand.ExecuteNonQuery();
                }
                connect.Close();
            }
        }
        #endregion

        #region Business Rules
        /// <summary>
        /// CSLA runs AddBusinessRules once per type, not per instance, so rules loaded here are
        /// shared by all ProjectTeamEntity objects. The base call comes first so inherited rules
        /// are kept.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // MobileList is used so the id list can be serialized by CSLA's mobile formatter when
            // the loader command crosses the data portal.
            var fheModuleIds = new MobileList<String>();
            fheModuleIds.Add("99999");
            fheModuleIds.Add("99998");

            // The loader is given the two module ids and the type key. It returns page content and
            // metadata, either of which may be null; AddRules checks both.
            var loaderCommand = BusinessRulesLoaderCommand.Execute(fheModuleIds, "ProjectTeamEntity");

            AddRules(loaderCommand.PageContent, loaderCommand.MetaData);
        }
        #endregion

        #region Child Data Portal
        /// <summary>
        /// Called through DataPortal.CreateChild with criteria whose Value is the parent
        /// ProjectEntity. Identity fields are initialized before anything else. ProjectId is then
        /// set with LoadProperty, so the new child is tied to its parent without running rules on
        /// that field.
        /// </summary>
        protected void Child_Create(SingleCriteria<ProjectTeamEntity, Albezo.BusinessServices.Project.ProjectEntity> criteria)
        {
            InitializeReferenceTypeProperties();
            LoadProperty(_projectIdProperty, criteria.Value.ProjectId);
            
        }

        /// <summary>
        /// Reached from DataPortal.FetchChild in GetProjectTeamEntity. The reader is passed
        /// straight on to Fetch, which fills every field from the current row.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            Fetch(reader);
        }

        #endregion

        #region Criteria

        #endregion

        #region Factory Methods
        /// <summary>
        /// Reads only the row the reader is positioned on and does not advance it. A caller
        /// building a list calls Read itself and calls this once per row.
        /// </summary>
        internal static ProjectTeamEntity GetProjectTeamEntity(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectTeamEntity>(reader);
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Each source is optional. A null metadata list skips the authored metadata rules, and a
        /// null page content list skips the Comments length rule. Rules are registered on the
        /// shared BusinessRules set, so this runs only inside AddBusinessRules.
        /// </summary>
        void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                // CPMetadataMode.Authored selects which metadata-defined rules are attached to the
                // fields known to FieldManager.
                metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.Authored);
            }

            if (pc != null)
            {
                // The length rule on Comments is built from the "X-Comments" page content entry
                // and the value 16. Because it is registered against _commentsProperty, it runs
                // whenever Comments is set through the property.
                BusinessRules.AddRule(new StringMaxLengthRule(_commentsProperty, pc.GetPageContentValue("X-Comments"), 16));
            }
        }

        /// <summary>
        /// Only the create path calls this before loading values. Fetch fills the identity fields
        /// itself from reader columns.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();
        }

        /// <summary>
        /// Every column named here must be present in the result set. Identity fields are read as
        /// an id column plus one or two display-name columns. For example, CreatedBy combines
        /// CreatedBy, CreatedByName and CreatedByAlternateName. The Nullable variants are used for
        /// ids that may be absent.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(_projectTeamIdProperty, reader.GetGuid("ProjectTeamId"));
            LoadProperty(_projectIdProperty, reader.GetGuid("ProjectId"));
            // RequestId is read as a nullable GUID, matching its Guid? property type.
            LoadProperty(_requestIdProperty, reader.GetNullableGuid("RequestId"));
            LoadProperty(_functionIdProperty, reader.GetNullableIdentityField("FunctionId", "FunctionDescription"));
            LoadProperty(_billingRoleIdProperty, reader.GetNullableIdentityField("BillingRoleId", "BillingRole"));
            LoadProperty(_startDateProperty, reader.GetSmartDate("StartDate"));
            LoadProperty(_finishDateProperty, reader.GetSmartDate("FinishDate"));
            LoadProperty(_resourceIdProperty, reader.GetNullableIdentityField("ResourceId", "Resources"));
            LoadProperty(_requestedResourceIdProperty, reader.GetNullableIdentityField("RequestedResourceId", "RequestedResources"));
            LoadProperty(_createdOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(_createdByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(_updatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(_updatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            // These four estimate columns are read with GetDecimal into Decimal? properties. How a
            // database null is handled is up to CPSafeDataReader.
            LoadProperty(_estimatedHoursProperty, reader.GetDecimal("EstimatedHours"));
            LoadProperty(_ptEstimatedDaysProperty, reader.GetDecimal("PTEstimatedDays"));
            LoadProperty(_ptEstimatedFTEProperty, reader.GetDecimal("PTEstimatedFTE"));
            LoadProperty(_ptEstimatedHoursProperty, reader.GetDecimal("PTEstimatedHours"));
            LoadProperty(_softbookedProperty, reader.GetBoolean("Softbooked"));
            LoadProperty(_commentsProperty, reader.GetString("Comments"));
            LoadProperty(_deletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(_resPlanningUpdatedProperty, reader.GetBoolean("ResPlanningUpdated"));
            LoadProperty(_updateAvailabilityProperty, reader.GetBoolean("UpdateAvailability"));
            LoadProperty(_billingOfficeIdProperty, reader.GetIdentityField("BillingOfficeId", "BOName"));
            LoadProperty(_demandHoursProperty, reader.GetDecimal("DemandHours"));
            LoadProperty(_projectedResourceIdProperty, reader.GetIdentityField("ProjectedResourceId", "ProjectedResourceName"));
            LoadProperty(_requestNumberProperty, reader.GetString("RequestNumber"));
            // The column is read under the name "Initiatorid", which is spelled differently from
            // the property name, so the query's column alias must match this spelling.
            LoadProperty(_initiatorIdProperty, reader.GetIdentityField("Initiatorid", "InitiatorName"));
            LoadProperty(_isAssignedProperty, reader.GetBoolean("IsAssigned"));

            // The status is read as a code field, a code column plus its description, and is
            // stored in a string-keyed IdentityField rather than a GUID one.
            LoadProperty(_currentStatusIdProperty, reader.GetCodeField("CurrentStatus", "CurrentStatusDesc"));
            // The column name ExemptFromResRequest differs from the property
            // IsExemptFromResRequest, so renaming either one requires updating this mapping.
            LoadProperty(_isExemptFromResRequestProperty, reader.GetBoolean("ExemptFromResRequest"));
        }
        #endregion

        #region Properties - Private

        /// <summary>
        /// Static registrations create one PropertyInfo per property for the whole type. The lambda
        /// gives CSLA the property name used for rules, authorization and field storage. Each
        /// property must be registered exactly once, and the generic type must match the public
        /// property's type.
        /// </summary>
        private static readonly PropertyInfo<IdentityField<Guid>> _billingOfficeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.BillingOfficeId);
        private static readonly PropertyInfo<IdentityField<Guid?>> _billingRoleIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BillingRoleId);
        private static readonly PropertyInfo<String> _commentsProperty = RegisterProperty<String>(p => p.Comments);
        private static readonly PropertyInfo<IdentityField<Guid>> _createdByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        private static readonly PropertyInfo<SmartDate> _createdOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        private static readonly PropertyInfo<IdentityField<String>> _currentStatusIdProperty = RegisterProperty<IdentityField<String>>(p => p.CurrentStatusId);
        /// <summary>
        /// RegisterProperty&lt;bool&gt; uses the C# alias for Boolean, so this registration has the
        /// same type as the field it is assigned to.
        /// </summary>
        private static readonly PropertyInfo<Boolean> _deletedProperty = RegisterProperty<bool>(p => p.Deleted);
        private static readonly PropertyInfo<Decimal> _demandHoursProperty = RegisterProperty<Decimal>(p => p.DemandHours);
        private static readonly PropertyInfo<Decimal?> _estimatedHoursProperty = RegisterProperty<Decimal?>(p => p.EstimatedHours);
        private static readonly PropertyInfo<Decimal?> _ptEstimatedHoursProperty = RegisterProperty<Decimal?>(p => p.PTEstimatedHours);
        private static readonly PropertyInfo<Decimal?> _ptEstimatedDaysProperty = RegisterProperty<Decimal?>(p => p.PTEstimatedDays);
        private static readonly PropertyInfo<Decimal?> _ptEstimatedFTEProperty = RegisterProperty<Decimal?>(p => p.PTEstimatedFTE); 
        private static readonly PropertyInfo<SmartDate> _finishDateProperty = RegisterProperty<SmartDate>(p => p.FinishDate);
        private static readonly PropertyInfo<IdentityField<Guid?>> _functionIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.FunctionId);
        private static readonly PropertyInfo<IdentityField<Guid>> _initiatorIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.InitiatorId);
        private static readonly PropertyInfo<Boolean> _isAssignedProperty = RegisterProperty<Boolean>(p => p.IsAssigned);
        private static readonly PropertyInfo<Boolean> _isExemptFromResRequestProperty = RegisterProperty<Boolean>(p => p.IsExemptFromResRequest);
        private static readonly PropertyInfo<IdentityField<Guid>> _projectedResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProjectedResourceId);
        private static readonly PropertyInfo<Guid> _projectIdProperty = RegisterProperty<Guid>(p => p.ProjectId);
        private static readonly PropertyInfo<Guid> _projectTeamIdProperty = RegisterProperty<Guid>(p => p.ProjectTeamId);
        private static readonly PropertyInfo<IdentityField<Guid?>> _requestedResourceIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.RequestedResourceId);
        private static readonly PropertyInfo<Guid?> _requestIdProperty = RegisterProperty<Guid?>(p => p.RequestId);
        private static readonly PropertyInfo<String> _requestNumberProperty = RegisterProperty<String>(p => p.RequestNumber);
        private static readonly PropertyInfo<IdentityField<Guid?>> _resourceIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ResourceId);
        private static readonly PropertyInfo<Boolean> _resPlanningUpdatedProperty = RegisterProperty<Boolean>(p => p.ResPlanningUpdated);
        private static readonly PropertyInfo<Boolean> _softbookedProperty = RegisterProperty<Boolean>(p => p.Softbooked);
        private static readonly PropertyInfo<SmartDate> _startDateProperty = RegisterProperty<SmartDate>(p => p.StartDate);
        private static readonly PropertyInfo<Boolean> _updateAvailabilityProperty = RegisterProperty<Boolean>(p => p.UpdateAvailability);
        private static readonly PropertyInfo<IdentityField<Guid?>> _updatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        private static readonly PropertyInfo<SmartDate> _updatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn); 
        #endregion
    }
}
