/*
 * Holds the objective links of one project as a CSLA child list under a ProjectEntity parent. The
 * criteria fetch loads every non-deleted competitor in a qualifying category, left-joined to this
 * project's ProjectObjectives rows, so competitors without a link still appear as items. SetXml
 * applies edits from an XML document in three passes: additions, then deletions, then the primary
 * flag. New items are created through the data portal; NewProjectObjectiveItem and SetXml cast
 * Parent to ProjectEntity. The find methods scan the list in order and return the first match or
 * null.
 */
using System;
using System.Collections.Generic;
using Csla;
using Csla.Data;
using System.Data.SqlClient;
using Albezo.CommonServices.BO.Data;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using DbCommand = System.Data.Common.DbCommand;
using DbType = System.Data.DbType;
using System.Linq;
using System.Xml.Linq;

namespace Albezo.BusinessServices.Project
{
    [Serializable()]
    public class ProjectObjectiveEntityList : Albezo.CommonServices.BO.CPBusinessListBase<ProjectObjectiveEntityList, ProjectObjectiveEntity>
    {
        /// <summary>
        /// Expects a document shaped like &lt;root&gt;&lt;e id="guid" A="A"
        /// Primary="1"/&gt;&lt;/root&gt;. Every e element must carry both an A attribute and an id.
        /// If A is missing, the string cast yields null and Equals throws. If id is missing, the
        /// Guid conversion throws.
        /// </summary>
        public void SetXml(string xml)
        {
            // The root element must be named root. The query is lazy, so each of the three loops
            // filters the parsed elements again.
            IEnumerable<XElement> items = XDocument.Parse(xml).Element("root").Elements("e").Select(i => i);

            //New Lines Added
            foreach (XElement i in items.Where(p => ((string)p.Attribute("A")).Equals("A", StringComparison.InvariantCultureIgnoreCase)))
            {
                // Adding an objective already in the list is ignored, so duplicate "A" entries add
                // one item. A competitor the fetch listed without a link (empty ProjectId) is
                // replaced by a new item, so the link is inserted on save.
                ProjectObjectiveEntity existing = FindItemByObjectiveId((Guid)i.Attribute("id"));
                if (existing == null || existing.ProjectId == Guid.Empty)
                {
                    if (existing != null)
                    {
                        this.Remove(existing);
                    }
                    // The new link uses the parent project's id and starts as non-primary; the
                    // third loop sets the primary flag.
                    NewProjectObjectiveItem(((ProjectEntity)Parent).ProjectId, (Guid)i.Attribute("id"), false);
                }
            }
            //Removed Lines deleted
            foreach (XElement i in items.Where(p => ((string)p.Attribute("A")).Equals("D", StringComparison.InvariantCultureIgnoreCase)))
            {
                // An id that is not in the list is ignored. Removing a fetched item moves it to
                // the deleted list so Child_DeleteSelf runs on save, while a new item is simply
                // dropped.
                ProjectObjectiveEntity valueObject = FindItemByObjectiveId((Guid)i.Attribute("id"));
                if (valueObject != null)
                {
                    this.Remove(valueObject);
                }
            }

            foreach (XElement i in items.Where(p => (string)p.Attribute("Primary") == "1"))
            {
                ProjectObjectiveEntity original = FindPrimaryObjective();
                if (original != null)
                {
                    if (((Guid)i.Attribute("id")).Equals(original.ObjectiveId))
                    {
                        return;
                    }
                    else
                    {
                        // The current primary is cleared before the new one is set. For example,
                        // with A primary and an element marking B, A ends up false and B ends up
                        // true.
                        original.PrimaryObj = false;
                    }
                }

                // If the marked id is not in the list, nothing is set, and after the clearing
                // above no item is primary.
                original = FindItemByObjectiveId((Guid)i.Attribute("id"));
                if (original != null)
                {
                    original.PrimaryObj = true;
                }
            }
        }

        #region Constructor

        /// <summary>
        /// As a child list, it is saved through its parent rather than on its own.
        /// </summary>
        public ProjectObjectiveEntityList()
        {
            MarkAsChild();
        }
        #endregion

        #region Business Methods

        public ProjectObjectiveEntity NewProjectObjectiveItem()
        {
            // Parent must be a ProjectEntity, or the cast throws; the new item takes only the
            // project id from it.
            ProjectObjectiveEntity valueObject = DataPortal.CreateChild<ProjectObjectiveEntity>(new SingleCriteria<ProjectObjectiveEntity, ProjectEntity>((ProjectEntity)this.Parent));
            Add(valueObject);
            return valueObject;
        }

