/*
 * Loads the projects a resource can pick as portfolio criteria, narrowed by customer and
 * engagement XML strings, into a read-only list keyed by project id. GetList packs the three
 * arguments into a ProjectCriteria for the CSLA data portal, which calls the DataPortal_Fetch
 * overload taking that type. The fetch calls a table-valued database function, sorts by name, and
 * adds each row as a Result under its ProjectId. Project selection itself happens in the database
 * function; this code only binds parameters and copies columns.
 */
using System;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Csla;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class PortfolioItemCriteriaProjectsNameValueList : CPNameValueListBase<Guid, PortfolioItemCriteriaProjectsNameValueList.Result>
    {
        public static PortfolioItemCriteriaProjectsNameValueList GetList(Guid resourceId, string customerXml, string engagementXml)
        {
            // The criteria type selects the fetch overload, so ProjectCriteria here and the
            // DataPortal_Fetch parameter must stay in step.
            return DataPortal.Fetch<PortfolioItemCriteriaProjectsNameValueList>(new ProjectCriteria(resourceId, customerXml, engagementXml));
        }

        #region Data Access
        protected void DataPortal_Fetch(ProjectCriteria criteria)
        {
            // Change notifications are held back until the list is filled and sealed again.
            this.RaiseListChangedEvents = false;
            // Add is refused on a read-only CSLA list, so the list is opened for the load and
            // closed after it.
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder(512);
            // The three placeholders are bound below by name; the function's argument order is
            // resource, customers, engagements.
            sql.Append("SELECT * FROM [dbo].[FT_PortfolioCriteria_GetProjects](@ResourceId, @Customers, @Engagements) ORDER BY Name");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@Customers", DbType.String, criteria.CustomerXml);
                // Both XML filters go in as string parameters, not as text in the SQL.
                db.AddInParameter(cmd, "@Engagements", DbType.String, criteria.EngagementXml);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // ProjectId is read for both the key and the Result, so the two always
                        // agree; rows are added in the function's Name order.
                        this.Add(new NameValuePair(dr.GetGuid("ProjectId"),
                            new Result(dr.GetGuid("ProjectId"), dr.GetString("Name"), dr.GetString("AlternateName"))));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        /// <summary>
        /// Carries the resource id and both XML filters through the data portal in registered
        /// properties, so they are serialized with the criteria.
        /// </summary>
        [Serializable]
        protected internal class ProjectCriteria : CPCriteriaBase<ProjectCriteria>
        {

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal string CustomerXml
            {
                get { return ReadProperty(CustomerXmlProperty); }
                set { LoadProperty(CustomerXmlProperty, value); }
            }

            internal string EngagementXml
            {
                get { return ReadProperty(EngagementXmlProperty); }
                set { LoadProperty(EngagementXmlProperty, value); }
            }

            #region Constructors
            internal ProjectCriteria()
            { }

            /// <summary>
            /// Stores the arguments in the order given; the fetch binds each to its own SQL
            /// parameter.
            /// </summary>
            internal ProjectCriteria(Guid resourceId, string customerXml, string engagementXml)
            {
                ResourceId = resourceId;
                CustomerXml = customerXml;
                EngagementXml = engagementXml;
            }
            #endregion

            #region Business Methods

            /// <summary>
            /// Each lambda links a field to the property of the same name; the accessors above use
            /// ReadProperty and LoadProperty on these fields, which skip authorization checks.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> CustomerXmlProperty = RegisterProperty<string>(c => c.CustomerXml);
            public static readonly PropertyInfo<string> EngagementXmlProperty = RegisterProperty<string>(c => c.EngagementXml);
            #endregion
        }

        /// <summary>
        /// One project row; id, name and alternate name are set once by the constructor through
        /// private setters.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public Guid ProjectId
            {
                get { return GetProperty(ProjectIdProperty); }
                private set { LoadProperty(ProjectIdProperty, value); }
            }

            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            public string AlternateName
            {
                get { return GetProperty(AlternateNameProperty); }
                private set { LoadProperty(AlternateNameProperty, value); }
            }
            #endregion

            #region Constructors
            public Result()
            { }

            public Result(Guid projectId, string nameField, string alternateNameField)
            {
                ProjectId = projectId;
                Name = nameField;
                AlternateName = alternateNameField;
            }
            #endregion

            #region Business Methods
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public static readonly PropertyInfo<string> AlternateNameProperty = RegisterProperty<string>(c => c.AlternateName);
            #endregion
        }

    }
}
