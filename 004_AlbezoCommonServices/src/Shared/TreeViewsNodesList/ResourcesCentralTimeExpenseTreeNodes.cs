using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Xml.Linq;

namespace Albezo.CommonServices.Shared.TreeViewsNodesList
{
    /// <summary>
    /// List of ResourcesCentralTimeExpenseTreeNodes in the Databse
    /// Used For Retrive Multiple Workgroups Recursively
    /// Used For Retrive Site Group,Workgroups and Resources
    /// Inherits from CPNameValueListBase
    /// Contains Method used for Data Access
    /// Get List of strongly typed ResourcesCentralTimeExpenseTreeNodes.
    /// </summary>
    [Serializable()]
    public class ResourcesCentralTimeExpenseTreeNodes : CPNameValueListBase<Guid, ResourcesCentralTimeExpenseTreeNodes.ResourceResult>
    {
        /// <summary>
        /// Active Resourge Tree Nodes of the Database based on Node parameter.
        /// </summary>
        /// <param name="features">Features</param>
        /// <param name="action">Action</param>
        /// <param name="xmlDoc">XmlDoc</param>
        /// <param name="nodeId">Node Id</param>
        /// <param name="nodeType">Node Type</param>
        /// <returns>Database Name Value List of ResourcesCentralTimeExpenseTreeNodes</returns>
        public static ResourcesCentralTimeExpenseTreeNodes GetResourcesCentralTimeExpenseTreeNodes(string features, string action, string xmlDoc, Guid? nodeId = null, string nodeType = "")
        {
            // Action is upper-cased and NodeType lower-cased here, because the fetch compares them
            // with exact strings ("INL", "EXP", "sgwgp", "swgp"). A null action or nodeType throws
            // at this point.
            return nodeId == null ? DataPortal.Fetch<ResourcesCentralTimeExpenseTreeNodes>(new CriteriaResourcesCentralTimeExpenseTreeNodes(features, action.ToUpper(), xmlDoc)) :
                 DataPortal.Fetch<ResourcesCentralTimeExpenseTreeNodes>(new CriteriaResourcesCentralTimeExpenseTreeNodes(features, action.ToUpper(), xmlDoc, nodeId, nodeType.ToLower()));
        }

