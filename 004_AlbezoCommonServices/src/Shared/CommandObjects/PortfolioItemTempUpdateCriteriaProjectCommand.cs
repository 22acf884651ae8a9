using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Data;

using System.Data.Common;


namespace Albezo.CommonServices.Shared.CommandObjects
{
    #region Command Object

    [Serializable()]
    public class PortfolioItemTempUpdateCriteriaProjectCommand :
         CPCommandBase<PortfolioItemTempUpdateCriteriaProjectCommand>
    {

        #region Business Methods

        #region Private Fields

        public static readonly PropertyInfo<PortfolioItemTempUpdateCriteriaProjectCommandType> CommandTypeProperty = RegisterProperty<PortfolioItemTempUpdateCriteriaProjectCommandType>(c => c.CommandType);
        public PortfolioItemTempUpdateCriteriaProjectCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        /// <summary>
        /// Returns true if the user can execute this command, false if otherwise.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            //no security required
            return true;
        }

        public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
        public System.Guid ResourceId
        {
            get { return ReadProperty(ResourceIdProperty); }
            set { LoadProperty(ResourceIdProperty, value); }
        }

        public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
        public System.Guid PortfolioId
        {
            get { return ReadProperty(PortfolioIdProperty); }
            set { LoadProperty(PortfolioIdProperty, value); }
        }

