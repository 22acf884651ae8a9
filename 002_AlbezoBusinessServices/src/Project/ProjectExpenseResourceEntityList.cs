/*
 * Holds the resource links of one project as a CSLA child list owned by a ProjectEntity. Items are
 * loaded from a reader or a stored procedure, added or removed through SetXml or the
 * NewProjectExpenseResourceItem overloads, and saved with the parent.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using System.Data;
using Csla;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using Albezo.CommonServices.BO;
namespace Albezo.BusinessServices.Project
{
	[Serializable()]
	public class ProjectExpenseResourceEntityList : CPBusinessListBase<ProjectExpenseResourceEntityList, ProjectExpenseResourceEntity>
	{
		public void SetXml(string xml)
		{
			// Expects a root element of e elements, each with an action attribute A and a Guid
			// attribute id. A is compared case-insensitively, so "a" also adds. All adds run
			// before any delete, so adding and deleting the same id in one document leaves it out.
			var elements = XDocument.Parse(xml).Element("root").Elements("e").Select(i => i);
						foreach (XElement n in elements.Where (p => ((string)p.Attribute("A")).Equals ("A", StringComparison.InvariantCultureIgnoreCase)))
						{
				// Ids already present are skipped, so repeated adds yield one item.
				if (FindItemByResourceId((Guid)n.Attribute("id")) == null)
							NewProjectExpenseResourceItem ((Guid)n.Attribute("id"));
			}
						foreach (XElement o in elements.Where (p => ((string)p.Attribute("A")).Equals ("D", StringComparison.InvariantCultureIgnoreCase)))
						{
				var item = FindItemByResourceId((Guid)o.Attribute("id"));
								// In a CSLA list, removing a fetched item keeps it for deletion on
								// the next save; ids not in the list are ignored.
								if (item != null)
												Remove(item);
			}
		}
		public ProjectExpenseResourceEntityList()
		{
			MarkAsChild();
		}
		
		public ProjectExpenseResourceEntity NewProjectExpenseResourceItem()
		{
			// Requires the list's parent to be a ProjectEntity; the new item receives only its
			// project id.
			var pObject = DataPortal.CreateChild<ProjectExpenseResourceEntity>(new SingleCriteria<ProjectExpenseResourceEntity, ProjectEntity>((ProjectEntity)Parent));
			Add(pObject);
			return pObject;
		}
		public ProjectExpenseResourceEntity NewProjectExpenseResourceItem(Guid resourceId)
		{
			var pObject = DataPortal.CreateChild<ProjectExpenseResourceEntity>(new ProjectExpenseResourceEntity.CriteriaCreateByXML((ProjectEntity)Parent, resourceId));
			Add(pObject);
			return pObject;
		}
		internal static ProjectExpenseResourceEntityList NewList()
		{
			return new ProjectExpenseResourceEntityList();
		}
	
		public ProjectExpenseResourceEntity FindItemByResourceId(Guid id)
		{
			// Linear scan returning the first match or null; items already removed are not
			// searched.
			foreach (var item in this)
			{
				if (item.ResourceId.Id.Equals(id))
					return item;
			}
			return null;
		}
		
		internal static ProjectExpenseResourceEntityList GetItems(ProjectEntity project)
		{
			return(DataPortal.FetchChild<ProjectExpenseResourceEntityList>(new SingleCriteria<ProjectExpenseResourceEntityList, ProjectEntity>(project)));
		}
		

		internal static ProjectExpenseResourceEntityList GetItem(CPSafeDataReader reader, ProjectEntity project)
		{
			return DataPortal.FetchChild<ProjectExpenseResourceEntityList>(reader, project);
		}
		
		protected void Child_Fetch(CPSafeDataReader reader, ProjectEntity project)
		{
			// List-changed events stay off while the rest of the caller's reader is added, then
			// are switched back on.
			RaiseListChangedEvents = false;
			while (reader.Read())
			{
				Add(ProjectExpenseResourceEntity.GetProjectExpenseResourceEntity(reader, project));
			}
			RaiseListChangedEvents = true;
		}

		protected void Child_Fetch(SingleCriteria<ProjectExpenseResourceEntityList, ProjectEntity> criteria)
		{
			var db = CPUtilities.CreateDatabase();
			
			using (var cmd = CPUtilities.GetStoredProcCommand(db, "daProjectEdit_GetProjectExpenseResources"))
			{
				db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.Value.ProjectId);
				// The task filter is Guid.Empty; the user id is parsed from the LoggedInUser
				// global value, and the Guid constructor throws on a non-Guid string.
				db.AddInParameter(cmd, "@TaskId", DbType.Guid, Guid.Empty);
				db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
				using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					RaiseListChangedEvents = false;
					while (reader.Read())
					{
						 Add(ProjectExpenseResourceEntity.GetProjectExpenseResourceEntity(reader, criteria.Value));
					}
					RaiseListChangedEvents = true;
				}
			}
		}
	}
}
