using Csla.Rules;
namespace Albezo.BusinessServices.Portfolio
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using System.Linq;
    using System.Text;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.BO.Globalization;
    using Albezo.CommonServices.BO.Rules;
    using Csla;
    using Csla.Core;

    /// <summary>
    /// This entity represents the PortfolioAccess child entity.
    /// It contains all required fields and business validation logic,
    /// and provides immediate data persistence.
    /// </summary>
    [Serializable]
    public class PortfolioAccessEntity : CPBusinessBase<PortfolioAccessEntity>
    {
        #region Property Information

        /// <summary>
        /// Defines the PortfolioAccessId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> PortfolioAccessIdProperty = RegisterProperty<Guid>(p => p.PortfolioAccessId);
        /// <summary>
        /// Gets or Sets the PortfolioAccessId of the entity.
        /// </summary>
        public Guid PortfolioAccessId
        {
            get
            {
                return this.GetProperty(PortfolioAccessIdProperty);
            }

            set
            {
                this.SetProperty(PortfolioAccessIdProperty, value);
            }
        }

        /// <summary>
        /// Defines the PortfolioId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(p => p.PortfolioId);
        /// <summary>
        /// Gets the PortfolioId of the entity.
        /// </summary>
        public Guid PortfolioId
        {
            get
            {
                return this.GetProperty(PortfolioIdProperty);
            }

            internal set
            {
                this.SetProperty(PortfolioIdProperty, value);
            }
        }

        /// <summary>
        /// Defines the UserAccessId property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> UserAccessIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.UserAccessId);
        /// <summary>
        /// Gets or Sets the UserAccessId of the entity.
        /// </summary>
        public IdentityField<Guid> UserAccessId
        {
            get
            {
                return this.GetProperty(UserAccessIdProperty);
            }

            set
            {
                this.SetProperty(UserAccessIdProperty, value);
            }
        }

        /// <summary>
        /// This Access Type :  Resource Access
        /// </summary>
        public const string ACCESS_TYPE_RESOURCE = "RES";
        /// <summary>
        /// This Access Type :  Resource Workgroup
        /// </summary>
        public const string ACCESS_TYPE_WORKGROUP = "WG";
        /// <summary>
        /// This Access Leval :  View
        /// </summary>
        public const string ACCESS_LEVEL_VIEW = "V";
        /// <summary>
        /// This Access Leval :  Edit
        /// </summary>
        public const string ACCESS_LEVEL_EDIT = "E";

        /// <summary>
        /// Defines the PortfolioAccessType property.
        /// </summary>
        public static readonly PropertyInfo<string> PortfolioAccessTypeProperty = RegisterProperty<string>(p => p.PortfolioAccessType);
        /// <summary>
        /// Gets or Sets the PortfolioAccessType of the entity.
        /// </summary>
        public string PortfolioAccessType
        {
            get
            {
                return this.GetProperty(PortfolioAccessTypeProperty);
            }

            set
            {
                this.SetProperty(PortfolioAccessTypeProperty, value);
            }
        }

        /// <summary>
        /// Defines the AccessLevel property.
        /// </summary>
        public static readonly PropertyInfo<string> AccessLevelProperty = RegisterProperty<string>(p => p.AccessLevel);
        /// <summary>
        /// Portfolio Manager Access Leval like View or Edit
        /// </summary>
        public string AccessLevel
        {
            get
            {
                return this.GetProperty(AccessLevelProperty);
            }

            set
            {
                this.SetProperty(AccessLevelProperty, value);
            }
        }

        #endregion // Property Information

        #region Business Rules

        /// <summary>
        /// Adds the business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            // Rules and their message text come from the default entity API metadata, not from
            // anything specific to this entity.
            MobileList<String> enPcCodes = new MobileList<String>();
            enPcCodes.Add(DefaultMetaDataConstants.DEFAULT_ENTITY_API_ID);
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(enPcCodes);
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // Rules are registered only when page content loads; if it comes back null the entity
            // runs with no required, length or allowed-value checks at all.
            if (pc != null)
            {
                // The three Guid-required rules share message 60055 and error code -9, so a
                // failure does not by itself say which identifier is empty.
                BusinessRules.AddRule(new GuidRequiredRule(PortfolioAccessIdProperty, PortfolioAccessIdProperty.Name, "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(PortfolioIdProperty, PortfolioIdProperty.Name, "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(UserAccessIdProperty, UserAccessIdProperty.Name, "60055", -9));
                // The limit of 3 covers the longest code, "RES"; a longer value breaks this rule
                // as well as the allowed-values rule.
                BusinessRules.AddRule(new StringMaxLengthRule(PortfolioAccessTypeProperty, PortfolioAccessTypeProperty.Name, 3));
                BusinessRules.AddRule(new StringMaxLengthRule(AccessLevelProperty, AccessLevelProperty.Name, 3));
                BusinessRules.AddRule(new PortfolioAccessTypeAllowedValuesRule(PortfolioAccessTypeProperty, PortfolioAccessTypeProperty.Name, "", -1));
                BusinessRules.AddRule(new PortfolioAccessLevelAllowedValuesRule(AccessLevelProperty, AccessLevelProperty.Name, "", -1));
            }
        }

        /// <summary>
        /// Business rule that ensures the PortfolioAccessType is valid value
        /// </summary>
        private class PortfolioAccessTypeAllowedValuesRule : CPBusinessRule
        {
            /// <summary>
            /// Constructor for PortfolioAccessTypeAllowedValuesRule rule
            /// </summary>
            /// <param name="primaryProperty">Property this business rule primarily operates on</param>
            /// <param name="fieldCaption">Description of field (used as parameter in error message)</param>
            /// <param name="fieldCaption2">Description of field (used as parameter in error message)</param>
            /// <param name="apiErrorCode">Error code</param>
            public PortfolioAccessTypeAllowedValuesRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Method containing the logic for the business rule. Always call base.Execute(context) to ensure error checking is performed first.
            /// </summary>
            /// <param name="context">Rule context containing all necessary tools to run the rule.</param>
            protected override void Execute(IRuleContext context)
            {
                PortfolioAccessEntity target = (PortfolioAccessEntity)context.Target;
                // The comparison ignores case, so "res" or "wg" pass this rule while the
                // 3-character limit is checked by a separate rule. A null type throws here rather
                // than adding an error, so the value must be set before rules run on it.
                if(!target.PortfolioAccessType.Equals(PortfolioAccessEntity.ACCESS_TYPE_RESOURCE, StringComparison.OrdinalIgnoreCase) &&
                    !target.PortfolioAccessType.Equals(PortfolioAccessEntity.ACCESS_TYPE_WORKGROUP, StringComparison.OrdinalIgnoreCase))
                {
                    // Both allowed-value rules share message 62574 and pass the property name
                    // twice as its two parameters.
                    var lookUp = PageContentNameValueList.GetStrings("62574");
                    context.AddErrorResult(PrimaryProperty, lookUp.GetPageContentValue("62574", new string[] { PortfolioAccessEntity.PortfolioAccessTypeProperty.Name, PortfolioAccessEntity.PortfolioAccessTypeProperty.Name }));
                }
            }
        }

        /// <summary>
        /// Business rule that ensures the AccessLevel is valid value
        /// </summary>
        private class PortfolioAccessLevelAllowedValuesRule : CPBusinessRule
        {
            /// <summary>
            /// Constructor for PortfolioAccessLevelAllowedValuesRule rule
            /// </summary>
            /// <param name="primaryProperty">Property this business rule primarily operates on</param>
            /// <param name="fieldCaption">Description of field (used as parameter in error message)</param>
            /// <param name="fieldCaption2">Description of field (used as parameter in error message)</param>
            /// <param name="apiErrorCode">Error code</param>
            public PortfolioAccessLevelAllowedValuesRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Method containing the logic for the business rule. Always call base.Execute(context) to ensure error checking is performed first.
            /// </summary>
            /// <param name="context">Rule context containing all necessary tools to run the rule.</param>
            protected override void Execute(IRuleContext context)
            {
                PortfolioAccessEntity target = (PortfolioAccessEntity)context.Target;
                // Case is ignored here as well, so "v" and "e" pass. A null level throws on Equals
                // instead of reporting a broken rule, which matters because a new entity checks
                // rules before the level is ever set.
                if (!target.AccessLevel.Equals(PortfolioAccessEntity.ACCESS_LEVEL_VIEW, StringComparison.OrdinalIgnoreCase) &&
                    !target.AccessLevel.Equals(PortfolioAccessEntity.ACCESS_LEVEL_EDIT, StringComparison.OrdinalIgnoreCase))
                {
                    var lookUp = PageContentNameValueList.GetStrings("62574");
                    context.AddErrorResult(PrimaryProperty, lookUp.GetPageContentValue("62574", new string[] { PortfolioAccessEntity.AccessLevelProperty.Name, PortfolioAccessEntity.AccessLevelProperty.Name }));
                }
            }
        }

        #endregion //Business Rules

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="PortfolioAccessEntity"/> class.
        /// Use factory methods and DataPortal_Create to create a new object.
        /// </summary>
        public PortfolioAccessEntity()
        {
            // IEditableObject is turned off so that data-binding edit sessions do not begin or
            // undo edits on this child.
            this.DisableIEditableObject = true;
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Factory method to load an PortfolioAccessEntity from a data reader.
        /// </summary>
        /// <param name="reader">Data reader to load the entity from.</param>
        /// <returns>PortfolioAccessEntity entity.</returns>
        internal static PortfolioAccessEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<PortfolioAccessEntity>(reader);
        }

        #endregion  //Factory Methods

        #region Child Data Access

        /// <summary>
        /// Initializes the various properties of the PortfolioAccessEntity object with their default values.
        /// </summary>
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Creates a new PortfolioAccessEntity object.
        /// </summary>
        /// <param name="criteria">PortfolioEntity Entity</param>
        protected void Child_Create(Csla.SingleCriteria<PortfolioAccessEntity, PortfolioEntity> criteria)
        {
            this.InitializeIdentityFields();
            this.InitializeLists();

			// A new entry gets its own key here, so Child_Insert always writes a fresh
			// PortfolioAccessId. The portfolio key is copied from the parent passed in the
			// criteria, so creation needs that parent to have its PortfolioId already set.
			this.LoadProperty(PortfolioAccessIdProperty, Guid.NewGuid());
			this.LoadProperty(PortfolioIdProperty, criteria.Value.PortfolioId);
            // Rules run straight away, so a new entry is already invalid until UserAccessId, type
            // and level are filled in.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads the PortfolioAccessEntity object from the database.
        /// </summary>
        /// <param name="reader">Input data reader</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.InitializeIdentityFields();
            this.InitializeLists();
            this.Fetch(reader);
        }

        /// <summary>
        /// Loads the PortfolioAccessEntity object from the database.
        /// </summary>
        /// <param name="reader">Input data reader</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            // Column names must match the query that fills the reader; a missing column fails the
            // whole list fetch.
            this.LoadProperty(PortfolioAccessIdProperty, reader.GetGuid("PortfolioAccessId"));
			this.LoadProperty(PortfolioIdProperty, reader.GetGuid("PortfolioId"));
            // UserAccessId is read with its display name and alternate name, so the reader must
            // return all three columns.
            this.LoadProperty(UserAccessIdProperty, reader.GetIdentityField("UserAccessId", "UserAccessName", "UserAccessAlternateName"));
            this.LoadProperty(PortfolioAccessTypeProperty, reader.GetString("PortfolioAccessType"));
            this.LoadProperty(AccessLevelProperty, reader.GetString("AccessLevel"));
        }

        /// <summary>
        /// Inserts a new PortfolioAccessEntity object in the database.
        /// </summary>
        /// <param name="tx">The transaction in which this operation is to participate.</param>
        protected void Child_Insert(DbTransaction tx)
        {
			var db = CPUtilities.CreateDatabase();

			StringBuilder cmdText = new StringBuilder();
            cmdText.Append("INSERT INTO  [PortfolioAccess] (");
            cmdText.Append("             PortfolioAccessId ");
            cmdText.Append("            ,PortfolioId ");
            cmdText.Append("            ,UserAccessId ");
            cmdText.Append("            ,PortfolioAccessType ");
            cmdText.Append("            ,AccessLevel ");
            cmdText.Append(") VALUES (");
            cmdText.Append("             @PortfolioAccessId ");
            cmdText.Append("            ,@PortfolioId ");
            cmdText.Append("            ,@UserAccessId ");
            cmdText.Append("            ,@PortfolioAccessType ");
            cmdText.Append("            ,@AccessLevel ");
            cmdText.Append(")");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                // The command joins the caller's connection and transaction, so this insert
                // commits or rolls back together with the parent save.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
				db.AddInParameter(cmd, "@PortfolioAccessId", DbType.Guid, this.ReadProperty(PortfolioAccessIdProperty));
				db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, this.ReadProperty(PortfolioIdProperty));
				// DBValue is sent rather than the IdentityField itself, because the parameter
				// needs the raw Guid or a database null.
				db.AddInParameter(cmd, "@UserAccessId", DbType.Guid, this.ReadProperty(UserAccessIdProperty).DBValue);
				// The codes are sent as AnsiString to match non-Unicode columns.
				db.AddInParameter(cmd, "@PortfolioAccessType", DbType.AnsiString, this.ReadProperty(PortfolioAccessTypeProperty));
				db.AddInParameter(cmd, "@AccessLevel", DbType.AnsiString, this.ReadProperty(AccessLevelProperty));
                cmd.ExecuteNonQuery();
            }

            // This entity has no child fields, so this call has nothing to save today; it is kept
            // so the steps match the other entities.
            this.FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Updates in the database all changes made to the PortfolioAccessEntity object by calls to setProperty.
        /// </summary>
        /// <param name="tx">The transaction in which this operation is to participate.</param>
        protected void Child_Update(DbTransaction tx)
        {
			var db = CPUtilities.CreateDatabase();
            StringBuilder cmdText = new StringBuilder();
            cmdText.Append("UPDATE  [PortfolioAccess] ");
            cmdText.Append("SET     PortfolioId = @PortfolioId ");
            cmdText.Append("       ,UserAccessId = @UserAccessId ");
            cmdText.Append("       ,PortfolioAccessType = @PortfolioAccessType ");
            cmdText.Append("       ,AccessLevel = @AccessLevel ");
            // PortfolioAccessId is never changed by the update; it only picks the row. If no row
            // matches, nothing is written and no error is raised.
            cmdText.Append("WHERE   PortfolioAccessId = @PortfolioAccessId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
				db.AddInParameter(cmd, "@PortfolioAccessId", DbType.Guid, this.ReadProperty(PortfolioAccessIdProperty));
				db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, this.ReadProperty(PortfolioIdProperty));
				db.AddInParameter(cmd, "@UserAccessId", DbType.Guid, this.ReadProperty(UserAccessIdProperty).DBValue);
				db.AddInParameter(cmd, "@PortfolioAccessType", DbType.AnsiString, this.ReadProperty(PortfolioAccessTypeProperty));
				db.AddInParameter(cmd, "@AccessLevel", DbType.AnsiString, this.ReadProperty(AccessLevelProperty));
                cmd.ExecuteNonQuery();
            }

            this.FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Self deletes the PortfolioAccessEntity object from database.
        /// </summary>
        /// <param name="tx">The transaction in which this operation is to participate.</param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
			var db = CPUtilities.CreateDatabase();

			StringBuilder cmdText = new StringBuilder();
            cmdText.Append("DELETE  PortfolioAccess ");
            // The delete runs inside the parent's transaction and is undone if a later step of the
            // same save fails.
            cmdText.Append("WHERE   PortfolioAccessId = @PortfolioAccessId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@PortfolioAccessId", DbType.Guid, this.ReadProperty(PortfolioAccessIdProperty));
                cmd.ExecuteNonQuery();
            }
        }

        #endregion
    }
}
