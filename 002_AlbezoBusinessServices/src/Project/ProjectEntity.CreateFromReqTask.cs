/*
 * Creates a new, unsaved project through two CSLA data-portal create paths, one keyed by a request
 * id and one by a task id. Both paths run the same initialization and defaults, generate a fresh
 * project id, copy customer, engagement, forced-status and split-billing values from a lookup
 * result, and then evaluate business rules. The defaults and the task lookup both read the
 * logged-in user from the application's global context.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.DataAccess;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System;
using System.Linq;

namespace Albezo.BusinessServices.Project {
    public partial class ProjectEntity : CPBusinessBase<ProjectEntity>, IPNDMetadata {
        #region DataPortal Methods
        #region Create

        /// <summary>
        /// Used to create a project object when project is created from Request
        /// </summary>
        /// <param name="criteria">The CriteriaCreateFromReq criteria.</param>
        protected void DataPortal_Create(ProjectEntity.CriteriaCreateFromReq criteria)
        {
            // Initialization and defaults run first, so the values loaded afterwards from the
            // request lookup are the ones the project ends with.
            InitializeReferenceTypeProperties();
            SetDefaultForNew();
            LoadProperty(ProjectIdProperty, System.Guid.NewGuid());
            LoadProperty(RequestIdProperty, criteria.RequestId);
            // The lookup returns customer and engagement id/name pairs plus the forced-status and
            // split-billing values copied below.
            LoadFromRequestResult cust = LoadFromRequest(criteria.RequestId.ToString());
            LoadProperty(CustomerIdProperty, new IdentityField<System.Guid>(cust.custId, cust.custName));
            LoadProperty(EngagementIdProperty, new IdentityField<System.Guid>(cust.engId, cust.engName));
            LoadProperty(ForceProjectStatusProperty, cust.forcePrjStatus);
            LoadProperty(EngagementSplitBillingProperty, cust.engSplitBilling);
            // LoadProperty bypasses rule checking in CSLA, so rules are checked once here after
            // every value is in place.
            BusinessRules.CheckRules();
        }
        /// <summary>
        /// Used to create a project object when  project is created from Task
        /// </summary>
        /// <param name="criteria">The CriteriaCreateFromTask criteria.</param>
        protected void DataPortal_Create(ProjectEntity.CriteriaCreateFromTask criteria)
        {
            InitializeReferenceTypeProperties();
            SetDefaultForNew();
            LoadProperty(ProjectIdProperty, System.Guid.NewGuid());
            // Unlike the request path, RequestId is left unset; the lookup takes the task id and
            // the logged-in user as strings.
            ProjectEntity.TaskAssignmentResult proj = GetTaskAssignmentId(criteria.TaskId.ToString(), ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            LoadProperty(CustomerIdProperty, new IdentityField<System.Guid>(proj.custId, proj.custName));
            LoadProperty(EngagementIdProperty, new IdentityField<System.Guid>(proj.engId, proj.engName));
            LoadProperty(ForceProjectStatusProperty, proj.forcePrjStatus);
            LoadProperty(EngagementSplitBillingProperty, proj.engSplitBilling);
            BusinessRules.CheckRules();
        }
        #endregion
        #endregion
        #region Helpers

        /// <summary>
        /// Sets the default values for a new project.
        /// </summary>
        private void SetDefaultForNew()
        {
            LoadProperty(ProjectTypeProperty, new IdentityField<string>("SR", GetProjectTypeDesc("SR")));
            LoadProperty(ProjectStatusProperty, new IdentityField<string>("R", GetProjectStatusDesc("R")));
            // The manager defaults to the logged-in user, whose context value must parse as a Guid
            // or the constructor throws.
            LoadProperty(ManagerIdProperty, new IdentityField<System.Guid>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ResourceInformation.GetResourceInformation(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), null).RName));
        }
        #endregion
    }
}
