/*
 * Creates, loads and deletes project entities through the CSLA data portal, and keeps the
 * validation of linked fields current. Static factories wrap a new or source-record id in a
 * criteria object and pass it to DataPortal.Create, Fetch or Delete. The fetch handler first
 * resets the child collections, then runs one stored procedure and reads its four result sets in a
 * fixed order: project row, product associates, taxation row and split-bill overrides. It checks
 * all rules once loading is finished. PropertyHasChanged rechecks the rules of paired fields, so
 * cross-field validation reflects both sides.
 */
namespace Albezo.BusinessServices.Project
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Linq;

    using Albezo.BusinessServices.Publishers;
    using Albezo.BusinessServices.Task;
    using Albezo.CommonServices.BackgroundJobs;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.Enumerations;
    using Albezo.CommonServices.Extensions;

    using Csla;
    using Csla.Data;

    using FluentValidation;

    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

    public partial class ProjectEntity : CPBusinessBase<ProjectEntity>, 
                                 IPNDMetadata
    {
        /// <summary>
        /// Rechecks the rules of dependent properties when a property changes.
        /// </summary>
        protected override void PropertyHasChanged(Csla.Core.IPropertyInfo property)
        {
            base.PropertyHasChanged(property);
            // The base call runs first so the changed property's own rules are checked. Each case
            // then rechecks the partner whose rule depends on this value; for example, editing
            // PlannedStart rechecks PlannedFinish, and editing PlannedFinish rechecks
            // PlannedStart.
            switch (property.Name)
            {
                case "CustomerId":
                    this.BusinessRules.CheckRules(WorkPerformedForProperty);
                    break;
                case "WorkPerformedFor":
                    this.BusinessRules.CheckRules(CustomerIdProperty);
                    break;
                // The three second-level approval fields form a group: a change to any one of them
                // rechecks the other two.
                case "SecondLevelApproval":
                    this.BusinessRules.CheckRules(SecondLevelApprovalIdProperty);
                    this.BusinessRules.CheckRules(AltSecondLevelApprovalIdProperty);
                    break;
                case "SecondLevelApprovalId":
                    this.BusinessRules.CheckRules(SecondLevelApprovalProperty);
                    this.BusinessRules.CheckRules(AltSecondLevelApprovalIdProperty);
                    break;
                case "AltSecondLevelApprovalId":
                    this.BusinessRules.CheckRules(SecondLevelApprovalProperty);
                    this.BusinessRules.CheckRules(SecondLevelApprovalIdProperty);
                    break;
                case "ProjectStatus":
                    this.BusinessRules.CheckRules(ProjectValueProperty);
                    break;
                case "ProjectValue":
                    this.BusinessRules.CheckRules(ProjectStatusProperty);
                    break;
                case "PlannedStart":
                    this.BusinessRules.CheckRules(PlannedFinishProperty);
                    break;
                case "PlannedFinish":
                    this.BusinessRules.CheckRules(PlannedStartProperty);
                    break;
            }
        }
        private readonly IList<DemandChange> _demandChanges = new List<DemandChange>();

        public ProjectEntity()
        {
            // Switches off CSLA's IEditableObject handling, so data binding does not call
            // BeginEdit, CancelEdit or EndEdit on this object.
            this.DisableIEditableObject = true;
        }

        #region CriteriaCreate

        public static ProjectEntity NewProject()
        {
            // A fresh Guid is generated, so callers that supply no id still get a unique project
            // id.
            return DataPortal.Create<ProjectEntity>(new CriteriaNewProject(Guid.NewGuid()));
        }

        public static ProjectEntity NewProject(Guid newProjectId)
        {
            return DataPortal.Create<ProjectEntity>(new CriteriaNewProject(newProjectId));
        }
        
        /// <summary>
        /// Each CreateFrom factory passes the source record's id in its own criteria type, which
        /// decides which create handler the data portal runs.
        /// </summary>
        public static ProjectEntity CreateFromCust(Guid custId)
        {
            return DataPortal.Create<ProjectEntity>(new CriteriaCreateFromCust(custId));
        }

        public static ProjectEntity CreateFromEng(Guid EngId)
        {
            return DataPortal.Create<ProjectEntity>(new CriteriaCreateFromEng(EngId));
        }

        public static ProjectEntity CreateFromReq(Guid ReqId)
        {
            return DataPortal.Create<ProjectEntity>(new CriteriaCreateFromReq(ReqId));
        }

        public static ProjectEntity CreateFromTask(Guid taskId)
        {
            return DataPortal.Create<ProjectEntity>(new CriteriaCreateFromTask(taskId));
        }
        #endregion

        #region CriteriaGet

        public static ProjectEntity GetProject(Guid id, bool bypassAccessCheck = false)
        {
            // The flag reaches the stored procedure as @BypassAccessCheck; the default of false
            // keeps the access check for the logged-in user.
            return DataPortal.Fetch<ProjectEntity>(new CriteriaGetProject(id, bypassAccessCheck));
        }

        #endregion

        #region CriteriaDelete

        public static void DeleteProject(Guid id)
        {
            DataPortal.Delete<ProjectEntity>(new SingleCriteria<ProjectEntity, Guid>(id));
        }
        #endregion

        #region Methods

        /// <summary>
        /// Creates a new taxation child item for this project.
        /// </summary>
        public ProjectTaxationEntity NewProjectTaxationItem()
        {
            // The project itself is the criteria, so the new taxation child is created with a
            // reference to this parent.
            return DataPortal.CreateChild<ProjectTaxationEntity>(new SingleCriteria<ProjectTaxationEntity, ProjectEntity>(this));
        }
        #endregion

        #region Data Access

        /// <summary>
        /// Initializes reference type properties.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            this.InitializeIdentityFields();
            // Empty lists are the defaults, so the collections are not null even when no rows are
            // loaded into them.
            LoadProperty(ProjectEntity.IgnoreProductProperty, false); 
            this.LoadProperty(ProjectEntity.ProductAssociatesProperty, ProductAssociateEntityList.NewList()); 
            this.LoadProperty(ProjectEntity.SplitBillOverridesProperty, ProjectSplitBillOverrideEntityList.NewList());
        }

        #region Data Access < DataPortal_Fetch >

        /// <summary>
        /// Loads a <see cref="ProjectEntity">ProjectEntity</see> object from the database, based on given criteria.
        /// </summary>
        /// <param name="criteria">The Project fetch criteria.</param>
        protected void DataPortal_Fetch(CriteriaGetProject criteria)
        {
            // Resetting comes first, so any value that the result sets do not supply keeps its
            // default.
            this.InitializeReferenceTypeProperties();
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (System.Data.Common.DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daProjectEdit_GetPK"))
            {
                db.AddInParameter(cmd, "@ProjectId", System.Data.DbType.Guid, criteria.ProjectId);
                // The user id comes from the CSLA GlobalContext. The call throws if the entry is
                // null or its text is not a Guid.
                db.AddInParameter(cmd, "@LoggedInUserId", System.Data.DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@BypassAccessCheck", DbType.Boolean, criteria.BypassAccessCheck);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (dr.Read())
                    {
                        this.Fetch(dr);
                    }
                    else
                    {
                        // A missing project row throws here, so no half-loaded object is returned.
                        throw new RecordNotFoundException();
                    }
                    
                    // NextResult moves forward one result set at a time, so these reads must
                    // follow the order in which the procedure returns its sets.
                    dr.NextResult();
                    this.LoadProperty(ProductAssociatesProperty, ProductAssociateEntityList.GetList(dr));

                    dr.NextResult();
                    // The taxation row is optional: if the third set is empty, ProjectTaxation is
                    // not loaded.
                    if (dr.Read())
                    {
                        this.LoadProperty(ProjectEntity.ProjectTaxationProperty, ProjectTaxationEntity.GetItem(dr));
                    }

                    dr.NextResult();
                    this.LoadProperty(SplitBillOverridesProperty, ProjectSplitBillOverrideEntityList.GetList(dr));
                }
            }

            // LoadProperty does not run rules, so every rule is checked once here, after all
            // values and children are in place.
            this.BusinessRules.CheckRules();
        }
        #endregion
        #endregion
        }
}
