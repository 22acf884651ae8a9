/*
 * Represents a single country row as a CSLA editable business object with a three-character code,
 * a two-character code, a description and a flag stored in the Deleted column. The static
 * factories hand work to the DataPortal, which calls the matching DataPortal_Create,
 * DataPortal_Fetch, DataPortal_Insert, DataPortal_Update or DataPortal_Delete method. Validation
 * rules take their messages from page content loaded once in AddBusinessRules. Inserts and updates
 * run inside a SQL transaction and evict the cached country list, plus the country's province list
 * on update, only after the commit succeeds. Deletion goes ahead only when CountriesCommand
 * reports nothing against the country.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Data.Common;
using System.Data.SqlTypes;

using Csla;
using Csla.Core;
using Csla.Rules;

using Microsoft.Practices.EnterpriseLibrary.Data;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;

using Albezo.CommonServices.CPCache;

using Albezo.CommonServices.Shared.NameValueLists;


namespace Albezo.BusinessServices.Country
{
	/// <summary>
	/// Serializable is required so the CSLA data portal can carry the object and its field data
	/// between client and server.
	/// </summary>
	[Serializable]
	public class CountryEntity : CPBusinessBase<CountryEntity>
	{
		#region Member Variables

		/// <summary>
		/// Each registration ties a PropertyInfo to a property through the lambda, so the field
		/// manager stores the value and the rule engine can attach rules to it by PropertyInfo.
		/// </summary>
		public static readonly PropertyInfo<string> CodeProperty = RegisterProperty<string>(c => c.Code);

        public static readonly PropertyInfo<string> Code2DigitProperty = RegisterProperty<string>(c => c.Code2Digit);

		public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);

		/// <summary>
		/// Enabled is read from the table's Deleted column and written back to it. When it is true
		/// during an update, the country's provinces and locations are flagged deleted as well.
		/// </summary>
		public static readonly PropertyInfo<bool> EnabledProperty = RegisterProperty<bool>(c => c.Enabled);

		#endregion

		#region Properties

        /// <summary>
        /// SetProperty runs the rules attached to the property and marks the object dirty. The data
        /// access code uses LoadProperty and ReadProperty instead, which skip both.
        /// </summary>
        public String Code
        {
            get { return GetProperty<string>(CodeProperty); }
            set { SetProperty<string>(CodeProperty, value); }
        }

        public String Code2Digit
        {
            get { return GetProperty<string>(Code2DigitProperty); }
            set { SetProperty<string>(Code2DigitProperty, value); }
        }

        public String Description
        {
            get { return GetProperty<string>(DescriptionProperty); }
            set { SetProperty<string>(DescriptionProperty, value); }
        }

        public Boolean Enabled
        {
            get { return GetProperty<bool>(EnabledProperty); }
            set { SetProperty<bool>(EnabledProperty, value); }
        }

		#endregion

		#region Business & Validation Rules

		/// <summary>
		/// Builds the rule set once per type: first the base rules, then the field rules whose
		/// messages come from page content, then the object-level delete check.
		/// </summary>
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();

            // These are page content keys for the required-field messages. AddRules reads the same
            // three keys, so a new message key used there has to be added here too.
            var entityCodes = new MobileList<string>
            {
                "40285","44555","44556"
            };

            // The returned command carries the loaded page content. AddRules receives it together
            // with a null metadata list, so the metadata branch never runs from this call.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(entityCodes, string.Empty);
            this.AddRules(cmd.PageContent, null);

            // It is added after the field rules and has no primary property, so it judges the
            // object as a whole instead of a single field.
            BusinessRules.AddRule(new ValidateDeleteable());
		}


        /// <summary>
        /// Registers the field rules. When pc is null, no length or duplicate rules are added at
        /// all, so Code, Code2Digit and Description go unchecked.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);
            }

            if (pc != null)
            {
                // A minimum length of 1 makes the field required, so an empty Description fails
                // with the page content message for key 40285.
                BusinessRules.AddRule(new StringMinLengthRule(DescriptionProperty, pc.GetPageContentValue("40285"), 1));

                BusinessRules.AddRule(new StringMinLengthRule(CodeProperty, pc.GetPageContentValue("44555"), 1));
                // A Code longer than three characters fails. For example, "CANA" has length 4 and
                // is rejected, while "CAN" passes.
                BusinessRules.AddRule(new StringMaxLengthRule(CodeProperty, "x-Country code exceed.[server]", 3));
                // The empty captions and API error code 1 are passed straight to the
                // CPBusinessRule base.
                BusinessRules.AddRule(new Duplicate3Code(CodeProperty, string.Empty, string.Empty, 1));

                // Code2Digit follows the same pattern as Code, but with a two-character maximum,
                // so "CA" passes and "CAN" fails.
                BusinessRules.AddRule(new StringMinLengthRule(Code2DigitProperty, pc.GetPageContentValue("44556"), 1));
                BusinessRules.AddRule(new StringMaxLengthRule(Code2DigitProperty, "x-Country two digit code exceed.[server]", 2));
                BusinessRules.AddRule(new Duplicate2Code(Code2DigitProperty, string.Empty, string.Empty, 1));
            }
        }

		#endregion

		#region Constructor

		/// <summary>
		/// Setting DisableIEditableObject turns off CSLA's IEditableObject support, so data binding
		/// does not buffer edits through BeginEdit and CancelEdit.
		/// </summary>
		public CountryEntity()
		{
			DisableIEditableObject = true;
		}

		#endregion

		#region Data Access

		/// <summary>
		/// The create criteria carries an empty string, and DataPortal_Create loads it into Code,
		/// so every new country starts with an empty code.
		/// </summary>
		public static CountryEntity NewCountry()
        {
            return DataPortal.Create<CountryEntity>(new SingleCriteria<CountryEntity, String>(String.Empty));
        }

        /// <summary>
        /// The id is the three-character country code that DataPortal_Fetch matches against
        /// Country.Code.
        /// </summary>
        public static CountryEntity GetCountry(String id)
        {
            return DataPortal.Fetch<CountryEntity>(new SingleCriteria<CountryEntity, String>(id));
        }

		/// <summary>
		/// Runs the deletion check first and calls the data portal delete only when the check
		/// returns a blank string. Otherwise the method returns without deleting and without any
		/// error.
		/// </summary>
		public static void DeleteCountry(String id)
        {
            CountriesCommand cmd = Albezo.BusinessServices.Country.CountriesCommand.CheckCountryIsDeletable(id);
            // IsNullOrWhiteSpace treats null, "" and "   " all as no objection.
            if (String.IsNullOrWhiteSpace(cmd.OutputString))
            {
                DataPortal.Delete<CountryEntity>(new SingleCriteria<CountryEntity, String>(id));
            }
        }

        protected void InitializeLists()
        {
        }

        #region Criteria

		/// <summary>
        /// Create a new instance of CountryEntity
        /// </summary>
		protected void DataPortal_Create(SingleCriteria<CountryEntity, String> criteria)
        {
            InitializeIdentityFields();

            InitializeLists();

            // LoadProperty sets Code without firing rules. The CheckRules call that follows then
            // evaluates everything, so a new object with an empty Code starts out broken on the
            // Code minimum-length rule.
            LoadProperty(CodeProperty, criteria.Value);

            // check all object rules and property rules
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Load a CountryEntity object from the database, based on the Criteria's Key.
        /// </summary>
        /// <param name="criteria">The criteria containing the primary key of the CountryEntitys business object to load</param>
		protected void DataPortal_Fetch(SingleCriteria<CountryEntity, String> criteria)
		{
            InitializeIdentityFields();

            InitializeLists();

			var db = CPUtilities.CreateDatabase();

            // The number only sizes the builder's initial buffer and does not limit the length of
            // the query.
            var selectTextSb = new StringBuilder(218);
            // ISNULL turns a NULL Code or Description into an empty string. Deleted and
            // TwoDigitCode are returned as stored.
            selectTextSb.Append(" SELECT	ISNULL(C.Code, '') 'Code' ");
            selectTextSb.Append("		, ISNULL(C.[Description], '') 'Description' ");
            selectTextSb.Append("		, C.Deleted ");
            selectTextSb.Append("		, C.TwoDigitCode ");
            selectTextSb.Append(" FROM	Country C  WITH (NOLOCK) ");
            // The inner join keeps only the country rows whose Language equals Version.dbLanguage,
            // so a code stored only under another language counts as not found.
            selectTextSb.Append("		INNER JOIN [Version] V  WITH (NOLOCK) ON C.[Language] = V.dbLanguage ");
            selectTextSb.Append(" WHERE	C.Code = @CountryCode ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, selectTextSb.ToString()))
            {
                // The code travels as a parameter, and the SQL text refers to it as @CountryCode.
                db.AddInParameter(dbCommand, "@CountryCode", System.Data.DbType.String, criteria.Value);

                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    // Only the first matching row is loaded. When no row matches,
                    // RecordNotFoundException reaches the caller, and CheckRules never runs.
                    if (dataReader.Read())
                    {
                        Fetch(dataReader);
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }
                }
            }

			// check all object rules and property rules
			BusinessRules.CheckRules();
        }

		/// <summary>
		/// Copies the reader's columns into the properties with LoadProperty, so loading neither
		/// marks the object dirty nor triggers rules.
		/// </summary>
		protected void Fetch(CPSafeDataReader reader)
		{
			LoadProperty(CodeProperty, reader.GetString("Code"));
			// The Deleted column feeds Enabled. The insert and update methods write Enabled back
			// to the same column through @Delete.
			LoadProperty(EnabledProperty, reader.GetBoolean("Deleted"));
			LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(Code2DigitProperty, reader.GetString("TwoDigitCode"));
        }

        /// <summary>
        /// Insert a new CountryEntity object in the database.
        /// </summary>
        protected override void DataPortal_Insert()
		{
			var db = CPUtilities.CreateDatabase();

            StringBuilder insertText = new StringBuilder(302);
            insertText.Append("INSERT INTO Country(");
            insertText.Append("	[Language]");
            insertText.Append("	, Code");
            insertText.Append("	, [Description]");
            insertText.Append("	, CreatedOn");
            insertText.Append("	, CreatedBy");
            insertText.Append("	, UpdatedOn");
            insertText.Append("	, UpdatedBy");
            insertText.Append("	, Deleted");
            insertText.Append("	, PostalCodeValidation");
            insertText.Append("	, TwoDigitCode ");
            insertText.Append(")");
            insertText.Append("VALUES(");
            // The Language column is filled with the literal 'E' and not taken from the session.
            insertText.Append("	'E'");
            insertText.Append("	, @CountryCode");
            insertText.Append("	, @Description");
            insertText.Append("	, GETDATE()");
            insertText.Append("	, @ResourceID");
            // A new row gets CreatedOn and CreatedBy, while UpdatedOn and UpdatedBy stay NULL
            // until the first update.
            insertText.Append("	, NULL");
            insertText.Append("	, NULL");
            insertText.Append("	, @Delete");
            insertText.Append("	, 0x0");
            insertText.Append("	, @CountryCode2 ");
            insertText.Append(")");

            // The command is created apart from the connection. It has to be attached to this
            // connection and transaction before it runs, or it would execute outside the
            // transaction.
            using (var dbConnection = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
            {
                dbConnection.Open();
                var dbTransaction = dbConnection.BeginTransaction();

                try
                {
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, insertText.ToString()))
                    {
                        dbCommand.Connection = dbConnection;
                        dbCommand.Transaction = dbTransaction;

                        db.AddInParameter(dbCommand, "@CountryCode", DbType.String, ReadProperty(CodeProperty));
                        db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(dbCommand, "@Delete", DbType.Boolean, ReadProperty(EnabledProperty));
                        db.AddInParameter(dbCommand, "@CountryCode2", DbType.String, ReadProperty(Code2DigitProperty));
                        // GlobalContext["LoggedInUser"] must hold a GUID string. Otherwise the
                        // Guid constructor throws before ExecuteNonQuery, and the catch rolls the
                        // transaction back.
                        db.AddInParameter(dbCommand, "@ResourceID", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                        dbCommand.ExecuteNonQuery();
                    }

                    // Child objects are saved inside the same transaction, so one commit covers
                    // the country row and its children.
                    FieldManager.UpdateChildren(dbTransaction);
                    dbTransaction.Commit();

                    // String.Format writes a missing context value as empty text. For example,
                    // Language "EN" and CompanyProfile "P1" give the suffix "ENP1", and the entry
                    // removed is CacheKeys.Country + "ENP1".
                    var cacheKey = String.Format("{0}{1}", ApplicationContext.GlobalContext["Language"], ApplicationContext.GlobalContext["CompanyProfile"]);
                    MemCache.CacheRemove(CacheKeys.Country + cacheKey, CacheRegion.ControlledStaticLists, true);
                }
                catch (System.Exception)
                {
                    // Any failure in the insert, the child updates or the cache removal undoes the
                    // uncommitted work before the exception is rethrown.
                    dbTransaction.Rollback();
                    throw;
                }
                finally
                {
                    dbConnection.Close();
                }
            }
        }

		/// <summary>
        /// Update a CountryEntity object in the database.
        /// </summary>
        protected override void DataPortal_Update()
		{
			Database db = CPUtilities.CreateDatabase();

			using (var dbConnection = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
			{
				dbConnection.Open();
				var dbTransaction = dbConnection.BeginTransaction();

                // The builder is declared outside the try block because the cascade further down
                // appends more SQL to the same text.
                var updateText = new StringBuilder(500);

				try
				{
                    updateText.Append(" UPDATE	Country ");
                    updateText.Append(" SET		[Description] = @Description ");
                    updateText.Append(" 		, TwoDigitCode = @CountryCode2 ");
                    updateText.Append(" 		, Deleted = @Delete ");
                    updateText.Append(" 		, UpdatedOn = GetDate() ");
                    updateText.Append(" 		, UpdatedBy = @ResourceID ");
                    // Only the description, the two-letter code, the Deleted flag and the audit
                    // columns change. Code is never updated here, because it is the row's key.
                    updateText.Append(" FROM	Country c WITH (NOLOCK) ");
                    // The join limits the update to rows in the language found in the Version
                    // table, the same filter that DataPortal_Fetch uses.
                    updateText.Append(" 		INNER JOIN [Version] v WITH (NOLOCK) on c.[Language] = v.dbLanguage ");
                    updateText.Append(" WHERE	c.Code = @CountryCode; ");

                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, updateText.ToString()))
					{
						dbCommand.Connection = dbConnection;
						dbCommand.Transaction = dbTransaction;

						db.AddInParameter(dbCommand, "@CountryCode", DbType.String, ReadProperty(CodeProperty));
						db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
						db.AddInParameter(dbCommand, "@Delete", DbType.Boolean, ReadProperty(EnabledProperty));
						db.AddInParameter(dbCommand, "@CountryCode2", DbType.String, ReadProperty(Code2DigitProperty));
						db.AddInParameter(dbCommand, "@ResourceID", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

						dbCommand.ExecuteNonQuery();

                        // When Enabled is true, the second statement batch flags the country's
                        // live locations and provinces as deleted, inside the same transaction.
                        if (this.Enabled)
                        {
                            updateText.Append(" UPDATE	Location ");
                            updateText.Append(" SET	Deleted = 0x1 ");
                            updateText.Append(" 		, UpdatedBy = @ResourceID ");
                            updateText.Append(" 		, UpdatedOn = GetDate()");
                            updateText.Append(" FROM	Location l WITH (NOLOCK) ");
                            // Only locations whose province belongs to this country and is itself
                            // not deleted are matched. Locations that hang off an already deleted
                            // province are left as they are.
                            updateText.Append(" 		INNER JOIN Province p WITH (NOLOCK) ON p.Deleted = 0x0 ");
                            updateText.Append(" 			AND p.CountryCode = l.CountryCode");
                            updateText.Append(" 			AND l.ProvinceId = p.ProvinceId");
                            updateText.Append(" WHERE	l.Deleted = 0x0");
                            updateText.Append(" 		AND l.CountryCode = @CountryCode ; ");
                            // Provinces are flagged after the locations. Reversing the order would
                            // make the location join's p.Deleted = 0x0 condition match nothing.
                            updateText.Append(" UPDATE	Province ");
                            updateText.Append(" SET	Deleted = 0x1");
                            updateText.Append(" 		, UpdatedOn = GetDate()");
                            updateText.Append(" 		, UpdatedBy = @ResourceID ");
                            updateText.Append(" WHERE	CountryCode = @CountryCode ");
                            updateText.Append(" 		AND Deleted = 0x0; ");

                            // The same command object is reused, so it keeps the parameters,
                            // connection and transaction already attached to it.
                            dbCommand.CommandText = updateText.ToString();
                            dbCommand.ExecuteNonQuery();
                        }
					}

					FieldManager.UpdateChildren(dbTransaction);
					dbTransaction.Commit();

                    // Here ToString is called on each context value, so a missing Language or
                    // CompanyProfile throws, unlike the String.Format used in the insert and
                    // delete.
                    var cacheKey = ApplicationContext.GlobalContext["Language"].ToString() + ApplicationContext.GlobalContext["CompanyProfile"].ToString();
                    var cacheKeys = new List<string>
                    {
                        CacheKeys.Country + cacheKey
                        , CacheKeys.Province + cacheKey + ReadProperty(CodeProperty)
                    };
                    // For example, suffix "ENP1" and Code "CAN" evict CacheKeys.Country + "ENP1"
                    // and CacheKeys.Province + "ENP1CAN".
                    MemCache.CacheRemove(cacheKeys, CacheRegion.ControlledStaticLists, true);
				}
				catch (System.Exception)
				{
					dbTransaction.Rollback();
					throw;
				}
				finally
				{
					dbConnection.Close();
				}
			}
        }

		/// <summary>
        /// Self deletes the CountryEntity object from database.
        /// </summary>
		protected void DataPortal_Delete(SingleCriteria<CountryEntity, String> criteria)
        {
            // Deletes by code on a plain connection without a transaction, then evicts the country
            // list from the cache.
            var db = CPUtilities.CreateDatabase();

            // Remove the country from the database
            using (var dbConnection = (System.Data.SqlClient.SqlConnection)db.CreateConnection())
            {
                dbConnection.Open();

                using (var dbCommand = db.GetSqlStringCommand("DELETE FROM Country WHERE Code=@Code"))
                {
                    dbCommand.Connection = dbConnection;
                    db.AddInParameter(dbCommand, "@Code", System.Data.DbType.String, criteria.Value);
                    dbCommand.ExecuteNonQuery();
                }

                dbConnection.Close();
            }

            // The cache is cleared only after the DELETE has run without throwing.
            var cacheKey = String.Format("{0}{1}", ApplicationContext.GlobalContext["Language"], ApplicationContext.GlobalContext["CompanyProfile"]);
            MemCache.CacheRemove(CacheKeys.Country + cacheKey, CacheRegion.ControlledStaticLists, true);
        }

        protected void DataPortal_Delete(SingleCriteria<CountryEntity, Guid> criteria)
        {
        }

        #endregion

        #endregion

		#region Validation Rules
        /// <summary>
        /// Ensures that a country is only deleted if the deletion check reports nothing against it.
        /// </summary>
        private class ValidateDeleteable : CPBusinessRule
        {
            /// <summary>
            /// No primary property is passed, and the error code -9 goes to the CPBusinessRule base
            /// unchanged.
            /// </summary>
            public ValidateDeleteable()
                : base(null, string.Empty, string.Empty, -9)
            {

            }

            /// <summary>
            /// The deletion check runs only for an object that is both dirty and marked deleted. A
            /// dirty object that is not marked deleted never reaches it.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                CountryEntity currentCountry = ((CountryEntity)context.Target);
                CountriesCommand cmd = null;

                if (currentCountry.IsDirty)
                {
                    if (currentCountry.IsDeleted)
                    {
                        cmd = CountriesCommand.CheckCountryIsDeletable(currentCountry.Code);
                        // A non-empty OutputString blocks the delete and also serves as the page
                        // content key for the error text.
                        if (!cmd.OutputString.Equals(string.Empty))
                        {
                            // The loaded key list is fixed, while the lookup uses OutputString.
                            // The message therefore depends on what GetPageContentValue returns
                            // for a key outside the list.
                            var pc = PageContentNameValueList.GetStrings(new string[] { "40310" });
                            context.AddErrorResult(pc.GetPageContentValue(cmd.OutputString));
                        }
                    }
                }
            }
        }

        private class Duplicate3Code : CPBusinessRule
        {
            public Duplicate3Code(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                // Listing the primary property as an input gives the rule its current value when
                // it runs.
                this.InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                CountryEntity target = ((CountryEntity)(context.Target));

                // The check runs only for new objects. Saving an existing country is not reported
                // as a duplicate of its own row.
                if (target.IsNew && CountryNameValueList.GetCountry(target.Code).Count > 0)
                {
                    context.AddErrorResult(this.PrimaryProperty, "x-Another Country record was found with the same code.");
                }
            }
        }

        private class Duplicate2Code : CPBusinessRule
        {
            public Duplicate2Code(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                this.InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                CountryEntity target = ((CountryEntity)(context.Target));

                // The two-character value goes through the same CountryNameValueList.GetCountry
                // lookup as the three-character code, and any result count above zero is an error.
                if (target.IsNew && CountryNameValueList.GetCountry(target.Code2Digit).Count > 0)
                {
                    context.AddErrorResult(this.PrimaryProperty, "x-Another Country record was found with the same two digit code.");
                }
            }
        }
        
		#endregion
	}
}
