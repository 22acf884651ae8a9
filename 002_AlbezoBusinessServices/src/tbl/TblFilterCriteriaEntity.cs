/*
 * Maps one row of dbo.TblFilterCriteria to a CSLA business object: registered properties hold the
 * row's values, factory methods send create, fetch and delete requests through the DataPortal, and
 * the DataPortal_ and Child_ methods do the database work. Reads go through a stored procedure
 * into the shared Fetch method, which both the root fetch and the child fetch use. Inserts,
 * updates and deletes run hand-built, parameterized SQL inside one transaction, which is also
 * handed to child objects before commit. Validation rules depend on page content loaded at rule
 * setup, and rules are checked again after every create or fetch.
 */
using System;
using System.Data;
using Csla;
using Csla.Core;
using System.Text;
using System.Data.Common;
using Albezo.CommonServices.BO;

namespace Albezo.BusinessServices.tbl
{
	using Rules = Albezo.CommonServices.BO.Rules;
	using DataTypes = Albezo.CommonServices.BO.DataTypes;
	using Globalization = Albezo.CommonServices.BO.Globalization;
	using SqlClient = System.Data.SqlClient;

	/// <summary>
	/// Serializable so the DataPortal can carry the object between client and server; every field
	/// lives in the CSLA field manager through the registered PropertyInfo objects below.
	/// </summary>
	[Serializable]
	public class TblFilterCriteriaEntity : CPBusinessBase<TblFilterCriteriaEntity>
	{
		#region Business Methods
		
		/// <summary>
		/// Primary key of the row; DataPortal_Create sets it with Guid.NewGuid, and the update and
		/// delete paths use it in their WHERE clause.
		/// </summary>
		public static readonly PropertyInfo<System.Guid> CriteriaIdProperty = RegisterProperty<System.Guid>(p => p.CriteriaId);
		public System.Guid CriteriaId
		{
			get { return GetProperty(CriteriaIdProperty); }
			set { SetProperty(CriteriaIdProperty, value); }
		}

		/// <summary>
		/// Set from the factory argument on create and never written by the UPDATE statement, so a
		/// saved row keeps the ExpressionId it was inserted with.
		/// </summary>
		public static readonly PropertyInfo<System.Guid> ExpressionIdProperty = RegisterProperty<System.Guid>(p => p.ExpressionId);
		public System.Guid ExpressionId
		{
			get { return GetProperty(ExpressionIdProperty); }
            set { SetProperty(ExpressionIdProperty, value); }
		}

		public static readonly PropertyInfo<System.Guid> ColumnKeyIdProperty = RegisterProperty<System.Guid>(p => p.ColumnKeyId);
		public System.Guid ColumnKeyId
		{
			get { return GetProperty(ColumnKeyIdProperty); }
			set { SetProperty(ColumnKeyIdProperty, value); }
		}

		public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
		public string Type
		{
			get { return GetProperty(TypeProperty); }
			set { SetProperty(TypeProperty, value); }
		}

		/// <summary>
		/// Stored as Int32 in both the INSERT and the UPDATE parameters.
		/// </summary>
		public static readonly PropertyInfo<int> CriteriaOrderProperty = RegisterProperty<int>(c => c.CriteriaOrder);
		public int CriteriaOrder
		{
			get { return GetProperty(CriteriaOrderProperty); }
			set { SetProperty(CriteriaOrderProperty, value); }
		}

		/// <summary>
		/// Loaded by Fetch but absent from both the INSERT and UPDATE column lists, so changes here
		/// are not written to the table.
		/// </summary>
		public static readonly PropertyInfo<string> ColumnNameProperty = RegisterProperty<string>(c => c.ColumnName);
		public string ColumnName
		{
			get { return GetProperty(ColumnNameProperty); }
			set { SetProperty(ColumnNameProperty, value); }
		}

		public static readonly PropertyInfo<string> OperandCodeProperty = RegisterProperty<string>(c => c.OperandCode);
		public string OperandCode
		{
			get { return GetProperty(OperandCodeProperty); }
			set { SetProperty(OperandCodeProperty, value); }
		}

