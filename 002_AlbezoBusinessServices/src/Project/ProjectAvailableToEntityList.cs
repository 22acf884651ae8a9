/*
 * Holds every resource link of one ProjectEntity as a child list. It is filled either from a
 * reader the caller already has or by running the stored procedure
 * daProjectEdit_GetProjectAvailableTo for the project. Both fill paths turn each row into a
 * ProjectAvailableToEntity. New items take the list's Parent as their project.
 */
namespace Albezo.BusinessServices.Project
{
    using System;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using System.Data;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using System.Data.Common;

    [Serializable()]
    public class ProjectAvailableToEntityList : CPBusinessListBase<ProjectAvailableToEntityList, ProjectAvailableToEntity>
    {
        #region " New (editing)"
        public ProjectAvailableToEntityList()
        {
            this.MarkAsChild();
        }

        public ProjectAvailableToEntity NewProjectAvailableToItem()
        {
            // The cast needs the list's Parent to be a ProjectEntity; any other parent type throws
            // InvalidCastException.
            var item = DataPortal.CreateChild<ProjectAvailableToEntity>(new SingleCriteria<ProjectAvailableToEntity, ProjectEntity>((ProjectEntity)this.Parent));
            this.Add(item);
            return item;
        }

        internal static ProjectAvailableToEntityList NewList()
        {
            return new ProjectAvailableToEntityList();
        }

        #endregion

        #region " Search (reuseable) "
        /// <summary>
        /// Searches item by item and returns the first child whose ResourceId.Id matches, or null
        /// when none does.
        /// </summary>
        public ProjectAvailableToEntity FindItemByResourceId(Guid id)
        {
            foreach (ProjectAvailableToEntity child in this)
            {
                if (child.ResourceId.Id.Equals(id))
                {
                    return child;
                }
            }
            return null;
        }

        #endregion

        #region " Get (children)"
        internal static ProjectAvailableToEntityList GetItems(ProjectEntity project)
        {
            return DataPortal.FetchChild<ProjectAvailableToEntityList>(new SingleCriteria<ProjectAvailableToEntityList, ProjectEntity>(project));
        }
        internal static ProjectAvailableToEntityList GetItem(CPSafeDataReader reader, ProjectEntity project)
        {
            return DataPortal.FetchChild<ProjectAvailableToEntityList>(reader, project);
        }

        /// <summary>
        /// This overload reads the reader until it is empty and turns each row into one child.
        /// List-changed events are paused so bound controls do not refresh once per row.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader, ProjectEntity project)
        {
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(ProjectAvailableToEntity.GetProjectAvailableToEntity(reader, project));
            }
            this.RaiseListChangedEvents = true;
        }

        protected void Child_Fetch(SingleCriteria<ProjectAvailableToEntityList, ProjectEntity> criteria)
        {
            var db = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daProjectEdit_GetProjectAvailableTo"))
            {
                // TaskId is sent as Guid.Empty, so the procedure is called for the project as a
                // whole.
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.Value.ProjectId);
                db.AddInParameter(cmd, "@TaskId", DbType.Guid, Guid.Empty);
                // GlobalContext must hold a "LoggedInUser" entry whose text parses as a Guid. A
                // missing entry throws NullReferenceException, and other text throws
                // FormatException.
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                // The using block disposes the reader once every row has been added.
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(ProjectAvailableToEntity.GetProjectAvailableToEntity(reader, criteria.Value));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }
        #endregion


    }
}