        public static readonly PropertyInfo<int> PageSizeProperty = RegisterProperty<int>(c => c.PageSize);
        public int PageSize
        {
            get { return ReadProperty(PageSizeProperty); }
            set { LoadProperty(PageSizeProperty, value); }
        }
        public static readonly PropertyInfo<string> XmlCustomerProperty = RegisterProperty<string>(c => c.XmlCustomer);
        public string XmlCustomer
        {
            get { return ReadProperty(XmlCustomerProperty); }
            set { LoadProperty(XmlCustomerProperty, value); }
        }
        public static readonly PropertyInfo<string> XmlEngagementProperty = RegisterProperty<string>(c => c.XmlEngagement);
        public string XmlEngagement
        {
            get { return ReadProperty(XmlEngagementProperty); }
            set { LoadProperty(XmlEngagementProperty, value); }
        }
        public static readonly PropertyInfo<string> XmlProjectProperty = RegisterProperty<string>(c => c.XmlProject);
        public string XmlProject
        {
            get { return ReadProperty(XmlProjectProperty); }
            set { LoadProperty(XmlProjectProperty, value); }
        }
        public static readonly PropertyInfo<string> XmlProposedPhaseProperty = RegisterProperty<string>(c => c.XmlProposedPhase);
        public string XmlProposedPhase
        {
            get { return ReadProperty(XmlProposedPhaseProperty); }
            set { LoadProperty(XmlProposedPhaseProperty, value); }
        }
        public static readonly PropertyInfo<string> XmlResourceProperty = RegisterProperty<string>(c => c.XmlResource);
        public string XmlResource
        {
            get { return ReadProperty(XmlResourceProperty); }
            set { LoadProperty(XmlResourceProperty, value); }
        }
        public static readonly PropertyInfo<string> XmlProjectStatusProperty = RegisterProperty<string>(c => c.XmlProjectStatus);
        public string XmlProjectStatus
        {
            get { return ReadProperty(XmlProjectStatusProperty); }
            set { LoadProperty(XmlProjectStatusProperty, value); }
        }
        public static readonly PropertyInfo<string> XmlEngagementCategoryProperty = RegisterProperty<string>(c => c.XmlEngagementCategory);
        public string XmlEngagementCategory
        {
            get { return ReadProperty(XmlEngagementCategoryProperty); }
            set { LoadProperty(XmlEngagementCategoryProperty, value); }
        }
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }






        #endregion
        #region Factory Methods

        public static PortfolioItemTempUpdateCriteriaProjectCommand Execute(System.Guid resourceId, System.Guid portfolioId, int pageSize, string xmlCustomer, string xmlEngagement, string xmlProject, string xmlProposedPhase, string xmlResource, string xmlProjectStatus, string xmlEngagementCategory)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            var cmd = new PortfolioItemTempUpdateCriteriaProjectCommand();
            cmd.CommandType = PortfolioItemTempUpdateCriteriaProjectCommandType.Execute;
            cmd.ResourceId = resourceId;
            cmd.PortfolioId = portfolioId;
            cmd.PageSize = pageSize;
            cmd.XmlCustomer = xmlCustomer;
            cmd.XmlEngagement = xmlEngagement;
            cmd.XmlProject = xmlProject;
            cmd.XmlProposedPhase = xmlProposedPhase;
            cmd.XmlResource = xmlResource;
            cmd.XmlProjectStatus = xmlProjectStatus;
            cmd.XmlEngagementCategory = xmlEngagementCategory;
            cmd = DataPortal.Execute(cmd);
            return cmd;
        }

        #endregion

        #region Data Access
        #region Overridden DataPortal Methods

        protected override void DataPortal_Execute()
        {



            switch (CommandType)
            {
                case PortfolioItemTempUpdateCriteriaProjectCommandType.Execute: Execute_Execute(); break;
            }
        }

        #endregion

        #region Execute

        private void Execute_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "[dbo].[daPortfolio_PortfolioItemsTempUpdateFromProject]");
            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.ResourceId);
            db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, this.PortfolioId);
            db.AddInParameter(cmd, "@PageSize", DbType.Int32, this.PageSize);
            db.AddInParameter(cmd, "@XmlCustomer", DbType.String, this.XmlCustomer);
            db.AddInParameter(cmd, "@XmlEngagement", DbType.String, this.XmlEngagement);
            db.AddInParameter(cmd, "@XmlProject", DbType.String, this.XmlProject);
            db.AddInParameter(cmd, "@XmlProposedPhase", DbType.String, this.XmlProposedPhase);
            db.AddInParameter(cmd, "@XmlResource", DbType.String, this.XmlResource);
            db.AddInParameter(cmd, "@XmlProjectStatus", DbType.String, this.XmlProjectStatus);
            db.AddInParameter(cmd, "@XmlEngagementCategory", DbType.String, this.XmlEngagementCategory);

            System.Int32 pageCount = -1;
            System.Decimal totalWeighting = 0;
            System.Int32 newItemsCount = 0;



            using (CPSafeDataReader r = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
                if (r.Read())
                {


                    pageCount = r.GetInt32(0);
                }
                if (r.NextResult())
                    if (r.Read())
                    {
                        totalWeighting = r.GetDecimal(0);
                    }
                if (r.NextResult())
                    if (r.Read())
                    {
                        newItemsCount = r.GetInt32(0);
                    }
            }
            this.ExecuteResult = new ExecuteResultObject(
                                this.ResourceId,
                                this.PortfolioId,
                                this.XmlCustomer,
                                this.XmlEngagement,
                                this.XmlProject,
                                this.XmlProposedPhase,
                                this.XmlResource,
                                this.XmlProjectStatus,
                                this.XmlEngagementCategory,
                                pageCount,
                                totalWeighting,
                                newItemsCount

                            );
        }

        #endregion

        #endregion

        #region Child consolidation class

        [Serializable()]
        public class ExecuteResultObject :
        CPReadOnlyBase<ExecuteResultObject>
        {
            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            public System.Guid ResourceId
            {
                get { return GetProperty(ResourceIdProperty); }
                private set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
            public System.Guid PortfolioId
            {
                get { return GetProperty(PortfolioIdProperty); }
                private set { LoadProperty(PortfolioIdProperty, value); }
            }

            public static readonly PropertyInfo<string> XmlCustomerProperty = RegisterProperty<string>(c => c.XmlCustomer);
            public string XmlCustomer
            {
                get { return GetProperty(XmlCustomerProperty); }
                private set { LoadProperty(XmlCustomerProperty, value); }
            }

            public static readonly PropertyInfo<string> XmlEngagementProperty = RegisterProperty<string>(c => c.XmlEngagement);
            public string XmlEngagement
            {
                get { return GetProperty(XmlEngagementProperty); }
                private set { LoadProperty(XmlEngagementProperty, value); }
            }

            public static readonly PropertyInfo<string> XmlProjectProperty = RegisterProperty<string>(c => c.XmlProject);
            public string XmlProject
            {
                get { return GetProperty(XmlProjectProperty); }
                private set { LoadProperty(XmlProjectProperty, value); }
            }

            public static readonly PropertyInfo<string> XmlProposedPhaseProperty = RegisterProperty<string>(c => c.XmlProposedPhase);
            public string XmlProposedPhase
            {
                get { return GetProperty(XmlProposedPhaseProperty); }
                private set { LoadProperty(XmlProposedPhaseProperty, value); }
            }

            public static readonly PropertyInfo<string> XmlResourceProperty = RegisterProperty<string>(c => c.XmlResource);
            public string XmlResource
            {
                get { return GetProperty(XmlResourceProperty); }
                private set { LoadProperty(XmlResourceProperty, value); }
            }

            public static readonly PropertyInfo<string> XmlProjectStatusProperty = RegisterProperty<string>(c => c.XmlProjectStatus);
            public string XmlProjectStatus
            {
                get { return GetProperty(XmlProjectStatusProperty); }
                private set { LoadProperty(XmlProjectStatusProperty, value); }
            }

            public static readonly PropertyInfo<string> XmlEngagementCategoryProperty = RegisterProperty<string>(c => c.XmlEngagementCategory);
            public string XmlEngagementCategory
            {
                get { return GetProperty(XmlEngagementCategoryProperty); }
                private set { LoadProperty(XmlEngagementCategoryProperty, value); }
            }

            public static readonly PropertyInfo<int> PageCountProperty = RegisterProperty<int>(c => c.PageCount);
            public int PageCount
            {
                get { return GetProperty(PageCountProperty); }
                private set { LoadProperty(PageCountProperty, value); }
            }

            public static readonly PropertyInfo<decimal> TotalWeightingProperty = RegisterProperty<decimal>(c => c.TotalWeighting);
            public decimal TotalWeighting
            {
                get { return GetProperty(TotalWeightingProperty); }
                private set { LoadProperty(TotalWeightingProperty, value); }
            }

            public static readonly PropertyInfo<int> NewItemsCountProperty = RegisterProperty<int>(c => c.NewItemsCount);
            public int NewItemsCount
            {
                get { return GetProperty(NewItemsCountProperty); }
                private set { LoadProperty(NewItemsCountProperty, value); }
            }


#if !SILVERLIGHT
            public ExecuteResultObject() { }
#endif
            public ExecuteResultObject(
                System.Guid resourceId,
                System.Guid portfolioId,
                string xmlCustomer,
                string xmlEngagement,
                string xmlProject,
                string xmlProposedPhase,
                string xmlResource,
                string xmlProjectStatus,
                string xmlEngagementCategory,
                int pageCount,
                decimal totalWeighting,
                int newItemsCount

)
            {
                ResourceId = resourceId;
                PortfolioId = portfolioId;
                XmlCustomer = xmlCustomer;
                XmlEngagement = xmlEngagement;
                XmlProject = xmlProject;
                XmlProposedPhase = xmlProposedPhase;
                XmlResource = xmlResource;
                XmlProjectStatus = xmlProjectStatus;
                XmlEngagementCategory = xmlEngagementCategory;
                PageCount = pageCount;
                TotalWeighting = totalWeighting;
                NewItemsCount = newItemsCount;
            }
        }



        #endregion


        #endregion
        #region Nested Classes

        public enum PortfolioItemTempUpdateCriteriaProjectCommandType
        {
            Execute
        }
        #endregion
    }


    #endregion




}
