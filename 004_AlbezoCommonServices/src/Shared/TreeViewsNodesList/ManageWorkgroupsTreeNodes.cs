/*
 * Loads the nodes of a workgroup-management tree from the stored procedure
 * GetManageWorkgroupsNodes into a read-only list of rows keyed by entity Guid. The static factory
 * normalizes the action and node type, wraps them with the XML string in a criteria object and
 * passes it to the CSLA data portal, which runs DataPortal_Fetch. The fetch sends the logged-in
 * user, action, XML and optional node data to the procedure. It then picks which WorkgroupResult
 * constructor to fill from each reader row, based on the action and, for INL, on flags read from
 * the XML.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.TreeViewsNodesList
{
    /// <summary>
    /// The manage workgroups tree nodes.
    /// </summary>
    [Serializable]
    public class ManageWorkgroupsTreeNodes : CPNameValueListBase<Guid, ManageWorkgroupsTreeNodes.WorkgroupResult>
    {
        /// <summary>
        /// Gets the manage workgroups tree nodes.
        /// </summary>
        /// <param name="action">The action.</param>
        /// <param name="xmlDoc">The XML document.</param>
        /// <param name="nodeId">The node identifier.</param>
        /// <param name="nodeType">Type of the node.</param>
        /// <returns></returns>
        public static ManageWorkgroupsTreeNodes GetManageWorkgroupsTreeNodes(string action, string xmlDoc, Guid? nodeId = null, string nodeType = "")
        {
            // With no nodeId the two-argument criteria is used, so NodeId stays null, no node
            // parameters are sent and nodeType is ignored; action must not be null since it is
            // upper-cased in both branches.
            if (nodeId == null)
            {
                return Csla.DataPortal.Fetch<ManageWorkgroupsTreeNodes>(new CriteriaManageWorkgroupsTreeNodes(action.ToUpper(), xmlDoc));
            }

            // Upper-casing lets callers pass "exp" or "inl" and still match the exact "EXP"/"INL"
            // comparisons in DataPortal_Fetch.
            return Csla.DataPortal.Fetch<ManageWorkgroupsTreeNodes>(new CriteriaManageWorkgroupsTreeNodes(action.ToUpper(), xmlDoc, nodeId, nodeType.ToLower()));
        }

        /// <summary>
        /// Runs the procedure and fills the list; the action decides which columns each row must
        /// supply, so the procedure's result shape has to match the mode chosen here.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaManageWorkgroupsTreeNodes criteria)
        {
            // Suppresses change notifications and unlocks the list so Add can be called while
            // loading; both are restored at the end of the method.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            // Defaults used when the XML lacks an element or gives an empty value: no search text
            // and both flags 0.
            string searchTxt = string.Empty;
            int checkShowList = 0;
            int checkIncludeSelected = 0;
                
            var db = CPUtilities.CreateDatabase();
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetManageWorkgroupsNodes"))
            {
                // The user comes from the CSLA global context entry "LoggedInUser"; if that entry
                // is missing or not Guid text, this line throws before the procedure runs.
                db.AddInParameter(cmd, "@UserId", System.Data.DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Action", System.Data.DbType.String, criteria.Action);
                db.AddInParameter(cmd, "@XMLStr", System.Data.DbType.String, criteria.XmlDoc);

                // Node parameters are only added for criteria built with a node id, so for INL
                // requests the procedure receives none.
                if (criteria.NodeId != null)
                {
                    db.AddInParameter(cmd, "@NodeId", System.Data.DbType.Guid, criteria.NodeId);
                    db.AddInParameter(cmd, "@NodeType", System.Data.DbType.String, criteria.NodeType);
                }

                // The procedure runs before the action is checked, so an action other than INL or
                // EXP still executes it but adds no rows.
                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {                        
                    if (criteria.Action == "INL")
                    {
                        // The XML is parsed here as well to learn which columns to read; it must
                        // be well-formed with a single root, or XElement.Parse throws.
                        var xMlStr = XElement.Parse(criteria.XmlDoc);

                        // Only direct children of the root are searched and the first one named
                        // searchTxt is used.
                        var searchStr = xMlStr.Elements("searchTxt").Where(item => item != null).FirstOrDefault();
                        if (searchStr != null)
                        {
                            searchTxt = searchStr.Value;
                        }

                        var showList = xMlStr.Elements("checkShowList").Where(item => item != null).FirstOrDefault();
                        if (showList != null)
                        {
                            // "1" gives 1 and an empty value keeps 0, but any other non-integer
                            // text makes int.Parse throw; checkSelected below follows the same
                            // rule.
                            checkShowList = showList.Value == "" ? checkShowList : int.Parse(showList.Value);
                        }

                        var includeSelected = xMlStr.Elements("checkSelected").Where(item => item != null).FirstOrDefault();
                        if (includeSelected != null)
                        {
                            checkIncludeSelected = includeSelected.Value == "" ? checkIncludeSelected : int.Parse(includeSelected.Value);
                        }
                        
                        // Example: checkSelected=1 with checkShowList=0 reads the full nine-column
                        // rows; checkSelected=0 with empty searchTxt reads three-field rows
                        // whatever checkShowList holds.
                        if (checkIncludeSelected == 1 || searchTxt.Length > 0)
                        {
                            if (checkShowList == 1)
                            {
                                // List mode with a filter active: only id, name and Selected are
                                // read, so parent and level fields stay at their defaults.
                                while (dataReader.Read())
                                {
                                    Add(new NameValuePair(dataReader.GetGuid("EntityId"), new WorkgroupResult(dataReader.GetGuid("EntityId"),
                                                                                                  dataReader.GetString("EntityName"),
                                                                                                  dataReader.GetBoolean("Selected"))));
                                }
                            }
                            else
                            {
                                // Tree mode with a filter active: the result set must also carry
                                // ParentId, ParentType, OBS, CPType, CPLevel and HasChildren,
                                // since each is read by name.
                                while (dataReader.Read())
                                {
                                    Add(new NameValuePair(dataReader.GetGuid("EntityId"), new WorkgroupResult(dataReader.GetGuid("EntityId"),
                                                                                                  dataReader.GetString("EntityName"),
                                                                                                  dataReader.GetNullableGuid("ParentId"),
                                                                                                  dataReader.GetString("ParentType"),
                                                                                                  dataReader.GetString("OBS"),
                                                                                                  dataReader.GetString("CPType"),
                                                                                                  dataReader.GetInt32("CPLevel"),
                                                                                                  dataReader.GetBoolean("Selected"),
                                                                                                  dataReader.GetBoolean("HasChildren"))));
                                }                                    
                            }
                        }
                        else
                        {
                            // With no selection filter and no search text, rows carry only id,
                            // name and Selected.
                            while (dataReader.Read())
                            {
                                Add(new NameValuePair(dataReader.GetGuid("EntityId"), new WorkgroupResult(dataReader.GetGuid("EntityId"),
                                                                                                  dataReader.GetString("EntityName"),
                                                                                                  dataReader.GetBoolean("Selected"))));
                            }
                        }
                    }
                    else if (criteria.Action == "EXP")
                    {
                        // Expanding a node reads id, name, Selected and HasChildren, the last
                        // letting the tree know whether this child can be expanded further.
                        while (dataReader.Read())
                        {
                            Add(new NameValuePair(dataReader.GetGuid("EntityId"), new WorkgroupResult(dataReader.GetGuid("EntityId"),
                                                                                                  dataReader.GetString("EntityName"),
                                                                                                  dataReader.GetBoolean("Selected"),
                                                                                                  dataReader.GetBoolean("HasChildren"))));
                        }
                    }
                }
            }

            // Locks the list again so callers receive it read-only.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #region Criteria
        /// <summary>
        /// Carries the action, XML and optional node data through the data portal; it is marked
        /// Serializable so the portal can serialize it.
        /// </summary>
        [Serializable]
        protected internal class CriteriaManageWorkgroupsTreeNodes : CPCriteriaBase<CriteriaManageWorkgroupsTreeNodes>
        {
            internal string Action { get; set; }

            internal string XmlDoc { get; set; }

            internal Guid? NodeId { get; set; }

            internal string NodeType { get; set; }

            /// <summary>
            /// Action = EXP; NodeID = not null; NodeType = not null; XMLDoc = null
            /// Action = INL; NodeID = null; NodeType = null; XMLDoc = not null
            /// </summary>
            internal CriteriaManageWorkgroupsTreeNodes(string action, string xmlDoc, Guid? nodeId, string nodeType)
            {
                Action = action;
                XmlDoc = xmlDoc;
                NodeId = nodeId;
                NodeType = nodeType;
            }

            internal CriteriaManageWorkgroupsTreeNodes(string action, string xmlDoc)
            {
                Action = action;
                XmlDoc = xmlDoc;
            }
        }
        #endregion

        /// <summary>
        /// One tree row; properties not set by the constructor in use keep their defaults (null, 0,
        /// false), so readers must know which mode produced a row.
        /// </summary>
        [Serializable]
        public class WorkgroupResult
        {
            public Guid EntityId { get; set; }
            public string EntityName { get; set; }
            public Guid? ParentEntityId { get; set; }
            public string ParentType { get; set; }
            public string OBS { get; set; }
            public string CPType { get; set; }
            public int CPLevel { get; set; }
            public bool Selected { get; set; }
            public bool HasChildren { get; set; }

            /// <summary>
            /// Used for INL rows in list mode or with no filter.
            /// </summary>
            public WorkgroupResult(Guid enityId, string entityName, bool selected)
            {
                EntityId = enityId;
                EntityName = entityName;
                Selected = selected;
            }

            /// <summary>
            /// Used for EXP rows, where HasChildren is needed but parent and level data are not.
            /// </summary>
            public WorkgroupResult(Guid enityId, string entityName, bool selected, bool hasChildren)
            {
                EntityId = enityId;
                EntityName = entityName;
                Selected = selected;
                HasChildren = hasChildren;
            }

            /// <summary>
            /// Used for filtered INL rows in tree mode; the reader's ParentId column is stored as
            /// ParentEntityId.
            /// </summary>
            public WorkgroupResult(Guid enityId, string entityName, Guid? parentEnityId, string parentType, string obs, string cptype, int cplevel,
                bool selected, bool hasChildren)
            {
                EntityId = enityId;
                EntityName = entityName;
                ParentEntityId = parentEnityId;
                ParentType = parentType;
                OBS = obs;
                CPType = cptype;
                CPLevel = cplevel;
                Selected = selected;
                HasChildren = hasChildren;
            }
        }
    }
}