        /// <summary>
        /// Retrieves List of All Active Resource Tree Nodes from the database and loads iteratively in For loop based on Node Parameter.
        /// </summary>
        /// <param name="criteria">Resource Tree Multiple Criteria</param>
        protected void DataPortal_Fetch(CriteriaResourcesCentralTimeExpenseTreeNodes criteria)
        {
            // Change events are switched off and the list is unlocked only while rows are loaded;
            // both are restored at the end. An exception thrown partway skips that restore.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            string searchText = string.Empty;

            var db = CPUtilities.CreateDatabase();

            using (DbCommand sqlCommand = CPUtilities.GetStoredProcCommand(db, "GetResourcesCentralTimeExpense"))
            {
                // Requires the global context to hold a "LoggedInUser" entry in Guid string form;
                // otherwise this line throws before the query runs.
                db.AddInParameter(sqlCommand, "@UserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(sqlCommand, "@Features", DbType.String, criteria.Features);
                db.AddInParameter(sqlCommand, "@Action", DbType.String, criteria.Action);
                db.AddInParameter(sqlCommand, "@XMLStr", DbType.String, criteria.XmlDoc);

                // NodeId and NodeType are sent only for an expand request, and are left out
                // entirely for the initial load.
                if (criteria.NodeId != null)
                {
                    db.AddInParameter(sqlCommand, "@NodeId", DbType.Guid, criteria.NodeId);
                    db.AddInParameter(sqlCommand, "@NodeType", DbType.String, criteria.NodeType);
                }

                using (var dr = new CPSafeDataReader(db.ExecuteReader(sqlCommand)))
                {
                    // The reader is already open, but which columns are read depends on the search
                    // text in the request XML. XmlDoc must therefore be well-formed XML for INL,
                    // or Parse throws.
                    if (criteria.Action == "INL")
                    {
                        XElement rootElement = XElement.Parse(criteria.XmlDoc);
                        // Only a searchTxt element directly under the root counts. When none is
                        // present, the search text stays empty and the short column set is read.
                        XElement serchTxtElement = rootElement.Elements("searchTxt").Where(Item => Item != null).FirstOrDefault();
                        if (serchTxtElement != null)
                        {
                            searchText = serchTxtElement.Value;
                        }

                        // A search result carries parent, OBS, type, level and child information
                        // so the matches can be placed in the tree. A plain initial load needs
                        // only the id and name.
                        if (searchText.Length > 0)
                        {
                            while (dr.Read())
                            {
                                // Each pair is keyed by EntityId, so an entity that appears more
                                // than once produces duplicate keys in this list.
                                Add(new NameValuePair(dr.GetGuid("EntityId"), new ResourceResult(dr.GetGuid("EntityId"), dr.GetString("EntityName"), dr.GetNullableGuid("ParentId"), dr.GetString("ParentType"), dr.GetString("OBS"), dr.GetString("CPType"), dr.GetInt32("CPLevel"), dr.GetBoolean("HasChildren"))));
                            }
                        }
                        else
                        {
                            while (dr.Read())
                            {
                                Add(new NameValuePair(dr.GetGuid("EntityId"), new ResourceResult(dr.GetGuid("EntityId"), dr.GetString("EntityName"))));
                            }
                        }
                    }

                    // Any other action, or any other node type under EXP, adds no rows and returns
                    // an empty list.
                    if (criteria.Action == "EXP")
                    {
                        if (criteria.NodeType == "sgwgp")
                        {
                            while (dr.Read())
                            {
                                Add(new NameValuePair(dr.GetGuid("EntityId"), new ResourceResult(dr.GetGuid("EntityId"), dr.GetString("EntityName"))));
                            }
                        }

                        // Expanding this node type reads two result sets in order: first
                        // resources, tagged "RES", then child workgroups, tagged "WGP". Swapping
                        // the order would tag the rows wrongly.
                        if (criteria.NodeType == "swgp")
                        {
                            while (dr.Read())
                            {
                                Add(new NameValuePair(dr.GetGuid("EntityId"), new ResourceResult(dr.GetGuid("EntityId"), dr.GetString("EntityName"), "RES")));
                            }

                            dr.NextResult();
                            while (dr.Read())
                            {
                                Add(new NameValuePair(dr.GetGuid("EntityId"), new ResourceResult(dr.GetGuid("EntityId"), dr.GetString("EntityName"), "WGP")));
                            }

                            // Moves past any result set that follows; nothing after the second set
                            // is read.
                            dr.NextResult();
                        }
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Multiple Criteria for Getting Resource Tree Nodes based on the Node Type.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaResourcesCentralTimeExpenseTreeNodes : CPCriteriaBase<CriteriaResourcesCentralTimeExpenseTreeNodes>
        {
            /// <summary>
            /// Gets or sets Features. Timeentry = TE, ExpenseManagement = EXP
            /// </summary>
            internal string Features { get; set; }

            /// <summary>
            /// Gets or sets Action.( INL,EXP)
            /// </summary>
            internal string Action { get; set; }

            /// <summary>
            /// Gets or sets XmlDoc.
            /// </summary>
            internal string XmlDoc { get; set; }

            /// <summary>
            /// Gets or sets Node Id.
            /// </summary>
            internal Guid? NodeId { get; set; }

            /// <summary>
            /// Gets or sets Node Type.
            /// </summary>
            internal string NodeType { get; set; }

            /// <summary>
            /// Initializes a new instance of the <see cref="CriteriaResourcesCentralTimeExpenseTreeNodes" /> class.
            /// This constructor is to Get Child Nodes for the parent Node.
            /// </summary>
            /// <param name="features">Features</param>
            /// <param name="action">Action</param>
            /// <param name="xmlDoc">XmlDoc</param>
            /// <param name="nodeId">Node Id supply to get the Child of Node</param>
            /// <param name="nodeType">Node Type, supply to get the child of Node</param>
            internal CriteriaResourcesCentralTimeExpenseTreeNodes(string features, string action, string xmlDoc, Guid? nodeId, string nodeType)
            {
                this.Features = features;
                this.Action = action;
                this.XmlDoc = xmlDoc;
                this.NodeId = nodeId;
                this.NodeType = nodeType;
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="CriteriaResourcesCentralTimeExpenseTreeNodes" /> class.
            /// This constructor is to Get Site Group, Workgroup and Resource.
            /// </summary>
            /// <param name="features">Features</param>
            /// <param name="action">Action</param>
            /// <param name="xmlDoc">XmlDoc</param>
            internal CriteriaResourcesCentralTimeExpenseTreeNodes(string features, string action, string xmlDoc)
            {
                this.Features = features;
                this.Action = action;
                this.XmlDoc = xmlDoc;
            }
        }

        /// <summary>
        /// Resource Tree Nodes.
        /// </summary>
        [Serializable()]
        public class ResourceResult
        {
            /// <summary>
            /// Gets or sets Entity Id.
            /// </summary>
            public Guid EntityId { get; set; }

            /// <summary>
            /// Gets or sets Entity Name.
            /// </summary>
            public string EntityName { get; set; }

            /// <summary>
            /// Gets or sets Parent Entity Id.
            /// </summary>
            public Guid? ParentEntityId { get; set; }

            /// <summary>
            /// Gets or sets Parent Type.
            /// </summary>
            public string ParentType { get; set; }

            /// <summary>
            /// Gets or sets OBS.
            /// </summary>
            public string OBS { get; set; }

            /// <summary>
            /// Gets or sets CP Type.
            /// </summary>
            public string CPType { get; set; }

            /// <summary>
            /// Gets or sets CP Level.
            /// </summary>
            public int CPLevel { get; set; }

            /// <summary>
            /// Gets or sets Has Children.
            /// </summary>
            public bool HasChildren { get; set; }

            /// <summary>
            /// Initializes a new instance of the <see cref="ResourceResult" /> class.
            /// Constructor 1 initialize the results of the Resource Tree Node.
            /// </summary>
            /// <param name="enityId">Entity Id</param>
            /// <param name="entityName">Entity Name</param>
            public ResourceResult(Guid enityId, string entityName)
            {
                this.EntityId = enityId;
                this.EntityName = entityName;
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="ResourceResult" /> class.
            /// Constructor 2 initialize the results of the Resource Tree Node.
            /// </summary>
            /// <param name="enityId">Entity Id</param>
            /// <param name="entityName">Entity Name</param>
            /// <param name="cptype">CP Type</param>
            public ResourceResult(Guid enityId, string entityName, string cptype)
            {
                this.EntityId = enityId;
                this.EntityName = entityName;
                this.CPType = cptype;
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="ResourceResult" /> class.
            /// Constructor 3 initialize the results of the Resource Tree Node.
            /// </summary>
            /// <param name="enityId">Entity Id</param>
            /// <param name="entityName">Entity Name</param>
            /// <param name="parentEntityId">Parent EntityId</param>
            /// <param name="parentType">Parent type</param>
            /// <param name="obs">OBS</param>
            /// <param name="cptype">CP Type</param>
            /// <param name="cplevel">CP Level</param>
            /// <param name="hasChildren">Has Children</param>
            public ResourceResult(Guid enityId, string entityName, Guid? parentEntityId, string parentType, string obs, string cptype, int cplevel, bool hasChildren)
            {
                this.EntityId = enityId;
                this.EntityName = entityName;
                this.ParentEntityId = parentEntityId;
                this.ParentType = parentType;
                this.OBS = obs;
                this.CPType = cptype;
                this.CPLevel = cplevel;
                this.HasChildren = hasChildren;
            }
        }
    }
}
