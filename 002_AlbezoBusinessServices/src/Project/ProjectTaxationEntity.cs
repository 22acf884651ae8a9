/*
 * Holds a project's taxation work defaults as a child business object: a default work location
 * group and location, a default work code category and code, and several "all" flags. The parent
 * loads it from a reader row through GetItem and Child_Fetch, or creates it from a ProjectEntity
 * through Child_Create. Insert and update both go through the SaveTaxation stored procedure,
 * inside the transaction the parent passes in. Delete removes the project's ProjectWorkDefaults
 * rows. The four Get...InfoList methods fetch lookup lists scoped to the parent project's
 * engagement and project ids, so they need the object to be attached to a ProjectEntity parent.
 */
using System;
using System.Linq;
using System.Web;
using System.Data.Common;
using System.Data.SqlTypes;
using System.Data;
using System.Text;
using System.Transactions;
using System.Xml;

using Csla;
using Csla.Core;
using Csla.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;

using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.MetaDataV2;

using System.Reflection;
using System.Linq.Expressions;

namespace Albezo.BusinessServices.Project
{
  #region Child class:  ProjectTaxationEntity (Inherits CPBusinessBase<>)
  /// <summary>
  /// Technical Name: ProjectTaxation
  /// Display Name: Project Taxation
  /// Module/SubModule: Professional Services Management/Project
  /// </summary>
  [Serializable]
  public class ProjectTaxationEntity : CPBusinessBase<ProjectTaxationEntity>, IMetadata
  {
    /// <summary>
    /// Each Get...InfoList call below overwrites its field with a newly fetched list and returns
    /// it; the field is not checked before fetching, so every call goes back to the data portal.
    /// </summary>
    private WorkLocationLevIInfoList m_workLocationLevIInfoList;
    private WorkLocationLevIIInfoList m_workLocationLevIIInfoList;
    private WorkCodeLevIInfoList m_workCodeLevIInfoList;
    private WorkCodeLevIIInfoList m_workCodeLevIIInfoList;

    /// <summary>
    /// Parent must be a ProjectEntity: a parent of another type throws InvalidCastException at the
    /// cast, and a null Parent fails on the first member access. The ids come from the parent, not
    /// from this object's EngagementId, which is only loaded by Child_Create.
    /// </summary>
    public WorkLocationLevIInfoList GetWorkLocationLevIInfoList()
    {
      ProjectEntity tmpParentProject = (ProjectEntity)Parent;
      m_workLocationLevIInfoList = DataPortal.FetchChild<WorkLocationLevIInfoList>(new WorkLocationLevIInfoList.CriteriaGetLevel(tmpParentProject.EngagementId.Id, tmpParentProject.ProjectId));
      return m_workLocationLevIInfoList;
    }
    /// <summary>
    /// Second-level locations are narrowed by a group id, usually one taken from the first-level
    /// list, along with the parent's engagement and project ids.
    /// </summary>
    public WorkLocationLevIIInfoList GetWorkLocationLevIIInfoList(System.Guid workLocationGroupId)
    {
      ProjectEntity tmpParentProject = (ProjectEntity)Parent;
      m_workLocationLevIIInfoList = DataPortal.FetchChild<WorkLocationLevIIInfoList>(new WorkLocationLevIIInfoList.CriteriaGetLevel(tmpParentProject.EngagementId.Id, tmpParentProject.ProjectId, workLocationGroupId));
      return m_workLocationLevIIInfoList;
    }
    public WorkCodeLevIInfoList GetWorkCodeLevIInfoList()
    {
      ProjectEntity tmpParentProject = (ProjectEntity)Parent;
      m_workCodeLevIInfoList = DataPortal.FetchChild<WorkCodeLevIInfoList>(new WorkCodeLevIInfoList.CriteriaGetLevel(tmpParentProject.EngagementId.Id, tmpParentProject.ProjectId));
      return m_workCodeLevIInfoList;
    }
    /// <summary>
    /// Same pattern as the location lists: parent engagement and project ids, plus the chosen work
    /// code group id.
    /// </summary>
    public WorkCodeLevIIInfoList GetWorkCodeLevIIInfoList(System.Guid WorkCodeGroupId)
    {
      ProjectEntity tmpParentProject = (ProjectEntity)Parent;
      m_workCodeLevIIInfoList = DataPortal.FetchChild<WorkCodeLevIIInfoList>(new WorkCodeLevIIInfoList.CriteriaGetLevel(tmpParentProject.EngagementId.Id, tmpParentProject.ProjectId, WorkCodeGroupId));
      return m_workCodeLevIIInfoList;
    }

