/*
 * Holds one engagement's default work location and work code settings as a child of
 * `EngagementEntity`. A fetch maps one reader row into properties and turns the `AllLocations` and
 * `AllWorkCodes` flags into level 1 or 2. Insert and update both run `SaveTaxation`, which calls
 * `SaveEngWorkLocation` on the parent's transaction, once for locations ("l") and once for codes
 * ("w"). Self-deletion removes all `engagementworkdefaults` rows for the engagement. The
 * `Get...InfoList` methods fetch lookup lists and keep the latest result in fields.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Xml;


namespace Albezo.BusinessServices.Engagement
{
    #region Child Lists

    /// <summary>
    /// This represents each entry in the array of taxation objects that are available for a 
    /// given engagement.
    /// </summary>
    [Serializable()]
    public class EngagementTaxationEntity : CPBusinessBase<EngagementTaxationEntity>
    {

        #region Private Members

        /// <summary>
        /// Each field holds the list returned by the latest call to its matching `Get` method, and
        /// every call replaces it. No other member of this class reads these fields.
        /// </summary>
        private WorkLocationLevIInfoList m_workLocationLevIInfoList;
        private WorkLocationLevIIInfoList m_workLocationLevIIInfoList;
        private WorkCodeLevIInfoList m_workCodeLevIInfoList;
        private WorkCodeLevIIInfoList m_workCodeLevIIInfoList;

        #endregion

        #region Public Methods
        /// <summary>
        /// Sets the list of work locations to be shown.
        /// </summary>
        /// <returns>The list of work locations to be shown.</returns>
        public WorkLocationLevIInfoList GetWorkLocationLevIInfoList()
        {
            // The cast requires `Parent` to be an `EngagementEntity`. The level-I location list is
            // fetched with no criteria, so its contents don't vary with the engagement.
            EngagementEntity Engagement = ((EngagementEntity)Parent);
            m_workLocationLevIInfoList = DataPortal.FetchChild<WorkLocationLevIInfoList>();
            return m_workLocationLevIInfoList;
        }

        /// <summary>
        /// Sets the list of work locations to be shown.
        /// </summary>
        /// <returns>The list of work locations to be shown.</returns>
        public WorkLocationLevIIInfoList GetWorkLocationLevIIInfoList(Guid workLocationGroupId)
        {
            EngagementEntity Engagement = ((EngagementEntity)Parent);
            // The level-II list is narrowed by the parent's engagement id plus the chosen location
            // group id.
            m_workLocationLevIIInfoList = DataPortal.FetchChild<WorkLocationLevIIInfoList>(new WorkLocationLevIIInfoList.CriteriaGetLevel(Engagement.EngagementId, workLocationGroupId));
            return m_workLocationLevIIInfoList;
        }

        /// <summary>
        /// Sets the list of work codes to be shown.
        /// </summary>
        /// <returns>The list of work codes to be shown.</returns>
        public WorkCodeLevIInfoList GetWorkCodeLevIInfoList()
        {
            EngagementEntity Engagement = ((EngagementEntity)Parent);
            // Like the location level-I list, this is fetched without criteria.
            m_workCodeLevIInfoList = DataPortal.FetchChild<WorkCodeLevIInfoList>();
            return m_workCodeLevIInfoList;
        }

        /// <summary>
        /// Sets the list of work codes to be shown.
        /// </summary>
        /// <returns>The list of work codes to be shown.</returns>
        public WorkCodeLevIIInfoList GetWorkCodeLevIIInfoList(Guid WorkCodeGroupId)
        {
            EngagementEntity Engagement = ((EngagementEntity)Parent);
            // Narrowed by the parent engagement id and the given work code group id.
            m_workCodeLevIIInfoList = DataPortal.FetchChild<WorkCodeLevIIInfoList>(new WorkCodeLevIIInfoList.CriteriaGetLevel(Engagement.EngagementId, WorkCodeGroupId));
            return m_workCodeLevIIInfoList;
        }

        #endregion

        #region Business Properties and Methods

        /// <summary>
        /// The initial level for the work location.  Level 1 represents all work locations.
        /// </summary>
        public static readonly PropertyInfo<short> AllLocsProperty = RegisterProperty<short>(p => p.AllLocs);
        public short AllLocs
        {
            get { return GetProperty(AllLocsProperty); }
            set { SetProperty(AllLocsProperty, value); }
        }

        /// <summary>
        /// The initial level for the work code.  Level 1 represents all work codes.
        /// </summary>
        public static readonly PropertyInfo<short> AllCodesProperty = RegisterProperty<short>(p => p.AllCodes);
        public short AllCodes
        {
            get { return GetProperty(AllCodesProperty); }
            set { SetProperty(AllCodesProperty, value); }
        }

        /// <summary>
        /// The default work location group.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> DefaultLocationGroupProperty = RegisterProperty<IdentityField<Guid>>(p => p.DefaultLocationGroup);
        /// <summary>
        /// The location save runs only when both this and `DefaultLocation` differ from
        /// `Guid.Empty`.
        /// </summary>
        public IdentityField<Guid> DefaultLocationGroup
        {
            get { return GetProperty(DefaultLocationGroupProperty); }
            set { SetProperty(DefaultLocationGroupProperty, value); }
        }

        /// <summary>
        /// The default work location.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> DefaultLocationProperty = RegisterProperty<IdentityField<Guid>>(p => p.DefaultLocation);
        public IdentityField<Guid> DefaultLocation
        {
            get { return GetProperty(DefaultLocationProperty); }
            set { SetProperty(DefaultLocationProperty, value); }
        }

        /// <summary>
        /// The default work code category.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> DefaultCodeCategoryProperty = RegisterProperty<IdentityField<Guid>>(p => p.DefaultCodeCategory);
        /// <summary>
        /// Together with `DefaultCode`, this gates the code save.
        /// </summary>
        public IdentityField<Guid> DefaultCodeCategory
        {
            get { return GetProperty(DefaultCodeCategoryProperty); }
            set { SetProperty(DefaultCodeCategoryProperty, value); }
        }

        /// <summary>
        /// The default work code.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> DefaultCodeProperty = RegisterProperty<IdentityField<Guid>>(p => p.DefaultCode);
        public IdentityField<Guid> DefaultCode
        {
            get { return GetProperty(DefaultCodeProperty); }
            set { SetProperty(DefaultCodeProperty, value); }
        }

        /// <summary>
        /// Indicates whether all work locations are set to be accessible through override.
        /// </summary>
        public static readonly PropertyInfo<bool> AllLocOverProperty = RegisterProperty<bool>(p => p.AllLocOver);
        public bool AllLocOver
        {
            get { return GetProperty(AllLocOverProperty); }
            set { SetProperty(AllLocOverProperty, value); }
        }

        /// <summary>
        /// Indicates whether all work codes are set to be accessible through override.
        /// </summary>
        public static readonly PropertyInfo<bool> AllCodeOverProperty = RegisterProperty<bool>(p => p.AllCodeOver);
        public bool AllCodeOver
        {
            get { return GetProperty(AllCodeOverProperty); }
            set { SetProperty(AllCodeOverProperty, value); }
        }

        /// <summary>
        /// Xml object if specific work locations exist.
        /// </summary>
        public static readonly PropertyInfo<string> LocXmlProperty = RegisterProperty<string>(p => p.LocXml);
        /// <summary>
        /// `Fetch` does not load this. A null or empty value is saved as DBNull.
        /// </summary>
        public string LocXml
        {
            get { return GetProperty(LocXmlProperty); }
            set { SetProperty(LocXmlProperty, value); }
        }

        /// <summary>
        /// Xml object if specific work codes exist.
        /// </summary>
        public static readonly PropertyInfo<string> CodeXmlProperty = RegisterProperty<string>(p => p.CodeXml);
        public string CodeXml
        {
            get { return GetProperty(CodeXmlProperty); }
            set { SetProperty(CodeXmlProperty, value); }
        }

        /// <summary>
        /// Indicates whether the work locations changed.
        /// </summary>
        public static readonly PropertyInfo<bool> LocationChangedProperty = RegisterProperty<bool>(p => p.LocationChanged);
        public bool LocationChanged
        {
            get { return GetProperty(LocationChangedProperty); }
            set { SetProperty(LocationChangedProperty, value); }
        }

        /// <summary>
        /// Indicates whether the work codes changed.
        /// </summary>
        public static readonly PropertyInfo<bool> CodeChangedProperty = RegisterProperty<bool>(p => p.CodeChanged);
        public bool CodeChanged
        {
            get { return GetProperty(CodeChangedProperty); }
            set { SetProperty(CodeChangedProperty, value); }
        }

        #endregion

        #region Status Methods

        /// <summary>
        /// Turning off `IEditableObject` stops data binding from driving CSLA's BeginEdit and
        /// CancelEdit on this child.
        /// </summary>
        public EngagementTaxationEntity()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Hook run by `Child_Create` after identity fields are initialised. It currently does
        /// nothing.
        /// </summary>
        protected void InitializeLists()
        {
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// `RunLocal` runs the create without a data portal round trip. The criteria argument is
        /// not used: only identity fields and lists are initialised.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<EngagementTaxationEntity, EngagementEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
        }

        internal static EngagementTaxationEntity GetItem(CPSafeDataReader reader)
        {
            // The data portal routes this to `Child_Fetch(CPSafeDataReader)`, which delegates to
            // `Fetch`.
            return DataPortal.FetchChild<EngagementTaxationEntity>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            Fetch(reader);
        }

        #endregion

        #region Data Access

        private void Fetch(CPSafeDataReader reader)
        {
            // Each default is built as an identity field from two named columns of the current
            // row.
            LoadProperty(DefaultLocationGroupProperty, reader.GetIdentityField("WorkLocationGroupId", "WorkLocationGroup"));
            LoadProperty(DefaultLocationProperty, reader.GetIdentityField("WorkLocationId", "WorkLocation"));
            LoadProperty(DefaultCodeCategoryProperty, reader.GetIdentityField("WorkCodeCategoryID", "WorkCodeCategory"));
            LoadProperty(DefaultCodeProperty, reader.GetIdentityField("WorkCodeID", "WorkCode"));
            LoadProperty(AllLocOverProperty, reader.GetBoolean("AllowRequestTimeLocOverride"));
            LoadProperty(AllCodeOverProperty, reader.GetBoolean("AllowRequestTimeWorkOverride"));

            // Example: `AllLocations` true gives `AllLocs` = 1, and false gives 2. The two XML
            // strings and the two changed flags are not read here, so they keep their defaults
            // until set.
            if (reader.GetBoolean("AllLocations"))
            {
                LoadProperty(AllLocsProperty, Convert.ToInt16(1));
            }
            else
            {
                LoadProperty(AllLocsProperty, Convert.ToInt16(2));
            }

            if (reader.GetBoolean("AllWorkCodes"))
            {
                LoadProperty(AllCodesProperty, Convert.ToInt16(1));
            }
            else
            {
                LoadProperty(AllCodesProperty, Convert.ToInt16(2));
            }
        }

        #region Save Taxation

        /// <summary>
        /// Insert and update both go through `SaveTaxation`, so the same stored procedure call
        /// serves a new row and an existing one.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            SaveTaxation(tx);
        }

        protected void Child_Update(DbTransaction tx)
        {
            SaveTaxation(tx);
        }

        private void SaveTaxation(DbTransaction tx)
        {
            // Example: if a location group is set but `DefaultLocation` is `Guid.Empty`, the whole
            // location save is skipped and only the code block below may run.
            if (!DefaultLocation.Equals(Guid.Empty) &&
                !DefaultLocationGroup.Equals(Guid.Empty))
            {
                // The database object only builds the command. Assigning the transaction's
                // connection and the transaction itself makes the call take part in the caller's
                // transaction, so it commits or rolls back with the parent's other work.
                SqlDatabase db = CPUtilities.CreateDatabase();

                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "SaveEngWorkLocation"))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;

                    db.AddInParameter(cmd, "@Engagementid", DbType.Guid, ((EngagementEntity)Parent).EngagementId);
                    // "l" marks this call as the location variant. The location values fill the
                    // parameters that the code variant below also uses.
                    db.AddInParameter(cmd, "@From", DbType.String, "l");
                    db.AddInParameter(cmd, "@ChangelocWk", DbType.Boolean, ReadProperty(LocationChangedProperty));
                    db.AddInParameter(cmd, "@AllLocWk", DbType.Int16, ReadProperty(AllLocsProperty));
                    db.AddInParameter(cmd, "@WkLocGrCCId", DbType.Guid, ReadProperty(DefaultLocationGroupProperty).Id);
                    db.AddInParameter(cmd, "@WkLocCodeId", DbType.Guid, ReadProperty(DefaultLocationProperty).Id);
                    db.AddInParameter(cmd, "@AllowRequestTimeLocOverride", DbType.Boolean, ReadProperty(AllLocOverProperty));                    

                    // Null or empty XML is sent as DBNull instead of an empty string.
                    if (String.IsNullOrEmpty(ReadProperty(LocXmlProperty)))
                    {
                        db.AddInParameter(cmd, "@XMLString", DbType.String, DBNull.Value);
                    }
                    else
                    {
                        db.AddInParameter(cmd, "@XMLString", DbType.String, ReadProperty(LocXmlProperty));
                    }

                    // Any database error escapes this method, which leaves the caller's
                    // transaction to handle it.
                    cmd.ExecuteNonQuery();
                }
            }

            // The same gate as for locations: both `DefaultCode` and `DefaultCodeCategory` must
            // differ from `Guid.Empty`.
            if (!DefaultCode.Equals(Guid.Empty) &&
                !DefaultCodeCategory.Equals(Guid.Empty))
            {
                SqlDatabase db = CPUtilities.CreateDatabase();

                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "SaveEngWorkLocation"))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;
                    
                    db.AddInParameter(cmd, "@Engagementid", DbType.Guid, ((EngagementEntity)Parent).EngagementId);
                    // "w" marks the work code variant. `CodeChanged`, `AllCodes`, the category id,
                    // the code id and `AllCodeOver` map in that order onto the same parameter
                    // names the location call used.
                    db.AddInParameter(cmd, "@From", DbType.String, "w");
                    db.AddInParameter(cmd, "@ChangelocWk", DbType.Boolean, ReadProperty(CodeChangedProperty));
                    db.AddInParameter(cmd, "@AllLocWk", DbType.Int16, ReadProperty(AllCodesProperty));
                    db.AddInParameter(cmd, "@WkLocGrCCId", DbType.Guid, ReadProperty(DefaultCodeCategoryProperty).Id);
                    db.AddInParameter(cmd, "@WkLocCodeId", DbType.Guid, ReadProperty(DefaultCodeProperty).Id);
                    db.AddInParameter(cmd, "@AllowRequestTimeLocOverride", DbType.Boolean, ReadProperty(AllCodeOverProperty));                                       

                    // As for locations, empty code XML becomes DBNull.
                    if (String.IsNullOrEmpty(ReadProperty(CodeXmlProperty)))
                    {
                        db.AddInParameter(cmd, "@XMLString", DbType.String, DBNull.Value);
                    }
                    else
                    {
                        db.AddInParameter(cmd, "@XMLString", DbType.String, ReadProperty(CodeXmlProperty));
                    }

                    cmd.ExecuteNonQuery();
                }
            }
        }



        #endregion

        #region On Delete

        /// <summary>
        /// Deletes every engagementworkdefaults row for the parent engagement, on the parent's
        /// connection and transaction.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            // No property values are read: the delete keys only on the parent's engagement id, so
            // it clears every default row for that engagement, and zero matching rows is not an
            // error.
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("DELETE   dbo.engagementworkdefaults ");
            sb.Append("WHERE   EngagementId = @EngagementId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;

                // The engagement id is passed as a parameter instead of being concatenated into
                // the SQL text.
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ((EngagementEntity)Parent).EngagementId);
                cmd.ExecuteNonQuery();
            }
        }

        #endregion

        #endregion
    }
    #endregion
}
