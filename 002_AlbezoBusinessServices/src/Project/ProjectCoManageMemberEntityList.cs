using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq.Expressions;
using System.Text;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Xml.Linq;
using System.Linq;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// The co-managers of one project, kept as a child list of ProjectEntity. Several methods cast
    /// Parent to ProjectEntity, so the list must belong to a project before new items are added.
    /// </summary>
    [Serializable]
    public class ProjectCoManageMemberEntityList : CPBusinessListBase<ProjectCoManageMemberEntityList, ProjectCoManageMemberEntity>
    {
        public void SetXml(string xml)
        {
            // The XML is expected to look like <root><e A="A|D" id="guid" Sys="bool"
            // Edit="bool"/></root>. A missing root element, or an entry without A, throws.
            IEnumerable<XElement> newDataSource = from i in XDocument.Parse(xml).Element("root").Elements("e") select i;

            // Additions are applied before deletions. If the same id appears as both an addition
            // and a deletion, the deletion wins.
            IEnumerable<XElement> addRecords = from p in newDataSource where ((string)p.Attribute("A")).Equals("A", StringComparison.InvariantCultureIgnoreCase) select p;

            IEnumerable<XElement> deleteRecords = from p in newDataSource where ((string)p.Attribute("A")).Equals("D", StringComparison.InvariantCultureIgnoreCase) select p;

            foreach (XElement xel in addRecords)
            {
                // A resource that is already in the list is skipped, so duplicate add entries
                // never make a second row with the same key.
                if (this.FindItemByResourceId((Guid)xel.Attribute("id")) == null)
                {
                    NewProjectCoManageMemberItem((Guid)xel.Attribute("id"), (bool)xel.Attribute("Sys"), (bool)xel.Attribute("Edit"));
                }
            }

            foreach (XElement xel in deleteRecords)
            {
                ProjectCoManageMemberEntity item = this.FindItemByResourceId((Guid)xel.Attribute("id"));

                // A deletion for a resource that is not in the list is ignored. Remove marks the
                // item deleted, so the row is removed on the next save.
                if (item != null)
                    this.Remove(item);
            }
        }

        public ProjectCoManageMemberEntityList()
		{
			MarkAsChild();

        }

        public ProjectCoManageMemberEntity NewProjectCoManageMemberItem()
        {
            // Creates an item with only ProjectId set; the caller must fill in the other key
            // fields before it is saved.
            ProjectCoManageMemberEntity item = DataPortal.CreateChild<ProjectCoManageMemberEntity>(new SingleCriteria<ProjectCoManageMemberEntity, ProjectEntity>((ProjectEntity)(this.Parent)));
            this.Add(item);
            return item;
        }
		/// <summary>
		/// Creates a new ProjectCoManageMemberEntity object and adds it to this ProjectCoManageMemberEntityList
		/// </summary>
		/// <returns>The newly created ProjectCoManageMemberEntity object which has been added to the list.</returns>
        public ProjectCoManageMemberEntity NewProjectCoManageMemberItem(Guid resourceId, bool addBySystem, bool editAccess)
        {
            ProjectCoManageMemberEntity item = DataPortal.CreateChild<ProjectCoManageMemberEntity>(new ProjectCoManageMemberEntity.CriteriaCreateByXML((ProjectEntity)(this.Parent), resourceId, addBySystem, editAccess));
			this.Add(item);
			return item;
		}	

		/// <summary>
		/// Creates a new empty List
		/// </summary>
        internal static ProjectCoManageMemberEntityList NewList()
		{
            return new ProjectCoManageMemberEntityList();
		}

        public ProjectCoManageMemberEntity FindItemByResourceId(Guid id)
        {
            // This is a linear search. Only the Id of ResourceId is compared, and the first match
            // is returned.
            foreach(ProjectCoManageMemberEntity item in this)
            {
                if (item.ResourceId.Id.Equals(id))
                    return item;
            }
            return null;
        }

        #region "DB Access"
        /// <summary>
        /// Fetches an instance of this object based on the search criteria used (ProjectId).
        /// </summary>
        /// <param name="projectId"></param>
        /// <returns></returns>
        internal static ProjectCoManageMemberEntityList GetItems(Guid projectId)
        {
            return DataPortal.FetchChild<ProjectCoManageMemberEntityList>(new Csla.SingleCriteria<ProjectCoManageMemberEntityList, Guid>(projectId));
        }

        internal static ProjectCoManageMemberEntityList GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectCoManageMemberEntityList>(reader);
        }

        /// <summary>
        /// Used by FetchChild when it is called with a reader (see GetItem); adds one child per row of the reader.
        /// </summary>
        /// <param name="reader"></param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-change events are switched off while rows are loaded so bound controls are not
            // notified once per row.
            this.RaiseListChangedEvents = false;

            while (reader.Read())
            {
                this.Add(ProjectCoManageMemberEntity.GetProjectCoManageMemberEntity(reader));
            }

            this.RaiseListChangedEvents = true;
        }
        
        /// <summary>
        /// Used by Fetch to bring a list of child records into this collection.
        /// </summary>
        /// <param name="criteria">Criteria used to fetch the co-manage member child records.
        /// In this method only the ProjectId is taken out of the criteria and used for the search.</param>
        protected void Child_Fetch(SingleCriteria<ProjectCoManageMemberEntityList, Guid> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sbQL = new StringBuilder();
            sbQL.Append("SELECT   CM.*, ");
            sbQL.Append("         R.Name, ");
            sbQL.Append("         R.AlternateName, ");
            sbQL.Append("         R.FullName, ");
            sbQL.Append("         RA.EmailAddress ");
            sbQL.Append("FROM     Resources R WITH (NOLOCK) ");
            sbQL.Append("         INNER JOIN ResourceAddress RA WITH (NOLOCK) ");
            sbQL.Append("           ON R.ResourceId = RA.ResourceId ");
            sbQL.Append("         INNER JOIN CoManageMember CM WITH (NOLOCK) ");
            sbQL.Append("           ON R.ResourceId = CM.ResourceId ");
            // Only resources returned by FT_GetResourcesByFeatures for this feature code are
            // included. The project's own manager is left out through the ManageMember subquery.
            sbQL.Append("         INNER JOIN dbo.FT_GetResourcesByFeatures('MTK') FT ");
            sbQL.Append("           ON FT.ResourceId = R.ResourceId ");
            sbQL.Append("              AND CM.ProjectId = @ProjectId ");
            // The NOT IN against a subquery leaves out every ManageMember resource of the project.
            // If there is none, all co-managers of the project come back.
            sbQL.Append("              AND CM.Resourceid NOT IN (SELECT resourceId ");
            sbQL.Append("                                    FROM   ManageMember WITH (NOLOCK) ");
            sbQL.Append("                                    WHERE  ProjectId = @ProjectId) ");
            // The rows are sorted by resource name. Resources with no ResourceAddress row are
            // dropped by the inner join, and a resource with several addresses appears once per
            // address.
            sbQL.Append("ORDER BY R.Name");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQL.ToString()))
            {
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.Value);
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    this.RaiseListChangedEvents = false;

                    while (reader.Read())
                    {
                        this.Add(ProjectCoManageMemberEntity.GetProjectCoManageMemberEntity(reader));
                    }

                    this.RaiseListChangedEvents = true;
                }
            }
        }

        #endregion
}

}