		public static readonly PropertyInfo<SmartDate> DateValueProperty = RegisterProperty<SmartDate>(p => p.DateValue);
		public SmartDate DateValue
		{
			get { return GetProperty(DateValueProperty); }
			// Passes the date's string form to the generic SetProperty overload, which converts it
			// back to the SmartDate field type before storing.
			set { SetProperty<string>(DateValueProperty, (string)value); }
		}

		public static readonly PropertyInfo<SmartDate> DateValue1Property = RegisterProperty<SmartDate>(p => p.DateValue1);
		public SmartDate DateValue1
		{
			get { return GetProperty(DateValue1Property); }
			// Same string round-trip as DateValue; both dates go to the database through
			// SmartDate.DBValue, so an empty date is written as DBNull.
			set { SetProperty<string>(DateValue1Property, (string)value); }
		}

		/// <summary>
		/// Nullable, so a row with no numeric value loads as null through GetNullableDecimal
		/// instead of a default zero.
		/// </summary>
		public static readonly PropertyInfo<decimal?> NumericValueProperty = RegisterProperty<decimal?>(c => c.NumericValue);
		public decimal? NumericValue
		{
			get { return GetProperty(NumericValueProperty); }
			set { SetProperty(NumericValueProperty, value); }
		}

		public static readonly PropertyInfo<string> TextValueProperty = RegisterProperty<string>(c => c.TextValue);
		public string TextValue
		{
			get { return GetProperty(TextValueProperty); }
			set { SetProperty(TextValueProperty, value); }
		}

		/// <summary>
		/// Nullable so a NULL column stays distinct from false after GetNullableBoolean.
		/// </summary>
		public static readonly PropertyInfo<bool?> BooleanValueProperty = RegisterProperty<bool?>(c => c.BooleanValue);
		public bool? BooleanValue
		{
			get { return GetProperty(BooleanValueProperty); }
			set { SetProperty(BooleanValueProperty, value); }
		}

		public static readonly PropertyInfo<string> StartSep1Property = RegisterProperty<string>(c => c.StartSep1);
		public string StartSep1
		{
			get { return GetProperty(StartSep1Property); }
			set { SetProperty(StartSep1Property, value); }
		}

		public static readonly PropertyInfo<string> StartSep2Property = RegisterProperty<string>(c => c.StartSep2);
		public string StartSep2
		{
			get { return GetProperty(StartSep2Property); }
			set { SetProperty(StartSep2Property, value); }
		}

		public static readonly PropertyInfo<string> EndSep1Property = RegisterProperty<string>(c => c.EndSep1);
		public string EndSep1
		{
			get { return GetProperty(EndSep1Property); }
			set { SetProperty(EndSep1Property, value); }
		}

		public static readonly PropertyInfo<string> EndSep2Property = RegisterProperty<string>(c => c.EndSep2);
		public string EndSep2
		{
			get { return GetProperty(EndSep2Property); }
			set { SetProperty(EndSep2Property, value); }
		}

		/// <summary>
		/// The audit properties have no setter; they change only through LoadProperty in Fetch and
		/// the insert, update and delete methods.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
		public SmartDate CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
		}

		public static readonly PropertyInfo<DataTypes.IdentityField<Guid>> CreatedByProperty = RegisterProperty<DataTypes.IdentityField<Guid>>(p => p.CreatedBy);
		public DataTypes.IdentityField<Guid> CreatedBy
		{
			get { return GetProperty(CreatedByProperty); }
		}

		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
		public SmartDate UpdatedOn
		{
			get { return GetProperty(UpdatedOnProperty); }
		}

		/// <summary>
		/// Nullable identity, so GetNullableIdentityField can load a row whose UpdatedBy column is
		/// NULL.
		/// </summary>
		public static readonly PropertyInfo<DataTypes.IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<DataTypes.IdentityField<Guid?>>(p => p.UpdatedBy);
        public DataTypes.IdentityField<Guid?> UpdatedBy
		{
			get { return GetProperty(UpdatedByProperty); }
		}
		/// <summary>
		/// This and the properties after it are filled by Fetch from the stored procedure's result
		/// but are not part of the INSERT or UPDATE statements.
		/// </summary>
		public static readonly PropertyInfo<string> ColumnTypeProperty = RegisterProperty<string>(c => c.ColumnType);
		public string ColumnType
		{
			get { return GetProperty(ColumnTypeProperty); }
			set { SetProperty(ColumnTypeProperty, value); }
		}