    /// <summary>
    /// Read-only and loaded only in Child_Create, so an object loaded by Fetch keeps the default
    /// Guid. SaveTaxation sends it only when IsNew.
    /// </summary>
    public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
    public System.Guid EngagementId
    {
      get { return GetProperty(EngagementIdProperty); }
    }

    public static readonly PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>(p => p.ProjectID);
    public System.Guid ProjectID
    {
      get { return GetProperty(ProjectIdProperty); }
      set { SetProperty(ProjectIdProperty, value); }
    }

    public static readonly PropertyInfo<short> AllLocationsProperty = RegisterProperty<short>(p => p.AllLocations);
    public short AllLocations
    {
      get { return GetProperty(AllLocationsProperty); }
      set { SetProperty(AllLocationsProperty, value); }
    }

    public static readonly PropertyInfo<short> AllCodeProperty = RegisterProperty<short>(p => p.AllCode);
    public short AllCode
    {
      get { return GetProperty(AllCodeProperty); }
      set { SetProperty(AllCodeProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Guid>> DefaultLocationGroupProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DefaultLocationGroup);
    public IdentityField<System.Guid> DefaultLocationGroup
    {
      get { return GetProperty(DefaultLocationGroupProperty); }
      set { SetProperty(DefaultLocationGroupProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Guid>> DefaultLocationProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DefaultLocation);
    public IdentityField<System.Guid> DefaultLocation
    {
      get { return GetProperty(DefaultLocationProperty); }
      set { SetProperty(DefaultLocationProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Guid>> DefaultCodeCategoryProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DefaultCodeCategory);
    public IdentityField<System.Guid> DefaultCodeCategory
    {
      get { return GetProperty(DefaultCodeCategoryProperty); }
      set { SetProperty(DefaultCodeCategoryProperty, value); }
    }

    public static readonly PropertyInfo<IdentityField<System.Guid>> DefaultCodeProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.DefaultCode);
    public IdentityField<System.Guid> DefaultCode
    {
      get { return GetProperty(DefaultCodeProperty); }
      set { SetProperty(DefaultCodeProperty, value); }
    }

    public static readonly PropertyInfo<bool> AllExpLocOverProperty = RegisterProperty<bool>(p => p.AllExpLocOver);
    public bool AllExpLocOver
    {
      get { return GetProperty(AllExpLocOverProperty); }
      set { SetProperty(AllExpLocOverProperty, value); }
    }

    public static readonly PropertyInfo<bool> AllNonProjLocProperty = RegisterProperty<bool>(p => p.AllNonProjLoc);
    public bool AllNonProjLoc
    {
      get { return GetProperty(AllNonProjLocProperty); }
      set { SetProperty(AllNonProjLocProperty, value); }
    }

    public static readonly PropertyInfo<string> XmlProperty = RegisterProperty<string>(p => p.Xml);
    public string Xml
    {
      get { return GetProperty(XmlProperty); }
      set { SetProperty(XmlProperty, value); }
    }

    public static readonly PropertyInfo<bool> LocationChangedProperty = RegisterProperty<bool>(p => p.LocationChanged);
    public bool LocationChanged
    {
      get { return GetProperty(LocationChangedProperty); }
      set { SetProperty(LocationChangedProperty, value); }
    }

    public static readonly PropertyInfo<bool> CodeChangedProperty = RegisterProperty<bool>(p => p.CodeChanged);
    public bool CodeChanged
    {
      get { return GetProperty(CodeChangedProperty); }
      set { SetProperty(CodeChangedProperty, value); }
    }

    /// <summary>
    /// Registered privately but exposed through a public property. Fetch loads it from the
    /// IsUsedLocation column through GetValue and Convert.ToInt16.
    /// </summary>
    private static readonly PropertyInfo<short> _IsUsedLocation = RegisterProperty<short>(p => p.IsUsedLocation);
    public short IsUsedLocation
    {
      get { return GetProperty(_IsUsedLocation); }
      set { SetProperty(_IsUsedLocation, value); }
    }

    private static readonly PropertyInfo<short> _IsUsedCode = RegisterProperty<short>(p => p.IsUsedCode);
    public short IsUsedCode
    {
      get { return GetProperty(_IsUsedCode); }
      set { SetProperty(_IsUsedCode, value); }
    }

    /// <summary>
    /// Each read creates a new MetadataCache and looks up entries under the key
    /// "ProjectTaxationEntity".
    /// </summary>
    public MetaDataEntityList MetaData
    {
      get
      {
        var cache = new MetadataCache();
        return cache.Get("ProjectTaxationEntity");
      }
    }

    #region Business Rules & Metadata Rules
    protected override void AddBusinessRules()
    {
      base.AddBusinessRules();

      // Both codes and the entity name go to the loader command. Only the metadata part of its
      // result changes the rules, through AddRules.
      var codes = new MobileList<string> { "99999", "99998" };
      var cmd = BusinessRulesLoaderCommand.Execute(codes, "ProjectTaxationEntity");
      AddRules(cmd.PageContent, cmd.MetaData);

    }

    private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
    {
      // With null metadata no metadata rules are added, and only the rules from
      // base.AddBusinessRules apply.
      if (metaData != null)
      {
        metaData.AddMetaDataRules(BusinessRules, FieldManager);
      }
    }

    #endregion Business Rules & Metadata Rules

    #region Constructor and De-Serialization Constructor
    /// <summary>
    /// MarkAsChild means the object is saved through its parent's Child_ calls rather than
    /// directly. It also turns off IEditableObject handling for this object.
    /// </summary>
    public ProjectTaxationEntity()
    { MarkAsChild(); DisableIEditableObject = true; }

    #endregion Constructor and De-Serialization Constructor

    #region Protected Methods

    /// <summary>
    /// Delegates to the base class identity-field setup. Child_Create calls it before loading any
    /// ids.
    /// </summary>
    protected void InitializeReferenceTypeProperties()
    {
      InitializeIdentityFields();
    }
    #endregion Protected Methods

    #region Public static methods (Factory methods)

    /// <summary>
    /// The reader must already be on the row to read. DataPortal.FetchChild builds the object and
    /// passes the reader to Child_Fetch.
    /// </summary>
    internal static ProjectTaxationEntity GetItem(CPSafeDataReader reader)
    {
      return DataPortal.FetchChild<ProjectTaxationEntity>(reader);
    }


    #endregion Public static methods (Factory methods)

    #region Protected methods (Save, Fetch, Create, Delete operations)

    // Child_Create can only occur when this object's parent is created.
    // Therefore this method does not need Security or Transactional Behaviors

    // Fetch Business

    /// <summary>
    /// Loads a CPSafeDataReader into the business object.
    /// </summary>
    /// <param name="reader">An "open" and ready to be used data reader.  This method does NOT open or close the reader.</param>
    protected void Child_Fetch(CPSafeDataReader reader)
    {
      Fetch(reader);
    }

    /// <summary>
    /// Maps one reader row onto the properties with LoadProperty. EngagementId, Xml,
    /// LocationChanged and CodeChanged are not read here.
    /// </summary>
    private void Fetch(CPSafeDataReader reader)
    {
      LoadProperty(ProjectIdProperty, reader.GetGuid("ProjectID"));
      // Example: an AllLocations column value of true loads as 1 and false loads as 0.
      LoadProperty(AllLocationsProperty, Convert.ToInt16(reader.GetBoolean("AllLocations")));
      LoadProperty(AllCodeProperty, Convert.ToInt16(reader.GetBoolean("AllWorkCodes")));
      // Each default is read as an IdentityField from an id column plus a second named column.
      // SaveTaxation later sends only the Id part.
      LoadProperty(DefaultLocationGroupProperty, reader.GetIdentityField("WorkLocationGroupID", "WorkLocGroups"));
      LoadProperty(DefaultLocationProperty, reader.GetIdentityField("WorkLocationID", "WorkLoc"));
      LoadProperty(DefaultCodeCategoryProperty, reader.GetIdentityField("WorkCodeCategoryID", "WorkCodeCat"));
      LoadProperty(DefaultCodeProperty, reader.GetIdentityField("WorkCodeID", "WorkCode"));
      LoadProperty(AllExpLocOverProperty, reader.GetBoolean("AllExOver"));
      LoadProperty(AllNonProjLocProperty, reader.GetBoolean("AllNonProjLoc"));
      LoadProperty(_IsUsedLocation, Convert.ToInt16(reader.GetValue("IsUsedLocation")));
      LoadProperty(_IsUsedCode, Convert.ToInt16(reader.GetValue("IsUsedCode")));
    }

    /// <summary>
    /// Initializes a new object from its parent project.
    /// </summary>
    protected void Child_Create(SingleCriteria<ProjectTaxationEntity, ProjectEntity> criteria)
    {
      // Identity fields are set up first, then both ids are copied from the ProjectEntity held in
      // criteria.Value, so the criteria must carry the parent project.
      InitializeReferenceTypeProperties();
      LoadProperty(EngagementIdProperty, criteria.Value.EngagementId.Id);
      LoadProperty(ProjectIdProperty, criteria.Value.ProjectId);
    }

    // Insert Business
    protected void Child_Insert(System.Data.Common.DbTransaction tx)
    {
      // Insert and update share one stored procedure, which tells them apart through the @new
      // parameter.
      SaveTaxation(tx);
    }

    // Update Business
    protected void Child_Update(System.Data.Common.DbTransaction tx)
    {
      SaveTaxation(tx);
    }
    private void SaveTaxation(System.Data.Common.DbTransaction tx)
    {
      // The write happens only when all four defaults are non-empty. If any of them equals
      // Guid.Empty, the save returns without touching the database, and a new object is then not
      // persisted at all.
      if (!DefaultCode.Equals(Guid.Empty) && !DefaultCodeCategory.Equals(Guid.Empty) &&
            !DefaultLocation.Equals(Guid.Empty) && !DefaultLocationGroup.Equals(Guid.Empty))
      {
        var db = CPUtilities.CreateDatabase();
        const string cmdText = "SaveTaxation";
        using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, cmdText))
        {
          // The command uses the parent's connection and transaction, so this write commits or
          // rolls back together with the rest of the parent's save.
          dbCommand.Connection = tx.Connection;
          dbCommand.Transaction = tx;
          // For a new object the engagement id is sent. For an existing one Guid.Empty is sent,
          // because EngagementId is not loaded on fetch.
          db.AddInParameter(dbCommand, "@Engagementid", DbType.Guid, IsNew ? ReadProperty(EngagementIdProperty) : Guid.Empty);
          db.AddInParameter(dbCommand, "@Projectid", DbType.Guid, ReadProperty(ProjectIdProperty));
          db.AddInParameter(dbCommand, "@new", DbType.Boolean, IsNew);
          db.AddInParameter(dbCommand, "@Changeloc", DbType.Boolean, ReadProperty(LocationChangedProperty));
          db.AddInParameter(dbCommand, "@ChangeWork", DbType.Boolean, ReadProperty(CodeChangedProperty));
          db.AddInParameter(dbCommand, "@AllLocs", DbType.Int16, ReadProperty(AllLocationsProperty));
          db.AddInParameter(dbCommand, "@AllWorks", DbType.Int16, ReadProperty(AllCodeProperty));
          db.AddInParameter(dbCommand, "@WorkLocGrId", DbType.Guid, ReadProperty(DefaultLocationGroupProperty).Id);
          db.AddInParameter(dbCommand, "@WorkLocId", DbType.Guid, ReadProperty(DefaultLocationProperty).Id);
          db.AddInParameter(dbCommand, "@WorkCodeCatId", DbType.Guid, ReadProperty(DefaultCodeCategoryProperty).Id);
          db.AddInParameter(dbCommand, "@WorkCodeId", DbType.Guid, ReadProperty(DefaultCodeProperty).Id);
          db.AddInParameter(dbCommand, "@AllExpLocOver", DbType.Boolean, ReadProperty(AllExpLocOverProperty));
          db.AddInParameter(dbCommand, "@AllNonProjLoc", DbType.Boolean, ReadProperty(AllNonProjLocProperty));
          // Null and the empty string are treated the same and both become DBNull.
          if (string.IsNullOrEmpty(ReadProperty(XmlProperty)))
          {
            db.AddInParameter(dbCommand, "@XMLString", DbType.String, DBNull.Value);
          }
          else
          {
            db.AddInParameter(dbCommand, "@XMLString", DbType.String, ReadProperty(XmlProperty));
          }

          // The affected row count is not checked.
          dbCommand.ExecuteNonQuery();
        }
      }
    }

    // Delete Self Business
    protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
    {
      // The database object is only used to build the command; the command runs on the parent's
      // transaction.
      var db = CPUtilities.CreateDatabase();

      var sb = new StringBuilder();
      // Removes every ProjectWorkDefaults row for the project, matched on ProjectID alone, passed
      // as a parameter.
      sb.Append("DELETE   dbo.ProjectWorkDefaults ");
      sb.Append("WHERE   ProjectID = @ProjectID ");

      using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
      {
        dbCommand.Connection = tx.Connection;
        dbCommand.Transaction = tx;
        db.AddInParameter(dbCommand, "@ProjectID", DbType.Guid, ReadProperty(ProjectIdProperty));
        dbCommand.ExecuteNonQuery();
      }
    }

    #endregion Protected methods (Save, Fetch, Create, Delete operations)
  }
  #endregion Child class:  ProjectTaxationEntity (Inherits CPBusinessBase<>)
}
