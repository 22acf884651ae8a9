using System;
using System.Data;

using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared.CommandObjects;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name Value List class that contains user preferred resource for a given project. Based on the entity id and type (cost/assigned) it will bring back either the users in Project team or users who have submitted time on the project.
    /// </summary>
    /// <seealso cref="Albezo.CommonServices.BO.CPNameValueListBase{T, TClass}" />
    [Serializable()]
    public class ProjectPreferredResourcesNameValueList : CPNameValueListBase<System.Guid, ProjectPreferredResourcesNameValueList.ResourceResult>
    {
        /// <summary>
        /// Gets the preferred resources by resource identifier.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <param name="entityId">The entity identifier.</param>
        /// <param name="iType">Type of the i.</param>
        /// <param name="bNew">if set to <c>true</c> [b new].</param>
        /// <param name="separator">The separator.</param>
        /// <param name="subProject">if set to <c>true</c> [sub project].</param>
        /// <param name="TaskId">The Task Id.</param>
        /// <returns>ProjectPreferredResourcesNameValueList.</returns>
        public static ProjectPreferredResourcesNameValueList GetProjectPreferredResourcesByResourceId(System.Guid resourceId, System.Guid entityId, int iType, bool bNew, string separator, bool subProject, System.Guid TaskId)
        {
            // The data portal picks the DataPortal_Fetch overload that matches the criteria type,
            // so this call runs the fetch that takes CriteriaPreferredResource.
            return Csla.DataPortal.Fetch<ProjectPreferredResourcesNameValueList>(new CriteriaPreferredResource(resourceId, entityId, iType, bNew, separator, subProject, TaskId));
        }

        /// <summary>
        /// Gets the project managers by input letter.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="separator">The separator.</param>
        /// <param name="searchString">The search string.</param>
        /// <param name="maxRecords">The maximum records.</param>
        /// <returns>ProjectPreferredResourcesNameValueList.</returns>
        public static ProjectPreferredResourcesNameValueList GetProjectManagersByInputLetter(System.Guid resourceId, System.Guid projectId, string separator, string searchString, int maxRecords)
        {
            // The criteria type chosen here routes to the project-manager fetch, which reuses the
            // same stored procedure with fixed flags.
            return Csla.DataPortal.Fetch<ProjectPreferredResourcesNameValueList>(new CriteriaGetProjectManagersByInputLetter(resourceId, projectId, separator, searchString, maxRecords));
        }

        /// <summary>
        /// Retrieves the specified data items from the data source.
        /// </summary>
        /// <param name="criteria">The identification criteria.</param>
        protected void DataPortal_Fetch(CriteriaPreferredResource criteria)
        {
            // First, because we are bulk-adding objects to our collection via its property,
            // and since this collection inherits from the .NET BindingList collection
            // we want to disable the list change events while this occurs so that the UI doesn't receive
            // gazzilions of notifications through data binding.
            this.RaiseListChangedEvents = false;

            // Also, allow changing the value of this collection
            this.IsReadOnly = false;

            // Each fetch creates its own database object and command, so nothing is shared between
            // calls.
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (System.Data.Common.DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetProjectPreferredResources"))
            {
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@EntityId", System.Data.DbType.Guid, criteria.EntityId);
                // IType is an int but is sent as Int16, so any value outside the Int16 range fails
                // when the parameter is converted, before the query runs.
                db.AddInParameter(cmd, "@Type", System.Data.DbType.Int16, criteria.IType);
                db.AddInParameter(cmd, "@New", System.Data.DbType.Boolean, criteria.IsNew);
                db.AddInParameter(cmd, "@Separator", System.Data.DbType.String, criteria.Separator);
                db.AddInParameter(cmd, "@SubProject", System.Data.DbType.Boolean, criteria.SubProject);
                // TaskId is sent only for type 2 with SubProject set. An empty Guid is treated as
                // "no task" and the parameter is omitted, rather than being passed as an all-zero
                // value.
                if (criteria.IType == 2 && criteria.SubProject == true)
                {
                    // Comparing against Guid.Empty is what keeps an unset task id from narrowing
                    // the results.
                    if (criteria.TaskId.CompareTo(Guid.Empty) != 0)
                        db.AddInParameter(cmd, "@TaskId", System.Data.DbType.Guid, criteria.TaskId);
                }
                // For new entities the project team check is skipped, so no extra lookup runs when
                // the entity may not exist yet.
                if (!criteria.IsNew)
                {
                    if (criteria.IType == 0)
                    {
                        // UseProjectTeam is sent only for an existing entity of type 0. This costs
                        // an extra database call through CheckCommand before the main query runs.
                        // In every other case the parameter is left out, so the procedure's own
                        // default applies.
                        db.AddInParameter(cmd, "@UseProjectTeam", System.Data.DbType.Boolean, CheckCommand.HasProjectTeam(criteria.EntityId).Found);
                    }
                }
                // The reader is disposed before the command's using block ends, so the connection
                // held by the reader is released before the command is disposed.
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // If no rows come back, the list is returned empty rather than null. Each row
                    // becomes one entry keyed by ResourceId, and duplicate ids from the procedure
                    // are added as separate entries.
                    while (dr.Read())
                    {
                        // Only types 0, 1 and 2 add entries. For any other type the rows are still
                        // read from the reader, but the list comes back empty.
                        switch (criteria.IType)
                        {
                            case 0:
                                // Type 0 is the only case where the two flags map to
                                // ExpenseResource and ProjectTeam. The same column pair would be
                                // stored in different properties if the type passed to the
                                // constructor changed.
                                this.Add(new NameValuePair(dr.GetGuid("ResourceId"), new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("Name"), dr.GetString("AlternateName"), dr.GetString("RFullName"), criteria.IType, dr.GetBoolean("ExpenseResource"), dr.GetBoolean("ProjectTeam"))));
                                break;
                            case 1:
                                // Type 1 goes through the type-switching constructor. Because the
                                // type is not 0, the two flags land in ViewProjectUser and
                                // IsDefault, not in ExpenseResource and ProjectTeam.
                                this.Add(new NameValuePair(dr.GetGuid("ResourceId"), new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("Name"), dr.GetString("AlternateName"), dr.GetString("RFullName"), criteria.IType, dr.GetBoolean("ViewProjectUser"), dr.GetBoolean("IsDefault"))));
                                break;
                            case 2:
                                // Type 2 rows use the ten-flag constructor, so edit and system
                                // flags are filled in, while ExpenseResource and ProjectTeam
                                // always stay false for these entries.
                                this.Add(new NameValuePair(dr.GetGuid("ResourceId"), new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("Name"), dr.GetString("AlternateName"), dr.GetString("RFullName"), dr.GetBoolean("ViewProjectUser"), dr.GetBoolean("IsDefault"), dr.GetBoolean("AddBySystem"), dr.GetBoolean("EditAccess"), dr.GetBoolean("NewResource"), dr.GetBoolean("EditProject"))));
                                break;
                        }
                    }
                }
            } //end db using

            // Read-only is turned back on only after every row has been added. The list had to be
            // writable during loading, because adding to a read-only list is rejected.
            this.IsReadOnly = true;
            // Finally, since we are done bulk adding objects to this collection via
            // the underlying collection, enable list change events and notify any subscribers
            // that the list has changed so data binding will occur
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Retrieves project managers based on the search string input.
        /// </summary>
        /// <param name="criteria">The identification criteria.</param>
        protected void DataPortal_Fetch(CriteriaGetProjectManagersByInputLetter criteria)
        {
            // First, because we are bulk-adding objects to our collection via its property,
            // and since this collection inherits from the .NET BindingList collection
            // we want to disable the list change events while this occurs so that the UI doesn't receive
            // gazzilions of notifications through data binding.
            this.RaiseListChangedEvents = false;

            // Also, allow changing the value of this collection
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (System.Data.Common.DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetProjectPreferredResources"))
            {
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, criteria.ResourceId);
                // The project id is sent as @EntityId because the procedure expects that parameter
                // name for both fetches.
                db.AddInParameter(cmd, "@EntityId", System.Data.DbType.Guid, criteria.ProjectId);
                // This fetch always asks for type 2 as a non-new, non-sub-project lookup. As a
                // result, neither TaskId nor UseProjectTeam is ever sent from this path.
                db.AddInParameter(cmd, "@Type", System.Data.DbType.Int16, 2);
                // New is fixed to false and SubProject to false, so this path never reaches the
                // new-entity or sub-project branches that the other fetch handles.
                db.AddInParameter(cmd, "@New", System.Data.DbType.Boolean, false);
                db.AddInParameter(cmd, "@Separator", System.Data.DbType.String, criteria.Separator);
                db.AddInParameter(cmd, "@SubProject", System.Data.DbType.Boolean, false);
                // The search text and row limit are passed through unchanged. Any matching or
                // limiting, including what happens for an empty string or a zero limit, is done by
                // the procedure.
                db.AddInParameter(cmd, "@SearchString", System.Data.DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@MaxRecords", System.Data.DbType.Int32, criteria.MaxRecords);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Entries are built through the type-switching constructor with type 2, so
                        // ViewProjectUser is always true and IsDefault always false. AddBySystem,
                        // EditAccess, NewResource and EditProject stay false here, unlike the type
                        // 2 rows in the other fetch, even though both call the same procedure.
                        this.Add(new NameValuePair(dr.GetGuid("ResourceId"), new ResourceResult(dr.GetGuid("ResourceId"), dr.GetString("Name"), dr.GetString("AlternateName"), dr.GetString("RFullName"), 2, true, false)));                        
                    }
                }
            } //end db using

            // The list is locked again only after loading, matching the other fetch. The list must
            // be unlocked before any Add call is made.
            this.IsReadOnly = true;
            // Finally, since we are done bulk adding objects to this collection via
            // the underlying collection, enable list change events and notify any subscribers
            // that the list has changed so data binding will occur
            this.RaiseListChangedEvents = true;
        }

        #region Criteria

        /// <summary>
        /// Project Preferred Resources Criteria
        /// </summary>
        /// <seealso cref="Albezo.CommonServices.BO.CPCriteriaBase{T}" />
        [Serializable()]
        protected internal class CriteriaPreferredResource : CPCriteriaBase<CriteriaPreferredResource>
        {

            /// <summary>
            /// Property metadata for <see cref="P:ResourceId" />.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>((CriteriaPreferredResource c) => c.ResourceId);
            /// <summary>
            /// Gets or sets resource Id
            /// </summary>
            internal System.Guid ResourceId
            {
                get { return (ReadProperty<System.Guid>(ResourceIdProperty)); }
                set { LoadProperty<System.Guid>(ResourceIdProperty, value); }
            }

            /// <summary>
            /// Property metadata for <see cref="P:EntityId" />.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> EntityIdProperty = RegisterProperty<System.Guid>((CriteriaPreferredResource c) => c.EntityId);
            /// <summary>
            /// Gets or sets entity Id
            /// </summary>
            internal System.Guid EntityId
            {
                get { return (ReadProperty<System.Guid>(EntityIdProperty)); }
                set { LoadProperty<System.Guid>(EntityIdProperty, value); }
            }
            /// <summary>
            /// Property metadata for <see cref="P:IType" />.
            /// </summary>
            public static readonly PropertyInfo<int> ITypeProperty = RegisterProperty<int>((CriteriaPreferredResource c) => c.IType);
            /// <summary>
            /// Gets or sets i type
            /// </summary>
            internal int IType
            {
                get { return (ReadProperty<int>(ITypeProperty)); }
                set { LoadProperty<int>(ITypeProperty, value); }
            }

            /// <summary>
            /// Property metadata for <see cref="P:IsNew" />.
            /// </summary>
            public static readonly PropertyInfo<bool> IsNewProperty = RegisterProperty<bool>((CriteriaPreferredResource c) => c.IsNew);
            /// <summary>
            /// Gets or sets a value indicating whether this instance is new
            /// </summary>
            internal bool IsNew
            {
                get { return (ReadProperty<bool>(IsNewProperty)); }
                set { LoadProperty<bool>(IsNewProperty, value); }
            }

            /// <summary>
            /// Property metadata for <see cref="P:Separator" />.
            /// </summary>
            public static readonly PropertyInfo<System.String> SeparatorProperty = RegisterProperty<System.String>((CriteriaPreferredResource c) => c.Separator);
            /// <summary>
            /// Gets or sets separator
            /// </summary>
            internal System.String Separator
            {
                get { return (ReadProperty<System.String>(SeparatorProperty)); }
                set { LoadProperty<System.String>(SeparatorProperty, value); }
            }

            /// <summary>
            /// Property metadata for <see cref="P:SubProject" />.
            /// </summary>
            public static readonly PropertyInfo<bool> SubProjectProperty = RegisterProperty<bool>((CriteriaPreferredResource c) => c.SubProject);
            /// <summary>
            /// Gets or sets a value indicating whether [sub project]
            /// </summary>
            internal bool SubProject
            {
                get { return (ReadProperty<bool>(SubProjectProperty)); }
                set { LoadProperty<bool>(SubProjectProperty, value); }
            }

            /// <summary>
            /// Property metadata for <see cref="P:TaskId" />.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> TaskIdProperty = RegisterProperty<System.Guid>((CriteriaPreferredResource c) => c.TaskId);
            /// <summary>
            /// Gets or sets task Id
            /// </summary>
            internal System.Guid TaskId
            {
                get { return (ReadProperty<System.Guid>(TaskIdProperty)); }
                set { LoadProperty<System.Guid>(TaskIdProperty, value); }
            }
            #region Constructor

            /// <summary>
            /// Initializes a new instance of the <see cref="CriteriaPreferredResource"/> class.
            /// </summary>
            internal CriteriaPreferredResource() { }

            /// <summary>
            /// Initializes a new instance of the <see cref="CriteriaPreferredResource"/> class.
            /// </summary>
            /// <param name="resourceId">The resource identifier.</param>
            /// <param name="entityId">The entity identifier.</param>
            /// <param name="iType">Type of the i.</param>
            /// <param name="bNew">if set to <c>true</c> [b new].</param>
            /// <param name="separator">The separator.</param>
            /// <param name="subProject">if set to <c>true</c> [sub project].</param>
            internal CriteriaPreferredResource(System.Guid resourceId, System.Guid entityId, int iType, bool bNew, System.String separator, bool subProject, System.Guid TaskId)
            {
                ResourceId = resourceId;
                EntityId = entityId;
                IType = iType;
                IsNew = bNew;
                Separator = separator;
                SubProject = subProject;
                // The parameter named TaskId hides the property, so "this." is needed. Without it
                // the parameter would be assigned to itself and the criteria would carry an empty
                // task id.
                this.TaskId = TaskId;
            }
            #endregion

        }

        /// <summary>
        /// Used for searching project manager(s) based on the search string input.
        /// </summary>
        /// <seealso cref="Albezo.CommonServices.BO.CPCriteriaBase{T}" />
        [Serializable()]
        protected internal class CriteriaGetProjectManagersByInputLetter : CPCriteriaBase<CriteriaGetProjectManagersByInputLetter>
        {

            /// <summary>
            /// Property metadata for <see cref="P:ResourceId" />.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>((CriteriaGetProjectManagersByInputLetter c) => c.ResourceId);
            /// <summary>
            /// Gets or sets resource Id
            /// </summary>
            internal System.Guid ResourceId
            {
                get { return (ReadProperty<System.Guid>(ResourceIdProperty)); }
                set { LoadProperty<System.Guid>(ResourceIdProperty, value); }
            }

            /// <summary>
            /// Property metadata for <see cref="P:ProjectId" />.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>((CriteriaGetProjectManagersByInputLetter c) => c.ProjectId);
            /// <summary>
            /// Gets or sets project Id
            /// </summary>
            internal System.Guid ProjectId
            {
                get { return (ReadProperty<System.Guid>(ProjectIdProperty)); }
                set { LoadProperty<System.Guid>(ProjectIdProperty, value); }
            }

            /// <summary>
            /// Property metadata for <see cref="P:Separator" />.
            /// </summary>
            public static readonly PropertyInfo<System.String> SeparatorProperty = RegisterProperty<System.String>((CriteriaGetProjectManagersByInputLetter c) => c.Separator);
            /// <summary>
            /// Gets or sets separator
            /// </summary>
            internal System.String Separator
            {
                get { return (ReadProperty<System.String>(SeparatorProperty)); }
                set { LoadProperty<System.String>(SeparatorProperty, value); }
            }

            /// <summary>
            /// Property metadata for <see cref="P:SearchString" />.
            /// </summary>
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>((CriteriaGetProjectManagersByInputLetter c) => c.SearchString);
            /// <summary>
            /// Gets or sets search string
            /// </summary>
            internal string SearchString
            {
                get { return (ReadProperty<string>(SearchStringProperty)); }
                set { LoadProperty<string>(SearchStringProperty, value); }
            }

            /// <summary>
            /// Property metadata for <see cref="P:MaxRecords" />.
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>((CriteriaGetProjectManagersByInputLetter c) => c.MaxRecords);
            /// <summary>
            /// Gets or sets a value indicating the maximum number of records to return.
            /// </summary>
            internal int MaxRecords
            {
                get { return (ReadProperty<int>(MaxRecordsProperty)); }
                set { LoadProperty<int>(MaxRecordsProperty, value); }
            }

            #region Constructor

            /// <summary>
            /// Initializes a new instance of the <see cref="CriteriaGetProjectManagersByInputLetter"/> class.
            /// </summary>
            internal CriteriaGetProjectManagersByInputLetter() { }


            /// <summary>
            /// Initializes a new instance of the <see cref="CriteriaGetProjectManagersByInputLetter"/> class.
            /// </summary>
            /// <param name="resourceId">The resource identifier.</param>
            /// <param name="projectId">The project identifier.</param>
            /// <param name="separator">The separator.</param>
            /// <param name="searchString">The search string.</param>
            /// <param name="maxRecords">The maximum records.</param>
            internal CriteriaGetProjectManagersByInputLetter(System.Guid resourceId, System.Guid projectId, System.String separator, string searchString, int maxRecords)
            {
                ResourceId = resourceId;
                ProjectId = projectId;
                Separator = separator;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
            #endregion

        }
        #endregion

        /// <summary>
        /// A result that is stored in a name value pair.
        /// </summary>
        [Serializable()]
        public class ResourceResult
        {
            /// <summary>
            /// Gets or sets the resource unique identifier.
            /// </summary>
            /// <value>The resource unique identifier.</value>
            public System.Guid ResourceId { get; set; }
            /// <summary>
            /// Gets or sets the name.
            /// </summary>
            /// <value>The name.</value>
            public System.String Name { get; set; }
            /// <summary>
            /// Gets or sets the alt name.
            /// </summary>
            /// <value>The alt name.</value>
            public System.String AltName { get; set; }
            /// <summary>
            /// Gets or sets the full name.
            /// </summary>
            /// <value>The full name.</value>
            public System.String FullName { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether [expense resource].
            /// </summary>
            /// <value><c>true</c> if [expense resource]; otherwise, <c>false</c>.</value>
            public bool ExpenseResource { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether [view project user].
            /// </summary>
            /// <value><c>true</c> if [view project user]; otherwise, <c>false</c>.</value>
            public bool ViewProjectUser { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether this instance is default.
            /// </summary>
            /// <value><c>true</c> if this instance is default; otherwise, <c>false</c>.</value>
            public bool IsDefault { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether [add by system].
            /// </summary>
            /// <value><c>true</c> if [add by system]; otherwise, <c>false</c>.</value>
            public bool AddBySystem { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether [edit access].
            /// </summary>
            /// <value><c>true</c> if [edit access]; otherwise, <c>false</c>.</value>
            public bool EditAccess { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether [new resource].
            /// </summary>
            /// <value><c>true</c> if [new resource]; otherwise, <c>false</c>.</value>
            public bool NewResource { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether [edit project].
            /// </summary>
            /// <value><c>true</c> if [edit project]; otherwise, <c>false</c>.</value>
            public bool EditProject { get; set; }
            /// <summary>
            /// Gets or sets a value indicating whether [project team].
            /// </summary>
            /// <value><c>true</c> if [project team]; otherwise, <c>false</c>.</value>
            public bool ProjectTeam { get; set; }


            /// <summary>
            /// Initializes a new instance of the <see cref="ResourceResult"/> class.
            /// </summary>
            /// <param name="resId">The resource unique identifier.</param>
            /// <param name="resName">Name of the resource.</param>
            /// <param name="resAltName">Alternate name of the resource.</param>
            /// <param name="resFullName">Full name of the resource.</param>
            /// <param name="type">The type of resource.</param>
            public ResourceResult(System.Guid resId, string resName, string resAltName, string resFullName, int type,bool flag1,bool flag2)
            {
                // The ids and names are always copied; only the two flags depend on type.
                ResourceId = resId;
                Name = resName;
                AltName = resAltName;
                FullName = resFullName;
                // The meaning of flag1 and flag2 depends on type. Type 0 stores expense and team
                // membership, while any other value stores view and default. Callers must pass the
                // flags in the order that matches the type.
                if(type == 0)
                {
                    ExpenseResource = flag1;
                    ProjectTeam = flag2;
                }
                else
                {
                    ViewProjectUser = flag1;
                    IsDefault = flag2;
                }
            }

            /// <summary>
            /// There is no type argument here. ExpenseResource and ProjectTeam are never set by
            /// this constructor and keep their default of false.
            /// </summary>
            public ResourceResult(System.Guid resId, string resName, string resAltName, string resFullName, bool viewPrjUser, bool iDefault, bool addBySystem,bool editAccess, bool newResource, bool editProject)
            {
                // All four names and six flags are stored exactly as read, with no dependence on a
                // type value.
                ResourceId = resId;
                Name = resName;
                AltName = resAltName;
                FullName = resFullName;
                ViewProjectUser = viewPrjUser;
                IsDefault = iDefault;
                AddBySystem = addBySystem;
                EditAccess = editAccess;
                NewResource = newResource;
                EditProject = editProject;
            }
        }

    }
}
