// ReSharper disable InconsistentNaming

using System;
using System.Data;
using System.Data.Common;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Represents a list of request Id's and list of projects/tasks that a request is available for
    /// </summary>
    /// <remarks>
    /// This class is used to retrieve a list of projects/tasks
    /// </remarks>
    [Serializable]
    public class RequestProjectsTasksNameValueList : CPNameValueListBase<string, RequestProjectsTasksNameValueList.RequestProjectsTasksResult>
    {
        #region Factory Methods

        /// <summary>
        /// Get a list of projects/tasks that a request is available for.
        /// </summary>
        /// <param name="resourceId">ResourceId of the logged in user.</param>
        /// <param name="requestId">RequestId on which we want to retrieve list of projects.</param>
        /// <param name="entityType">Values "P" for Projects and "T" for Task.</param>
        /// <returns>List of projects/tasks for the input criteria.</returns>
        public static RequestProjectsTasksNameValueList GetRequestProjectsTasks(Guid resourceId, Guid requestId, string entityType)
        {
            return DataPortal.Fetch<RequestProjectsTasksNameValueList>(new CriteriaGetRequestProjectsTasks(resourceId, requestId, entityType));
        }
        #endregion Factory Methods

        #region Data Access & Retrieval

        /// <summary>
        /// Load list with view data.
        /// </summary>
        /// <param name="criteria">Search criteria.</param>
        protected void DataPortal_Fetch(CriteriaGetRequestProjectsTasks criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            using (DbCommand cw = CPUtilities.GetStoredProcCommand(db, "GetProjectInfoByRequest"))
            {
                db.AddInParameter(cw, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cw, "@RequestId", DbType.Guid, criteria.RequestId);
                // The entity type goes to the procedure as @Type and also drives how each row is
                // mapped below; callers pass "P" for projects or "T" for tasks.
                db.AddInParameter(cw, "@Type", DbType.String, criteria.EntityType);
                
                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(cw)))
                {
                    while (dataReader.Read())
                    {
                        // The key is the project id as a string, so with "T" several tasks under
                        // one project produce entries with the same key.
                        Add(new NameValuePair(dataReader.GetGuid("ProjectId").ToString(), new  RequestProjectsTasksResult(
                            dataReader.GetGuid("CustomerId"),
                            dataReader.GetGuid("EngagementId"),
                            dataReader.GetGuid("ProjectId"),
                            criteria.EntityType == "T" ? dataReader.GetGuid("taskId") : Guid.Empty,
                            dataReader.GetString("Name"),
                            criteria.EntityType == "P" ? dataReader.GetString("AlternateName") : string.Empty,
                            dataReader.GetString("cName"),
                            dataReader.GetString("cAltName"),
                            dataReader.GetString("description"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion Data Access & Retrieval

        #region CriteriaBase
        /// <summary>
        /// Represents the criteria used to fetch a list of projects/tasks for a request.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRequestProjectsTasks : CPCriteriaBase<CriteriaGetRequestProjectsTasks>
        {
            #region Properties

            /// <summary>
            /// ResourceId of the logged in user.
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// RequestId on which we want to retrieve list of projects.
            /// </summary>
            internal Guid RequestId
            {
                get { return ReadProperty(RequestIdProperty); }
                set { LoadProperty(RequestIdProperty, value); }
            }

            /// <summary>
            /// Holds "P" or "T"; any other value still runs the procedure, yielding Guid.Empty task
            /// ids and empty alternate names.
            /// </summary>
            internal string EntityType
            {
                get { return ReadProperty(EntityTypeProperty); }
                set { LoadProperty(EntityTypeProperty, value); }
            }
            #endregion Properties

            #region Property Externals
            /// <summary>
            /// Defines the ResourceId property.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            /// <summary>
            /// Defines the RequestId property.
            /// </summary>
            public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);

            /// <summary>
            /// Defines the EntityType property.
            /// </summary>
            public static readonly PropertyInfo<string> EntityTypeProperty = RegisterProperty<string>(c => c.EntityType);

            #endregion Property Externals

            #region Clone/Constructors

            /// <summary>
            /// Internal constructor, needed for serialization/deserialization.
            /// </summary>
            internal CriteriaGetRequestProjectsTasks()
            { /* Require use of factory method */ }

            /// <summary>
            /// Indicates  if new criteria class is being initialized.
            /// </summary>
            /// <param name="resourceId">Logged in resource id.</param>
            /// <param name="requestId">Request id to retrieve projects/tasks for.</param>
            /// <param name="entityType">Entity type, "P"=projects and "T"=Task</param>
            internal CriteriaGetRequestProjectsTasks(Guid resourceId, Guid requestId, string entityType)
            {
                ResourceId = resourceId;
                RequestId = requestId;
                EntityType = entityType;
            }

            #endregion Clone/Constructors
        }
        #endregion CriteriaBase

        #region Result Class

        /// <summary>
        /// Result class for get request projects/task name value list.
        /// </summary>
        [Serializable]
        public class RequestProjectsTasksResult
        {
            /// <summary>
            /// Customer id.
            /// </summary>
            public Guid CustomerId { get; set; }
            /// <summary>
            /// Engagement id.
            /// </summary>
            public Guid EngagementId { get; set; }
            /// <summary>
            /// Project id.
            /// </summary>
            public Guid ProjectId { get; set; }
            /// <summary>
            /// Task id.
            /// </summary>
            public Guid TaskId { get; set; }
            /// <summary>
            /// Project name.
            /// </summary>
            public string Name { get; set; }
            /// <summary>
            /// Project alternate name.
            /// </summary>
            public string AlternateName { get; set; }
            /// <summary>
            /// Customer name.
            /// </summary>
            public string CustomerName { get; set; }
            /// <summary>
            /// Customer alternate name.
            /// </summary>
            public string CustomerAlternateName { get; set; }
            /// <summary>
            /// Description.
            /// </summary>
            public string Description { get; set; }

            /// <summary>
            /// Constructor for the result class.
            /// </summary>
            /// <param name="customerId">Customer id.</param>
            /// <param name="engagementId">Engagement id.</param>
            /// <param name="projectId">Project id.</param>
            /// <param name="taskId">Task id.</param>
            /// <param name="name">Project name.</param>
            /// <param name="alternateName">Project alternate name.</param>
            /// <param name="customerName">Customer name.</param>
            /// <param name="customerAlternateName">Customer alternate name.</param>
            /// <param name="description">Description.</param>
            public RequestProjectsTasksResult( Guid customerId, Guid engagementId, Guid projectId, Guid taskId, string name, string alternateName, string customerName, string customerAlternateName, string description)
            {
                // Fields are assigned as given; TaskId and AlternateName may carry Guid.Empty or
                // an empty string depending on the entity type used for the fetch.
                CustomerId = customerId;
                EngagementId = engagementId;
                ProjectId = projectId;
                TaskId = taskId;
                Name = name;
                AlternateName = alternateName;
                CustomerName = customerName;
                CustomerAlternateName = customerAlternateName;
                Description = description;
            }

        }
        #endregion Result Class
    }
}
