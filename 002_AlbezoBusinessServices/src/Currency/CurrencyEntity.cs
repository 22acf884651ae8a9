using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.BO.Rules;
using Csla.Rules;
using Csla.Core;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.MetaDataV2;
namespace Albezo.BusinessServices.Currency
{
    /// <summary>
    /// This class represents a Currency record
    /// </summary>
    [Serializable]
    public class CurrencyEntity : CPBusinessBase<CurrencyEntity>
    {

        #region Properties

        #region Generated properties for currency

        /// <summary>
        /// Managed property for CodeProperty
        /// </summary>
        public static readonly PropertyInfo<String> CodeProperty = RegisterProperty<String>(c => c.Code);
        /// <summary>
        /// Gets or sets the Currency Code
        /// </summary>
        /// <value>The Currency code.</value>
        public String Code
        {
            get { return GetProperty(CodeProperty); }
            set { SetProperty(CodeProperty, value); }
        }

        /// <summary>
        /// Managed property for Description
        /// </summary>
        public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(c => c.Description);
        /// <summary>
        /// Gets or sets the Currency Description.
        /// </summary>
        /// <value>The Description.</value>
        public String Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }

        }


        #region Metadata fields
        /// <summary>
        /// The created by
        /// </summary>
        public static readonly PropertyInfo<String> CreatedByProperty = RegisterProperty<string>(p => p.CreatedBy);
        /// <summary>
        /// Gets or sets the created by.
        /// </summary>
        /// <value>The created by.</value>
        public String CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        /// <summary>
        /// The updated by
        /// </summary>
        public static readonly PropertyInfo<String> UpdatedByProperty = RegisterProperty<string>(p => p.UpdatedBy);
        /// <summary>
        /// Gets or sets the updated by.
        /// </summary>
        /// <value>The updated by.</value>
        public String UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }
        #endregion

        /// <summary>
        /// Managed property for CurrencyIndex
        /// </summary>
        public static readonly PropertyInfo<String> CurrencyIndexProperty = RegisterProperty<string>(c => c.CurrencyIndex);
        /// <summary>
        /// Gets or sets the Currency Index.
        /// </summary>
        /// <value>The Currency Index.</value>
        public String CurrencyIndex
        {
            get { return GetProperty(CurrencyIndexProperty); }
            set { SetProperty(CurrencyIndexProperty, value); }

        }

        /// <summary>
        /// Managed property for Currency Unit
        /// </summary>
        public static readonly PropertyInfo<String> UnitProperty = RegisterProperty<String>(c => c.Unit);
        /// <summary>
        /// Gets or sets the Currency Unit.
        /// </summary>
        /// <value>The Currency Unit.</value>
        public String Unit
        {
            get { return GetProperty(UnitProperty); }
            set { SetProperty(UnitProperty, value); }
        }

        /// <summary>
        /// Managed property for Enabled
        /// </summary>
        public static readonly PropertyInfo<bool> EnabledProperty = RegisterProperty<bool>(c => c.Enabled);
        /// <summary>
        /// Gets or sets the EnabledProperty.
        /// </summary>
        /// <value>true if 'Enable' is Selected</value>
        public bool Enabled
        {
            get { return GetProperty(EnabledProperty); }
            set { SetProperty(EnabledProperty, value); }
        }

        #endregion

        #endregion

        /// <summary>
        /// Validation rules used by the Currency class
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // The keys name localized messages loaded in one call; 40298 and 40299 are read back
            // in AddRules, so a key added there must be listed here too.
            var localizedKeys = new MobileList<string>() { "40298", "40299" };
            Albezo.CommonServices.BO.Rules.BusinessRulesLoaderCommand pageContentCmd = Albezo.CommonServices.BO.Rules.BusinessRulesLoaderCommand.Execute(localizedKeys, string.Empty);
            this.AddRules(pageContentCmd.PageContent);
        }

        /// <summary>
        /// Rules are added only when page content loaded; with a null list none of the Unit,
        /// Description or Code rules are registered and any length passes.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData = null)
        {
            if (metaData != null)
                metaData.AddMetaDataRules(this.BusinessRules, FieldManager);

            if (pc != null)
            {
                this.BusinessRules.AddRule(new StringMinLengthRule(UnitProperty, pc.GetPageContentValue("40298"), 1));
                this.BusinessRules.AddRule(new StringMinLengthRule(DescriptionProperty, pc.GetPageContentValue("40299"), 1));
                // A code must have 1 to 3 characters; with the max rule, "USDX" (4) fails and ""
                // (0) fails.
                this.BusinessRules.AddRule(new StringMinLengthRule(CodeProperty, "x-Enter Currency Code", 1));
                this.BusinessRules.AddRule(new StringMaxLengthRule(CodeProperty, "x-Currency Code can not exceed 3 characters", 3));
                // Runs after the length rules on the same property; it makes a server round trip
                // on each check of a new record.
                this.BusinessRules.AddRule(new ValidateDuplication(CodeProperty, string.Empty, string.Empty, 1));
            }
        }

        /// <summary>
        /// Validates for duplicate currency codes
        /// </summary>
        private class ValidateDuplication : CPBusinessRule
        {
            /// <summary>
            /// Initializes a new instance of the duplicate currency code rule.
            /// </summary>
            /// <param name="primaryProperty">The property checked by the rule</param>
            /// <param name="fieldCaption">The field caption</param>
            /// <param name="fieldCaption2">The second field caption</param>
            /// <param name="apiErrorCode">The error code used if the rule fails</param>
            public ValidateDuplication(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                // Declaring Code as the input property makes CSLA pass its value in and rerun this
                // rule when Code changes.
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Checks whether the code of a new currency already exists
            /// </summary>
            /// <param name="context">Contains objects used by the rule.</param>
            protected override void Execute(IRuleContext context)
            {
                var currency = ((CurrencyEntity)context.Target);
                // Only new records are checked; an existing record's code is not checked here, and
                // a loaded record would otherwise always find itself as a duplicate.
                if (currency.IsNew)
                {
                    var result = CheckCommand.CheckCurrencyCodeExist(currency.Code);
                    if (result.Found)
                        context.AddErrorResult(PrimaryProperty, "x-Currency Code already exists [server]");
                }
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CurrencyEntity"/> class.
        /// </summary>
        public CurrencyEntity()
        {
            // Turns off CSLA's IEditableObject handling, so data-binding BeginEdit/CancelEdit
            // calls do not snapshot or undo this object.
            DisableIEditableObject = true;
        }

        #region Factory Methods

        /// <summary>
        /// Factory method. Creates a new <see cref="CurrencyEntity"/> object.
        /// </summary>
        /// <returns>A reference to the created <see cref="CurrencyEntity"/>.</returns>
        public static CurrencyEntity NewCurrency()
        {
            // The criteria carries an empty code, so a new currency starts with Code "" and fails
            // the minimum-length rule until one is entered.
            return DataPortal.Create<CurrencyEntity>(new SingleCriteria<CurrencyEntity, string>(string.Empty));
        }

        /// <summary>
        /// Factory method. Loads a <see cref="CurrencyEntity"/> object.
        /// </summary>
        /// <param name="id">The currency code.</param>
        /// <returns>A reference to the fetched <see cref="CurrencyEntity"/>.</returns>
        public static CurrencyEntity GetCurrency(string id)
        {
            return DataPortal.Fetch<CurrencyEntity>(new SingleCriteria<CurrencyEntity, string>(id));
        }
        #endregion

        #region Children Load Methods
        /// <summary>
        /// Initializes the child property lists.
        /// </summary>
        protected void InitializeLists()
        {
        }
        #endregion
        #region Data Access

        #region Data Access - Create

        /// <summary>
        /// Called by the server-side DataPortal to create a new currency.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        protected void DataPortal_Create(SingleCriteria<CurrencyEntity, string> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // LoadProperty sets the value without marking the object dirty or running rules; rules
            // run once below after all fields are set.
            LoadProperty(CodeProperty, criteria.Value);

            // Checking rules right after creation makes a blank currency show as invalid before
            // the user edits it.
            BusinessRules.CheckRules();
        }

        #endregion

        #region Data Access - Fetch

        /// <summary>
        /// Loads an <see cref="CurrencyEntity"/> object.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        protected void DataPortal_Fetch(SingleCriteria<CurrencyEntity, string> criteria)
        {

            InitializeIdentityFields();
            //set default values
            InitializeLists();

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(700);
            query.Append(" SELECT	C.Deleted ");
            query.Append("		    , CD.Unit ");
            query.Append("		    , CD.[Description] ");
            query.Append("		    , C.Code ");
            query.Append("		    , C.CurrencyIndex ");
            // UpdatedBy and CreatedBy are returned as empty literals, so a fetched entity always
            // has "" in both regardless of what is stored.
            query.Append("		    , '' 'UpdatedBy' ");
            query.Append("	    	, '' 'CreatedBy' ");
            query.Append(" FROM	Currency C  WITH (NOLOCK) ");
            // Inner join: a currency with no description row is reported as not found even if the
            // Currency row exists.
            query.Append("		    INNER JOIN CurrencyDescription CD  WITH (NOLOCK) ON C.Code = CD.Code ");
            query.Append("	WHERE   C.Code = @CurrencyCode ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
            {
                db.AddInParameter(cmd, "@CurrencyCode", DbType.String, criteria.Value);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {

                    // Only the first row is read; several description rows for one code would
                    // yield whichever row comes first.
                    if (dr.Read())
                    {

                        Fetch(dr);

                    }
                    else
                    {
                        //not found - code cannot be selected so this error should be valid.
                        throw new RecordNotFoundException();
                    }
                }
            }
            // Rules run after load so the fetched object reports its validity; the duplicate rule
            // is skipped because the object is not new.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetch the Currency using the safe data reader. This includes all properties 
        /// of the currency.
        /// </summary>
        /// <param name="reader">The reader.</param>
        protected void Fetch(CPSafeDataReader reader)
        {

            LoadProperty(CodeProperty, reader.GetString("Code"));
            // Enabled takes the stored Deleted flag as is, and Insert and Update write Enabled
            // back to Deleted, so the two always hold the same value.
            LoadProperty(EnabledProperty, reader.GetBoolean("Deleted"));
            LoadProperty(UnitProperty, reader.GetString("Unit"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(CurrencyIndexProperty, reader.GetString("CurrencyIndex"));
            LoadProperty(UpdatedByProperty, reader.GetString("UpdatedBy"));
            LoadProperty(CreatedByProperty, reader.GetString("CreatedBy"));
        }

        #endregion


        #region Data Access - Insert

        /// <summary>
        /// Creates a new currency in the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(450);
            query.Append("INSERT INTO Currency ( ");
            query.Append("	    Code ");
            query.Append("	    , CurrencyIndex ");
            query.Append("	    , CreatedOn ");
            query.Append("	    , CreatedBy ");
            query.Append("	    , UpdatedOn ");
            query.Append("	    , UpdatedBy ");
            query.Append("	    , Deleted ");
            query.Append(") ");
            query.Append("VALUES( ");
            query.Append("	    @CurrencyCode ");
            query.Append("	    , @CurrencyIndex ");
            query.Append("	    , GETDATE() ");
            query.Append("	    , @ResourceID ");
            // UpdatedOn and UpdatedBy stay NULL on insert; only an update sets them.
            query.Append("	    , NULL ");
            query.Append("	    , NULL ");
            query.Append("	    , @Delete ");
            query.Append(");");
            query.Append("INSERT INTO CurrencyDescription(");
            query.Append("	[Language]");
            query.Append("	, Code");
            query.Append("	, [Description]");
            query.Append("	, Unit");
            query.Append("	, UpdatedOn");
            query.Append("	, UpdatedBy");
            query.Append(")");
            query.Append("VALUES(");
            // The description row is always written with language 'E', and Update changes
            // description rows by code alone.
            query.Append("	'E' ");
            query.Append("	, @CurrencyCode");
            query.Append("	, @Description");
            query.Append("	, @CurrencyUnit");
            query.Append("	, NULL");
            query.Append("	, NULL");
            query.Append(")");

            using (SqlConnection con = (SqlConnection)db.CreateConnection()) {
                con.Open();
                // Both inserts and any child updates share this transaction, so a failure leaves
                // neither the Currency nor the CurrencyDescription row.
                SqlTransaction sqlTran = con.BeginTransaction();
                try {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
                    {
                        cmd.Connection = con;
                        cmd.Transaction = sqlTran;

                        db.AddInParameter(cmd, "@CurrencyCode", DbType.String, ReadProperty(CodeProperty));
                        db.AddInParameter(cmd, "@CurrencyIndex", DbType.String, ReadProperty(CurrencyIndexProperty));
                        db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(cmd, "@CurrencyUnit", DbType.String, ReadProperty(UnitProperty));
                        db.AddInParameter(cmd, "@Delete", DbType.Boolean, ReadProperty(EnabledProperty));
                        // Throws if "LoggedInUser" is absent from the global context or is not a
                        // GUID string; that happens before any row is written, and the catch rolls
                        // back.
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        cmd.ExecuteNonQuery();
                    }
                    FieldManager.UpdateChildren(sqlTran);
                    sqlTran.Commit();
                    // The cached currency list is cleared only after commit, so a rolled-back
                    // insert leaves the cache as it was.
                    MemCache.CacheRemove(CacheKeys.CurrencyNameValueList, CacheRegion.ResEngActiveList, true);
                }
                catch (Exception)
                {
                    sqlTran.Rollback();
                    throw;
                }                
            }
        }

        #endregion

        #region Data Access - Update

        /// <summary>
        /// Updates the currency.
        /// </summary>
        protected override void DataPortal_Update()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(254);

            query.Append("UPDATE	Currency ");
            query.Append("SET		CurrencyIndex = @CurrencyIndex ");
            query.Append("		, Deleted = @Delete ");
            query.Append("		, UpdatedOn = GetDate()");
            query.Append("		, UpdatedBy = @ResourceID ");
            // No row is touched if the code does not exist; ExecuteNonQuery's count is not
            // checked, so that case passes silently.
            query.Append("WHERE	Code = @CurrencyCode; ");
            query.Append("UPDATE	CurrencyDescription ");
            query.Append("SET		Unit = @CurrencyUnit ");
            query.Append("		, [Description] = @Description ");
            query.Append("		, UpdatedOn = GetDate()");
            query.Append("		, UpdatedBy = @ResourceID ");
            // Matches by code alone, so every language row for this currency gets the same Unit
            // and Description.
            query.Append("WHERE Code = @CurrencyCode; ");

            using (SqlConnection con = (SqlConnection)db.CreateConnection()) {
                con.Open();
                SqlTransaction sqlTran = con.BeginTransaction();
                try {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
                    {
                        cmd.Connection = con;
                        cmd.Transaction = sqlTran;
                        db.AddInParameter(cmd, "@CurrencyCode", DbType.String, ReadProperty(CodeProperty));
                        db.AddInParameter(cmd, "@CurrencyIndex", DbType.String, ReadProperty(CurrencyIndexProperty));
                        db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(cmd, "@CurrencyUnit", DbType.String, ReadProperty(UnitProperty));
                        db.AddInParameter(cmd, "@Delete", DbType.Boolean, ReadProperty(EnabledProperty));
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        cmd.ExecuteNonQuery();
                    }
                    FieldManager.UpdateChildren(sqlTran);
                    sqlTran.Commit();
                    // Cleared after commit so readers reload the list with the updated currency.
                    MemCache.CacheRemove(CacheKeys.CurrencyNameValueList, CacheRegion.ResEngActiveList, true);
                }
                catch (Exception)
                {
                    sqlTran.Rollback();
                    throw;
                }
            }
        }

        #endregion

        #endregion

    }
}