        /// <summary>
        /// Used by SetXml for additions; the item is created through the data portal's
        /// three-argument Child_Create and then added to the list.
        /// </summary>
        public ProjectObjectiveEntity NewProjectObjectiveItem(Guid projectId, Guid objectiveId, bool primaryObj)
        {
            ProjectObjectiveEntity valueObject = DataPortal.CreateChild<ProjectObjectiveEntity>(projectId, objectiveId, primaryObj);
            Add(valueObject);
            return valueObject;
        }


        internal static ProjectObjectiveEntityList NewList()
        {
            return new ProjectObjectiveEntityList();
        }

        /// <summary>
        /// Attempts to find an equal existing item in the Business Object
        /// </summary>
        /// <param name="id">The Guid identifier of the item to find</param>
        /// <returns>The existing item if found, or null</returns>
        public ProjectObjectiveEntity FindItemByObjectiveId(Guid id)
        {
            // Compares against the Id of each item's IdentityField and returns the first match in
            // list order.
            foreach (ProjectObjectiveEntity valueObject in this)
            {
                if (valueObject.ObjectiveId.Id.Equals(id))
                {
                    return valueObject;
                }
            }
            return null;
        }

        public ProjectObjectiveEntity FindPrimaryObjective()
        {
            // Returns the first item flagged as primary.
            foreach (ProjectObjectiveEntity valueObject in this)
            {
                if (valueObject.PrimaryObj)
                {
                    return valueObject;
                }
            }
            return null;
        }

        internal static ProjectObjectiveEntityList GetItems(Guid projectId)
        {
            return DataPortal.FetchChild<ProjectObjectiveEntityList>(new SingleCriteria<ProjectObjectiveEntityList, Guid>(projectId));
        }

        /// <summary>
        /// The reader is not positioned yet; Child_Fetch reads every remaining row.
        /// </summary>
        internal static ProjectObjectiveEntityList GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectObjectiveEntityList>(reader);
        }

        /// <summary>
        /// List-changed events are suppressed while rows are added, so no per-item notifications
        /// fire during loading.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(ProjectObjectiveEntity.GetProjectObjectiveEntity(reader));
            }
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Runs the competitor query for the project id in the criteria and adds one item per
        /// returned row.
        /// </summary>
        protected void Child_Fetch(SingleCriteria<ProjectObjectiveEntityList, Guid> criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbQuery = new StringBuilder();
            // DISTINCT keeps a competitor that is linked to several qualifying categories from
            // appearing once per category link.
            sbQuery.Append("SELECT   DISTINCT C.CompetitorId AS ObjectiveId, ");
            sbQuery.Append("                  C.Name, ");
            // ISNULL supplies ProjectId and PrimaryObj for competitors with no link row for this
            // project, so each row still loads into a complete item.
            sbQuery.Append("                  ISNULL(PO.ProjectId,'00000000-0000-0000-0000-000000000000') AS ProjectId, ");
            sbQuery.Append("                  ISNULL(PO.PrimaryObj,0) AS PrimaryObj ");
            // The NOLOCK hints read without shared locks, so rows from uncommitted transactions
            // can appear in the result.
            sbQuery.Append("FROM     Competitors C WITH (NOLOCK) ");
            sbQuery.Append("         LEFT OUTER JOIN ProjectObjectives PO WITH (NOLOCK) ");
            sbQuery.Append("           ON C.CompetitorId = PO.ObjectiveId ");
            // The project filter sits in the ON clause rather than in WHERE, so the outer join
            // keeps competitors that are not linked to this project.
            sbQuery.Append("              AND PO.ProjectId = @ProjectId ");
            sbQuery.Append("         INNER JOIN CompetitorCategoryLink CCL WITH (NOLOCK) ");
            sbQuery.Append("           ON C.CompetitorId = CCL.CompetitorId ");
            sbQuery.Append("         INNER JOIN CompetitorCategory CC WITH (NOLOCK) ");
            sbQuery.Append("           ON CCL.CategoryId = CC.CategoryId ");
            sbQuery.Append("              AND CC.ITD = 1 ");
            sbQuery.Append("              AND CC.Deleted = 0x0 ");
            sbQuery.Append("WHERE    C.Deleted = 0 ");
            sbQuery.Append("ORDER BY Name");
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sbQuery.ToString()))
            {
                database.AddInParameter(command, "@ProjectId", DbType.Guid, criteria.Value);
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        Add(ProjectObjectiveEntity.GetProjectObjectiveEntity(reader));
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }

        #endregion
    }
}