		public static readonly PropertyInfo<Int16> ControlTypeProperty = RegisterProperty<Int16>(c => c.ControlType);
		public Int16 ControlType
		{
			get { return GetProperty(ControlTypeProperty); }
			set { SetProperty(ControlTypeProperty, value); }
		}

		public static readonly PropertyInfo<string> LookupTableProperty = RegisterProperty<string>(c => c.LookupTable);
		public string LookupTable
		{
			get { return GetProperty(LookupTableProperty); }
			set { SetProperty(LookupTableProperty, value); }
		}

		public static readonly PropertyInfo<string> LookupColumnProperty = RegisterProperty<string>(c => c.LookupColumn);
		public string LookupColumn
		{
			get { return GetProperty(LookupColumnProperty); }
			set { SetProperty(LookupColumnProperty, value); }
		}

		public static readonly PropertyInfo<string> LookupIdColumnProperty = RegisterProperty<string>(c => c.LookupIdColumn);
		public string LookupIdColumn
		{
			get { return GetProperty(LookupIdColumnProperty); }
			set { SetProperty(LookupIdColumnProperty, value); }
		}

		public static readonly PropertyInfo<string> SearchTypeProperty = RegisterProperty<string>(c => c.SearchType);
		public string SearchType
		{
			get { return GetProperty(SearchTypeProperty); }
			set { SetProperty(SearchTypeProperty, value); }
		}

		public static readonly PropertyInfo<string> TableNameProperty = RegisterProperty<string>(c => c.TableName);
		public string TableName
		{
			get { return GetProperty(TableNameProperty); }
			set { SetProperty(TableNameProperty, value); }
		}

		public static readonly PropertyInfo<bool> MultiSelectProperty = RegisterProperty<bool>(c => c.MultiSelect);
		public bool MultiSelect
		{
			get { return GetProperty(MultiSelectProperty); }
			set { SetProperty(MultiSelectProperty, value); }
		}

