using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Represents a skill or competency qualification of a resource.
    /// </summary>
    [Serializable]
    public class QualificationEntity : CPBusinessBase<QualificationEntity>
    {
        #region Business Properties and Methods

        #region Property Declarations

        /// <summary>
        /// Contains the property info for the ResourceId property.
        /// </summary>
        /// <value>The property info for the ResourceId property.</value>
        public static readonly PropertyInfo<Guid>
            ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);

        /// <summary>
        /// Gets or sets the ResourceId value.
        /// </summary>
        /// <value>The ResourceId.</value>
        public Guid ResourceId
        {
            get { return GetProperty<Guid>(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the SkillCategoryCode property.
        /// </summary>
        /// <value>The property info for the SkillCategoryCode property.</value>
        public static readonly PropertyInfo<Guid>
            SkillCategoryCodeProperty = RegisterProperty<Guid>(p => p.SkillCategoryCode);

        /// <summary>
        /// Gets or sets the SkillCategoryCode value.
        /// </summary>
        /// <value>The SkillCategoryCode.</value>
        public Guid SkillCategoryCode
        {
            get { return GetProperty<Guid>(SkillCategoryCodeProperty); }
            set { SetProperty(SkillCategoryCodeProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the SkillCode property.
        /// </summary>
        /// <value>The property info for the SkillCode property.</value>
        public static readonly PropertyInfo<Guid>
            SkillCodeProperty = RegisterProperty<Guid>(p => p.SkillCode);

        /// <summary>
        /// Gets or sets the SkillCode value.
        /// </summary>
        /// <value>The SkillCode.</value>
        public Guid SkillCode
        {
            get { return GetProperty<Guid>(SkillCodeProperty); }
            set { SetProperty(SkillCodeProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the CompetencyCode property.
        /// </summary>
        /// <value>The property info for the CompetencyCode property.</value>
        public static readonly PropertyInfo<Guid?> CompetencyCodeProperty = RegisterProperty<Guid?>(p => p.CompetencyCode);

        /// <summary>
        /// Gets or sets the CompetencyCode value.
        /// </summary>
        /// <value>The CompetencyCode.</value>
        public Guid? CompetencyCode
        {
            get { return GetProperty<Guid?>(CompetencyCodeProperty); }
            set { SetProperty(CompetencyCodeProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the YearsExperience property.
        /// </summary>
        /// <value>The YearsExperience property.</value>
        public static readonly PropertyInfo<string>
            YearsExperienceProperty = RegisterProperty<string>(p => p.YearsExperience);

        /// <summary>
        /// Gets or sets the YearsExperience value.
        /// </summary>
        /// <value>The YearsExperience.</value>
        public string YearsExperience
        {
            get { return GetProperty<string>(YearsExperienceProperty); }
            set { SetProperty(YearsExperienceProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the LastUsed property.
        /// </summary>
        /// <value>The property info for the LastUsed property.</value>
        public static readonly PropertyInfo<SmartDate> LastUsedProperty = RegisterProperty<SmartDate>(p => p.LastUsed);

        /// <summary>
        /// Gets or sets the LastUsed value.
        /// </summary>
        /// <value>The LastUsed.</value>
        public SmartDate LastUsed
        {
            get { return GetProperty<SmartDate>(LastUsedProperty); }
            set { SetProperty(LastUsedProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the SkillCategoryName property.
        /// </summary>
        /// <value>The property info for the SkillCategoryName property.</value>
        public static readonly PropertyInfo<string> SkillCategoryNameProperty = RegisterProperty<string>(p => p.SkillCategoryName);

        /// <summary>
        /// Gets or sets the SkillCategoryName value.
        /// </summary>
        /// <value>The SkillCategoryName.</value>
        public string SkillCategoryName
        {
            get { return GetProperty<string>(SkillCategoryNameProperty); }
            set { SetProperty(SkillCategoryNameProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the SkillName property.
        /// </summary>
        /// <value>The SkillName property.</value>
        public static readonly PropertyInfo<string>
            SkillNameProperty = RegisterProperty<string>(p => p.SkillName);

        /// <summary>
        /// Gets or sets the SkillName value.
        /// </summary>
        /// <value>The SkillName.</value>
        public string SkillName
        {
            get { return GetProperty<string>(SkillNameProperty); }
            set { SetProperty(SkillNameProperty, value); }
        }

        /// <summary>
        /// Contains the property info for the CompetencyName property.
        /// </summary>
        /// <value>The property info for the CompetencyName property.</value>
        public static readonly PropertyInfo<string> CompetencyNameProperty = RegisterProperty<string>(p => p.CompetencyName);

        /// <summary>
        /// Gets or sets the CompetencyName value.
        /// </summary>
        /// <value>The CompetencyName.</value>
        public string CompetencyName
        {
            get { return GetProperty<string>(CompetencyNameProperty); }
            set { SetProperty(CompetencyNameProperty, value); }
        }

        #endregion

        #endregion // Business Methods

#if !SILVERLIGHT
        #region Data Access
        #region Factory Methods

        /// <summary>
        /// Initializes a new instance of the <see cref="QualificationEntity"/> class.
        /// </summary>
        /// <remarks> Do not use to create a Child object.</remarks>
        public QualificationEntity()
            : base()
        {
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Loads an instance of the QualificationEntity class.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <returns>QualificationEntity with loaded object.</returns>
        internal static QualificationEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<QualificationEntity>(reader);
        }

        /// <summary>
        /// Initializes the lists.
        /// </summary>
        protected void InitializeLists()
        {
        }
        #endregion

        #region Data Access - Fetch

        /// <summary>
        /// Fetches the business data for create.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        [RunLocal]
        protected void Child_Create(SingleCriteria<QualificationEntity, ResourceEntity> criteria)
        {
            // Identify the object with a value
            InitializeIdentityFields();

            // Define what lists should be init'ed with null values.
            InitializeLists();

            // Initialize parent column values.
            LoadProperty(ResourceIdProperty, criteria.Value.ResourceId);

            // Check all object level validation rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetches the business data.
        /// Called from QualificationEntityList.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <remarks>This is called when fetching the QualificationEntityList.</remarks>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Identify the object with a value
            InitializeIdentityFields();

            // Define what lists should be init'ed with null values.
            InitializeLists();

            // Fetch the business data.
            Fetch(reader);

            // Check all object level validation rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetches the specified reader.
        /// </summary>
        /// <param name="reader">The reader.</param>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(ResourceIdProperty, reader.GetGuid("ResourceId"));
            LoadProperty(SkillCategoryCodeProperty, reader.GetGuid("SkillCategoryCode"));
            LoadProperty(SkillCodeProperty, reader.GetGuid("SkillCode"));
            LoadProperty(CompetencyCodeProperty, reader.GetNullableGuid("CompetencyCode"));
            LoadProperty(YearsExperienceProperty, reader.GetString("YearsExperience"));
            LoadProperty<SmartDate>(LastUsedProperty, reader.GetSmartDate("LastUsed"));
            LoadProperty(SkillCategoryNameProperty, reader.GetString("SkillCategoryName"));
            LoadProperty(SkillNameProperty, reader.GetString("SkillName"));
            LoadProperty(CompetencyNameProperty, reader.GetString("CompetencyName"));
        }
        #endregion

        #region Data Access - Insert

        /// <summary>
        /// Called when this qualification is being inserted.
        /// </summary>
        /// <param name="tx">The tx.</param>
        /// <remarks>This is called from the QualificationEntityList.</remarks>
        protected void Child_Insert(DbTransaction tx)
        {
            var sql = CPUtilities.CreateDatabase();
            var cmdText = new StringBuilder();

            DbCommand cmd = null;

            if (CompetencyCode == null) //Using skill level feature
            {
                cmdText.Append("INSERT INTO ResourceSkill (ResourceId, SkillCategoryCode, SkillCode) ");
                cmdText.Append("VALUES (@ResourceId, @SkillCategoryCode, @SkillCode)");
            }
            else //Using competency level feature
            {
                cmdText.Append("IF NOT EXISTS(SELECT SkillCode FROM ResourceSkill with(nolock) ");
                cmdText.Append("    WHERE ResourceId = @ResourceId and SkillCategoryCode = @SkillCategoryCode and SkillCode = @SkillCode) ");
                cmdText.Append("    INSERT INTO ResourceSkill (ResourceId, SkillCategoryCode, SkillCode) ");
                cmdText.Append("    VALUES (@ResourceId, @SkillCategoryCode, @SkillCode)");
            }

            cmd = CPUtilities.GetSqlStringCommand(sql, cmdText.ToString());
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;
            sql.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
            sql.AddInParameter(cmd, "@SkillCategoryCode", DbType.Guid, ReadProperty(SkillCategoryCodeProperty));
            sql.AddInParameter(cmd, "@SkillCode", DbType.Guid, ReadProperty(SkillCodeProperty));
            cmd.ExecuteNonQuery();
            cmd.Dispose();

            cmdText.Length = 0;

            if (CompetencyCode != null) //Using competency level feature
            {
                cmdText.Append("IF EXISTS(SELECT ResourceId FROM ResourceCompetency with(nolock) ");
                cmdText.Append("           WHERE ResourceId = @ResourceId  AND SkillCategoryCode = @SkillCategoryCode ");
                cmdText.Append("           AND SkillCode = @SkillCode AND CompetencyCode = @CompetencyCode) ");
                cmdText.Append("    UPDATE ResourceCompetency ");
                cmdText.Append("    SET YearsExperience = @YearsExperience, LastUsed = @LastUsed ");
                cmdText.Append("    WHERE ResourceId = @ResourceId AND SkillCategoryCode =@SkillCategoryCode ");
                cmdText.Append("    AND SkillCode = @SkillCode AND CompetencyCode = @CompetencyCode ");
                cmdText.Append("ELSE ");
                cmdText.Append("    INSERT INTO  [ResourceCompetency] (");
                cmdText.Append("             ResourceId ");
                cmdText.Append("            ,SkillCategoryCode ");
                cmdText.Append("            ,SkillCode ");
                cmdText.Append("            ,CompetencyCode ");
                cmdText.Append("            ,YearsExperience ");
                cmdText.Append("            ,LastUsed ");
                cmdText.Append("    ) VALUES (");
                cmdText.Append("             @ResourceId ");
                cmdText.Append("            ,@SkillCategoryCode ");
                cmdText.Append("            ,@SkillCode ");
                cmdText.Append("            ,@CompetencyCode ");
                cmdText.Append("            ,@YearsExperience ");
                cmdText.Append("            ,@LastUsed ");
                cmdText.Append(")");

                cmd = CPUtilities.GetSqlStringCommand(sql, cmdText.ToString());
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                sql.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                sql.AddInParameter(cmd, "@SkillCategoryCode", DbType.Guid, ReadProperty(SkillCategoryCodeProperty));
                sql.AddInParameter(cmd, "@SkillCode", DbType.Guid, ReadProperty(SkillCodeProperty));
                sql.AddInParameter(cmd, "@CompetencyCode", DbType.Guid, ReadProperty(CompetencyCodeProperty));
                sql.AddInParameter(cmd, "@YearsExperience", DbType.String, ReadProperty(YearsExperienceProperty));
                sql.AddInParameter(cmd, "@LastUsed", DbType.DateTime, ReadProperty(LastUsedProperty).DBValue);
                cmd.ExecuteNonQuery();
                cmd.Dispose();
            }

            FieldManager.UpdateChildren(tx);
        }

        #endregion

        #region Data Access - Update

        /// <summary>
        /// Executes Update.
        /// </summary>
        /// <param name="tx">The tx.</param>
        protected void Child_Update(DbTransaction tx)
        {
            var sql = CPUtilities.CreateDatabase();
            var cmdText = new StringBuilder();

            cmdText.Append("UPDATE  [ResourceCompetency] ");
            cmdText.Append("SET     YearsExperience = @YearsExperience ");
            cmdText.Append("       ,LastUsed = @LastUsed ");
            cmdText.Append("WHERE   ResourceId = @ResourceId ");
            cmdText.Append("AND     SkillCategoryCode = @SkillCategoryCode ");
            cmdText.Append("AND     SkillCode = @SkillCode ");
            cmdText.Append("AND     CompetencyCode = @CompetencyCode ");

            using (var cmd = CPUtilities.GetSqlStringCommand(sql, cmdText.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                sql.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                sql.AddInParameter(cmd, "@SkillCategoryCode", DbType.Guid, ReadProperty(SkillCategoryCodeProperty));
                sql.AddInParameter(cmd, "@SkillCode", DbType.Guid, ReadProperty(SkillCodeProperty));
                sql.AddInParameter(cmd, "@CompetencyCode", DbType.Guid, ReadProperty(CompetencyCodeProperty));
                sql.AddInParameter(cmd, "@YearsExperience", DbType.String, ReadProperty(YearsExperienceProperty));
                sql.AddInParameter(cmd, "@LastUsed", DbType.DateTime, ReadProperty(LastUsedProperty).DBValue);
                cmd.ExecuteNonQuery();
            }

            FieldManager.UpdateChildren(tx);
        }
        #endregion

        #region Data Access - Delete

        /// <summary>
        /// Deletes the specifice instance with data.
        /// </summary>
        /// <param name="tx">The tx.</param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            var sql = CPUtilities.CreateDatabase();
            var cmdText = new StringBuilder();
            DbCommand cmd = null;

            if (CompetencyCode != null) //Using competency level feature, delete ResourceCompetency if applicable
            {
                cmdText.Append("DELETE  [ResourceCompetency] ");
                cmdText.Append("WHERE ResourceId = @ResourceId AND SkillCategoryCode = @SkillCategoryCode ");
                cmdText.Append("AND SkillCode = @SkillCode AND CompetencyCode = @CompetencyCode ");

                cmd = CPUtilities.GetSqlStringCommand(sql, cmdText.ToString());
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                sql.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                sql.AddInParameter(cmd, "@SkillCategoryCode", DbType.Guid, ReadProperty(SkillCategoryCodeProperty));
                sql.AddInParameter(cmd, "@SkillCode", DbType.Guid, ReadProperty(SkillCodeProperty));
                sql.AddInParameter(cmd, "@CompetencyCode", DbType.Guid, ReadProperty(CompetencyCodeProperty));
                cmd.ExecuteNonQuery();
                cmd.Dispose();
            }

            cmdText.Length = 0;

            if (CompetencyCode != null) //Using competency level feature, delete ResourceSkill if applicable
            {
                    cmdText.Append("IF NOT EXISTS(SELECT CompetencyCode FROM ResourceCompetency with(nolock) ");
                    cmdText.Append("            WHERE ResourceId = @ResourceId and SkillCategoryCode = @SkillCategoryCode and SkillCode = @SkillCode) ");
                    cmdText.Append("    DELETE ResourceSkill ");
                    cmdText.Append("    WHERE ResourceId = @ResourceId AND SkillCategoryCode = @SkillCategoryCode AND SkillCode = @SkillCode ");
            }
            else
            {
                    cmdText.Append("DELETE ResourceSkill ");
                    cmdText.Append("WHERE ResourceId = @ResourceId AND SkillCategoryCode = @SkillCategoryCode AND SkillCode = @SkillCode ");
            }
                
            cmd = CPUtilities.GetSqlStringCommand(sql, cmdText.ToString());
            cmd.Connection = tx.Connection;
            cmd.Transaction = tx;
            sql.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
            sql.AddInParameter(cmd, "@SkillCategoryCode", DbType.Guid, ReadProperty(SkillCategoryCodeProperty));
            sql.AddInParameter(cmd, "@SkillCode", DbType.Guid, ReadProperty(SkillCodeProperty));
            cmd.ExecuteNonQuery();
            cmd.Dispose();
        }
        #endregion
        #endregion

#endif //!SILVERLIGHT
    }
}