		/// <summary>
		/// Runs the base rules first, then loads localized page content for the two listed keys and
		/// adds this type's rules from it; no metadata list is passed, so AddRules skips its
		/// metadata branch here.
		/// </summary>
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();
			MobileList<string> pcKeys = new MobileList<string> { "80297", "96211" };
			var loader = Rules.BusinessRulesLoaderCommand.Execute(pcKeys, nameof(TblFilterCriteriaEntity));
			// loader.PageContent is handed on as is; if it is null, AddRules adds none of the
			// property rules.
			AddRules(loader.PageContent, null);
		}

		/// <summary>
		/// Adds metadata-driven rules when a metadata list is given, then the required and
		/// special-character rules for Type, CriteriaOrder and OperandCode when page content is
		/// present.
		/// </summary>
		private void AddRules(Globalization.PageContentNameValueList pc, CommonServices.MetaDataV2.MetaDataEntityList metaData)
		{
			if (metaData != null)
			{
				metaData.AddMetaDataRules(BusinessRules, FieldManager);
			}

			// if page content is loaded, continue.
			if (pc != null)
			{
				// for each control, add a business rule.
				BusinessRules.AddRule(new Rules.StringRequiredRule(TypeProperty, TypeProperty.Name));
				// Both rule arguments come from the page content loaded for the same two keys
				// requested in AddBusinessRules; a key missing from that list would reach the rule
				// through GetPageContentValue instead.
				BusinessRules.AddRule(new Rules.ValidateSpecialCharRule(TypeProperty, pc.GetPageContentValue("80297"), pc.GetPageContentValue("96211")));
				BusinessRules.AddRule(new Rules.StringRequiredRule(CriteriaOrderProperty, CriteriaOrderProperty.Name));
				BusinessRules.AddRule(new Rules.ValidateSpecialCharRule(CriteriaOrderProperty, pc.GetPageContentValue("80297"), pc.GetPageContentValue("96211")));
				BusinessRules.AddRule(new Rules.StringRequiredRule(OperandCodeProperty, OperandCodeProperty.Name));
				BusinessRules.AddRule(new Rules.ValidateSpecialCharRule(OperandCodeProperty, pc.GetPageContentValue("80297"), pc.GetPageContentValue("96211")));
			}
			
		}

		#endregion

		#region Factory Methods

		/// <summary>
		/// Public constructor used by the DataPortal; the factory methods below are the intended
		/// way to get an instance.
		/// </summary>
		public TblFilterCriteriaEntity()
		{
			// Turns off the IEditableObject edit-level handling that data binding would otherwise
			// trigger on this object.
			DisableIEditableObject = true;
		}

		/// <summary>
		/// The argument becomes the new object's ExpressionId in DataPortal_Create; the CriteriaId
		/// is generated there.
		/// </summary>
		public static TblFilterCriteriaEntity NewTblFilterCriteria(System.Guid ExpressionId)
		{
			return DataPortal.Create<TblFilterCriteriaEntity>(new SingleCriteria<TblFilterCriteriaEntity, System.Guid>(ExpressionId));
		}
		/// <summary>
		/// Routes to DataPortal_Fetch, which throws RecordNotFoundException when the procedure
		/// returns no row for this key.
		/// </summary>
		public static TblFilterCriteriaEntity GetTblFilterCriteria(System.Guid CriteriaId)
		{
			return DataPortal.Fetch<TblFilterCriteriaEntity>(new SingleCriteria<TblFilterCriteriaEntity, System.Guid>(CriteriaId));
		}
		/// <summary>
		/// Deletes by key without loading the object first; routes to DataPortal_Delete.
		/// </summary>
		public static void DeleteTblFilterCriteria(System.Guid CriteriaId)
		{
			DataPortal.Delete<TblFilterCriteriaEntity>(new SingleCriteria<TblFilterCriteriaEntity, System.Guid>(CriteriaId));
		}
        
        /// <summary>
        /// The caller must have advanced the reader to a row already, because Child_Fetch reads the
        /// current row without calling Read itself.
        /// </summary>
        internal static TblFilterCriteriaEntity GetItem(CommonServices.BO.Data.CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<TblFilterCriteriaEntity>(reader);
		}

		/// <summary>
		/// Empty hook called at the start of every create and fetch path before properties are
		/// loaded.
		/// </summary>
		protected void InitializeLists()
		{
		}

		#endregion

		#region Data Access

		/// <summary>
		/// Initializes identity fields and lists, stores the parent ExpressionId and a new
		/// CriteriaId with LoadProperty, so neither marks the object dirty or runs rules.
		/// </summary>
		protected void DataPortal_Create(SingleCriteria<TblFilterCriteriaEntity, System.Guid> criteria)
		{
			InitializeIdentityFields();
			InitializeLists();
            
            LoadProperty(ExpressionIdProperty, criteria.Value);
			LoadProperty(CriteriaIdProperty, System.Guid.NewGuid());
            
            // Runs all rules once so a new object already reports its broken rules, for example a
            // Type that is still unset fails its required rule until a value is assigned.
            BusinessRules.CheckRules();
		}

		/// <summary>
		/// Root fetch: the stored procedure receives the key plus the logged-in user, language and
		/// company profile from GlobalContext, and its first row is loaded through Fetch.
		/// </summary>
		protected void DataPortal_Fetch(SingleCriteria<TblFilterCriteriaEntity, System.Guid> criteria)
		{
			InitializeIdentityFields();
			InitializeLists();

			var paramDB = CPUtilities.CreateDatabase();
			using (var paramCommand = CPUtilities.GetStoredProcCommand(paramDB, "daTblFilterCriteriaEdit_GetPK"))
			{
				paramDB.AddInParameter(paramCommand, "@criteriaId", DbType.Guid, criteria.Value);
				// GlobalContext must hold LoggedInUser as a Guid string; a missing entry fails on
				// ToString and a malformed one fails in the Guid constructor, before any database
				// call.
				paramDB.AddInParameter(paramCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
				paramDB.AddInParameter(paramCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
				// The flag is computed by upper-casing CompanyProfile and comparing it to the
				// literal, so "itd" and "ITD" both give true and any other value gives false.
				paramDB.AddInParameter(paramCommand, "@ITDFlag", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));
				using (var dr = new CommonServices.BO.Data.CPSafeDataReader(paramDB.ExecuteReader(paramCommand)))
				{
					// Only the first row is read; with zero rows the else branch throws, so
					// callers never receive a half-filled object.
					if (dr.Read())
					{
						Fetch(dr);
					}
					else
					{
						throw new Albezo.CommonServices.BO.RecordNotFoundException();
					}
				}
			}
			// Rules are checked after loading, so a stored row that breaks a rule comes back with
			// IsValid false rather than failing the fetch.
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Child path used by GetItem; same steps as the root fetch but reading from a reader the
		/// parent already opened and positioned.
		/// </summary>
		protected void Child_Fetch(CommonServices.BO.Data.CPSafeDataReader reader)
		{
			InitializeIdentityFields();
			InitializeLists();
			Fetch(reader);
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Shared by both fetch paths; every column named here must be in the result set, and
		/// LoadProperty sets values without running rules or marking the object dirty.
		/// </summary>
		protected void Fetch(CommonServices.BO.Data.CPSafeDataReader reader)
		{
			LoadProperty(CriteriaIdProperty, reader.GetGuid("CriteriaId"));
			LoadProperty(ExpressionIdProperty, reader.GetGuid("ExpressionId"));
			LoadProperty(ColumnKeyIdProperty, reader.GetGuid("ColumnKeyId"));
			LoadProperty(TypeProperty, reader.GetString("Type"));
			LoadProperty(CriteriaOrderProperty, reader.GetInt32("CriteriaOrder"));
            LoadProperty(ColumnNameProperty, reader.GetString("ColumnName"));
            LoadProperty(OperandCodeProperty, reader.GetString("OperandCode"));
			// GetSmartDate gives an empty SmartDate for a NULL date column, which later writes
			// back as DBNull through DBValue.
			LoadProperty(DateValueProperty, reader.GetSmartDate("DateValue"));
			LoadProperty(DateValue1Property, reader.GetSmartDate("DateValue1"));
			LoadProperty(NumericValueProperty, reader.GetNullableDecimal("NumericValue"));
			LoadProperty(TextValueProperty, reader.GetString("TextValue"));
			LoadProperty(BooleanValueProperty, reader.GetNullableBoolean("BooleanValue"));
			LoadProperty(StartSep1Property, reader.GetString("StartSep1"));
			LoadProperty(StartSep2Property, reader.GetString("StartSep2"));
			LoadProperty(EndSep1Property, reader.GetString("EndSep1"));
			LoadProperty(EndSep2Property, reader.GetString("EndSep2"));
			LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
			// The identity value is built from three columns: the id and two name columns returned
			// by the procedure.
			LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
			LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
			LoadProperty(ColumnTypeProperty, reader.GetString("ColumnType"));
            LoadProperty(ControlTypeProperty, reader.GetInt16("ControlType"));
			LoadProperty(LookupTableProperty, reader.GetString("LookupTable"));
			LoadProperty(LookupColumnProperty, reader.GetString("LookupColumn"));
			LoadProperty(LookupIdColumnProperty, reader.GetString("LookupIdColumn"));
			LoadProperty(SearchTypeProperty, reader.GetString("SearchType"));
			LoadProperty(TableNameProperty, reader.GetString("TableName"));
			LoadProperty(MultiSelectProperty, reader.GetBoolean("MultiSelect"));
		}

        /// <summary>
        /// Stamps CreatedBy and UpdatedBy with the logged-in user, builds the INSERT text, and runs
        /// it together with the child updates in one transaction.
        /// </summary>
        protected override void DataPortal_Insert()
        {
			LoadProperty(CreatedByProperty, new DataTypes.IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new DataTypes.IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			
            var cmdDb = CPUtilities.CreateDatabase();
            var sql = new System.Text.StringBuilder(512);

            sql.Append("INSERT INTO   dbo.TblFilterCriteria (");
            sql.Append("            CriteriaId ");
            sql.Append("            ,ExpressionId ");
            sql.Append("            ,ColumnKeyId ");
            sql.Append("            ,Type ");
            sql.Append("            ,CriteriaOrder ");
            sql.Append("            ,OperandCode ");
            sql.Append("            ,DateValue ");
            sql.Append("            ,DateValue1 ");
            sql.Append("            ,NumericValue ");
            sql.Append("            ,TextValue ");
            sql.Append("            ,BooleanValue ");
            sql.Append("            ,StartSep1 ");
            sql.Append("            ,StartSep2 ");
            sql.Append("            ,EndSep1 ");
            sql.Append("            ,EndSep2 ");
            sql.Append("            ,CreatedOn ");
            sql.Append("            ,CreatedBy ");
            sql.Append("            ,UpdatedOn ");
            sql.Append("            ,UpdatedBy ");
            sql.Append(") VALUES (");
            sql.Append("            @CriteriaId ");
            sql.Append("            ,@ExpressionId ");
            sql.Append("            ,@ColumnKeyId ");
            sql.Append("            ,@Type ");
            sql.Append("            ,@CriteriaOrder ");
            sql.Append("            ,@OperandCode ");
            sql.Append("            ,@DateValue ");
            sql.Append("            ,@DateValue1 ");
            sql.Append("            ,@NumericValue ");
            sql.Append("            ,@TextValue ");
            sql.Append("            ,@BooleanValue ");
            sql.Append("            ,@StartSep1 ");
            sql.Append("            ,@StartSep2 ");
            sql.Append("            ,@EndSep1 ");
            sql.Append("            ,@EndSep2 ");
            // CreatedOn and UpdatedOn take the server's GetDate(); the object's own CreatedOn and
            // UpdatedOn values are not reloaded after the insert.
            sql.Append("            ,GetDate() ");
            sql.Append("            ,@CreatedBy ");
            sql.Append("            ,GetDate() ");
            sql.Append("            ,@UpdatedBy ");
            sql.Append(")");
            
            // The connection is cast to SqlConnection so BeginTransaction returns a transaction
            // that the command and the children can share.
            using (var connection = (SqlClient.SqlConnection)cmdDb.CreateConnection())
            {
                connection.Open();
                var trans = connection.BeginTransaction();
                try
                {
                    using (var cmd = CPUtilities.GetSqlStringCommand(cmdDb, sql.ToString()))
                    {
                        // The command must be bound to this connection and transaction; otherwise
                        // it would not run inside the transaction committed below.
                        cmd.Connection = connection;
                        cmd.Transaction = trans;
                        cmdDb.AddInParameter(cmd, "@CriteriaId", DbType.Guid, ReadProperty(CriteriaIdProperty));
                        cmdDb.AddInParameter(cmd, "@ExpressionId", DbType.Guid, ReadProperty(ExpressionIdProperty));
                        cmdDb.AddInParameter(cmd, "@ColumnKeyId", DbType.Guid, ReadProperty(ColumnKeyIdProperty));
                        cmdDb.AddInParameter(cmd, "@Type", DbType.String, ReadProperty(TypeProperty));
                        cmdDb.AddInParameter(cmd, "@CriteriaOrder", DbType.Int32, ReadProperty(CriteriaOrderProperty));
                        cmdDb.AddInParameter(cmd, "@OperandCode", DbType.String, ReadProperty(OperandCodeProperty));
                        cmdDb.AddInParameter(cmd, "@DateValue", DbType.DateTime, ReadProperty(DateValueProperty).DBValue);
                        cmdDb.AddInParameter(cmd, "@DateValue1", DbType.DateTime, ReadProperty(DateValue1Property).DBValue);
                        cmdDb.AddInParameter(cmd, "@NumericValue", DbType.Decimal, ReadProperty(NumericValueProperty));
                        // Text that is empty or only whitespace is stored as NULL, so "   " is
                        // written as NULL while " a " is written unchanged.
                        var mTextValue = ReadProperty(TextValueProperty);
                        if (mTextValue.Trim().Length == 0)
                        {
							cmdDb.AddInParameter(cmd, "@TextValue", DbType.String, null);
                        }
                        else
                        {
                            cmdDb.AddInParameter(cmd, "@TextValue", DbType.String, mTextValue);
                        }
                        cmdDb.AddInParameter(cmd, "@BooleanValue", DbType.Boolean, ReadProperty(BooleanValueProperty));
                        cmdDb.AddInParameter(cmd, "@StartSep1", DbType.String, ReadProperty(StartSep1Property));
                        cmdDb.AddInParameter(cmd, "@StartSep2", DbType.String, ReadProperty(StartSep2Property));
                        cmdDb.AddInParameter(cmd, "@EndSep1", DbType.String, ReadProperty(EndSep1Property));
                        cmdDb.AddInParameter(cmd, "@EndSep2", DbType.String, ReadProperty(EndSep2Property));
                        // DBValue turns the identity field into the value written to the Guid
                        // column.
                        cmdDb.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        cmdDb.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        cmd.ExecuteNonQuery();
                    }
                    
                    // Children are saved with the same transaction after the row exists, so a
                    // failure in either one rolls back both.
                    FieldManager.UpdateChildren(trans);
                    trans.Commit();
                }
                catch (Exception)
                {
                    // Any exception from the command, the children or the commit undoes the whole
                    // unit and is rethrown unchanged to the DataPortal caller.
                    trans.Rollback();
                    throw;
                }
                // Explicit close before the using block disposes the connection; it is skipped on
                // the exception path, where disposal still closes it.
                connection.Close();
            }
        }

		/// <summary>
		/// Restamps UpdatedBy with the logged-in user, then updates the row matched by CriteriaId
		/// inside a transaction shared with the children.
		/// </summary>
		protected override void DataPortal_Update()
        {
			LoadProperty(UpdatedByProperty, new DataTypes.IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            var cmdDb = CPUtilities.CreateDatabase();
            var sql = new System.Text.StringBuilder(512);

            // ExpressionId, CreatedOn and CreatedBy are left out of SET, so the insert-time values
            // of those columns are kept.
            sql.Append("UPDATE   dbo.TblFilterCriteria ");
            sql.Append("SET         Type = @Type ");
            sql.Append("            ,ColumnKeyId = @ColumnKeyId ");
            sql.Append("            ,CriteriaOrder = @CriteriaOrder ");
            sql.Append("            ,OperandCode = @OperandCode ");
            sql.Append("            ,DateValue = @DateValue ");
            sql.Append("            ,DateValue1 = @DateValue1 ");
            sql.Append("            ,NumericValue = @NumericValue ");
            sql.Append("            ,TextValue = @TextValue ");
            sql.Append("            ,BooleanValue = @BooleanValue ");
            sql.Append("            ,StartSep1 = @StartSep1 ");
            sql.Append("            ,StartSep2 = @StartSep2 ");
            sql.Append("            ,EndSep1 = @EndSep1 ");
            sql.Append("            ,EndSep2 = @EndSep2 ");
            sql.Append("            ,UpdatedOn = GetDate() ");
            sql.Append("            ,UpdatedBy = @UpdatedBy ");
            // If no row has this CriteriaId the statement changes nothing, and the affected-row
            // count from ExecuteNonQuery is not checked.
            sql.Append("WHERE   CriteriaId = @CriteriaId ");
            
            using (var connection = (SqlClient.SqlConnection)cmdDb.CreateConnection())
            {
                connection.Open();
                var trans = connection.BeginTransaction();
                try
                {
                    using (var cmd = CPUtilities.GetSqlStringCommand(cmdDb, sql.ToString()))
                    {
                        cmd.Connection = connection;
                        cmd.Transaction = trans;
                        cmdDb.AddInParameter(cmd, "@Type", DbType.String, ReadProperty(TypeProperty));
                        cmdDb.AddInParameter(cmd, "@ColumnKeyId", DbType.Guid, ReadProperty(ColumnKeyIdProperty));
                        cmdDb.AddInParameter(cmd, "@CriteriaOrder", DbType.Int32, ReadProperty(CriteriaOrderProperty));
                        cmdDb.AddInParameter(cmd, "@OperandCode", DbType.String, ReadProperty(OperandCodeProperty));
                        cmdDb.AddInParameter(cmd, "@DateValue", DbType.DateTime, ReadProperty(DateValueProperty).DBValue);
                        cmdDb.AddInParameter(cmd, "@DateValue1", DbType.DateTime, ReadProperty(DateValue1Property).DBValue);
                        cmdDb.AddInParameter(cmd, "@NumericValue", DbType.Decimal, ReadProperty(NumericValueProperty));
                        // Same whitespace-to-NULL rule as the insert, so both paths store blank
                        // text the same way.
                        var mTextValue = ReadProperty(TextValueProperty);
                        if (mTextValue.Trim().Length == 0)
                        {
							cmdDb.AddInParameter(cmd, "@TextValue", DbType.String, null);
                        }
                        else
                        {
                            cmdDb.AddInParameter(cmd, "@TextValue", DbType.String, mTextValue);
                        }
                        cmdDb.AddInParameter(cmd, "@BooleanValue", DbType.Boolean, ReadProperty(BooleanValueProperty));
                        cmdDb.AddInParameter(cmd, "@StartSep1", DbType.String, ReadProperty(StartSep1Property));
                        cmdDb.AddInParameter(cmd, "@StartSep2", DbType.String, ReadProperty(StartSep2Property));
                        cmdDb.AddInParameter(cmd, "@EndSep1", DbType.String, ReadProperty(EndSep1Property));
                        cmdDb.AddInParameter(cmd, "@EndSep2", DbType.String, ReadProperty(EndSep2Property));
                        cmdDb.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        // Added last because it feeds the WHERE clause; parameters are matched by
                        // name, so the order of AddInParameter calls does not affect the result.
                        cmdDb.AddInParameter(cmd, "@CriteriaId", DbType.Guid, ReadProperty(CriteriaIdProperty));
                        cmd.ExecuteNonQuery();
                    }
                    
                    // Children see the same transaction, so the row update and child saves commit
                    // or roll back together.
                    FieldManager.UpdateChildren(trans);
                    trans.Commit();
                }
                catch (Exception)
                {
                    trans.Rollback();
                    throw;
                }
                connection.Close();
            }
        }

        /// <summary>
        /// Deletes the object's own row by routing its current CriteriaId into the criteria-based
        /// delete.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            DataPortal_Delete(new SingleCriteria<TblFilterCriteriaEntity, System.Guid>(ReadProperty(TblFilterCriteriaEntity.CriteriaIdProperty)));
        }

        /// <summary>
        /// Also reached from the static DeleteTblFilterCriteria; runs a single DELETE by key and
        /// the child updates in one transaction.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<TblFilterCriteriaEntity, System.Guid> criteria)
		{
			// The logged-in user is read here too, so a missing or malformed LoggedInUser fails
			// the delete before the database is touched.
			LoadProperty(UpdatedByProperty, new DataTypes.IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			
			var cmdDb = CPUtilities.CreateDatabase();
			var sql = new System.Text.StringBuilder(512);
			
			sql.Append("Delete dbo.TblFilterCriteria ");
			sql.Append("WHERE   CriteriaId = @CriteriaId ");
			
			using (var connection = (SqlClient.SqlConnection)cmdDb.CreateConnection())
			{
				connection.Open();
				var trans = connection.BeginTransaction();
				try
				{
					using (var cmd = CPUtilities.GetSqlStringCommand(cmdDb, sql.ToString()))
					{
						cmd.Connection = connection;
						cmd.Transaction = trans;
						// A key with no matching row deletes nothing and raises no error from this
						// method.
						cmdDb.AddInParameter(cmd, "@CriteriaId", DbType.Guid, criteria.Value);
                        cmd.ExecuteNonQuery();
					}
					
					// Child updates share the transaction, so any failure there also restores the
					// deleted row on rollback.
					FieldManager.UpdateChildren(trans);
					trans.Commit();
				}
				catch (Exception)
				{
					trans.Rollback();
					throw;
				}
				connection.Close();
			}
		}

		#endregion
	}
}
