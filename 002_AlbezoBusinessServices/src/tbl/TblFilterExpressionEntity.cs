/*
 * Holds one filter expression row of dbo.TblFilterExpression as a CSLA business object, and checks
 * ad hoc WHERE clauses against the server. The static factories go through DataPortal, which calls
 * the matching DataPortal_Create, DataPortal_Fetch or DataPortal_Delete method with its criteria.
 * Saving a new object runs DataPortal_Insert, saving an existing one runs DataPortal_Update, and
 * saving a deleted one runs DataPortal_DeleteSelf. Each write opens its own connection and
 * transaction and saves child objects in that same transaction. The logged-in user and the
 * language are read from ApplicationContext.GlobalContext, so these keys must be set before any
 * fetch or save.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Csla;
using Albezo.CommonServices;



namespace Albezo.BusinessServices.tbl {
    /// <summary>
    /// Serializable because CSLA may copy the object across the data portal boundary; all field
    /// state lives in the registered properties below, not in plain fields.
    /// </summary>
    [Serializable]
    public class TblFilterExpressionEntity : CPBusinessBase<TblFilterExpressionEntity> {
        #region Business Properties
        /// <summary>
        /// ExpressionId is the key used by update and delete, while FilterId is the key used by
        /// fetch.
        /// </summary>
        public static readonly PropertyInfo<Guid> ExpressionIdProperty
            = RegisterProperty<Guid>(p => p.ExpressionId);
        public Guid ExpressionId {
            get { return GetProperty(ExpressionIdProperty); }
            set { SetProperty(ExpressionIdProperty, value); }
        }
        public static readonly PropertyInfo<Guid> FilterIdProperty
            = RegisterProperty<Guid>(p => p.FilterId);
        public Guid FilterId {
            get { return GetProperty(FilterIdProperty); }
            set { SetProperty(FilterIdProperty, value); }
        }
        public static readonly PropertyInfo<string> ExpressionProperty
            = RegisterProperty<string>(c => c.Expression);
        public string Expression {
            get { return GetProperty(ExpressionProperty); }
            set { SetProperty(ExpressionProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty
            = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// The audit properties have getters only; their values come in only through LoadProperty
        /// in Fetch or in the insert and update paths.
        /// </summary>
        public SmartDate CreatedOn {
            get { return GetProperty(CreatedOnProperty); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty
            = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy {
            get { return GetProperty(CreatedByProperty); }
        }
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty
            = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn {
            get { return GetProperty(UpdatedOnProperty); }
        }
        /// <summary>
        /// UpdatedBy wraps a nullable Guid so that a row with no updater, read by
        /// GetNullableIdentityField, can still be loaded.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty
            = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy {
            get { return GetProperty(UpdatedByProperty); }
        }
        #endregion
        /// <summary>
        /// Base rules are added first, then localized message texts are loaded by key for the rules
        /// that need them.
        /// </summary>
        protected override void AddBusinessRules() {
            base.AddBusinessRules();
            var cRules = new CPMobileList<string>() {
                "80297",  //Field
                "96211"   //Contains non supported special characters.;
            };

            // The keys are looked up under the page name given here, and the texts come back in
            // PageContent.
            var pageContentParams = BusinessRulesLoaderCommand.Execute(cRules, "TblFitlerExpression");
            AddRules(pageContentParams.PageContent, null);
        }
        /// <summary>
        /// Rules are attached only when page content came back. With a null pc the Expression
        /// property gets no rules at all. The metadata branch is skipped here because
        /// AddBusinessRules always passes null.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData) {
            if (metaData != null) {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }
            if (pc != null) {

                BusinessRules.AddRule(new StringRequiredRule(ExpressionProperty, ExpressionProperty.Name));
                // The special-character rule gets the two texts looked up by the keys listed in
                // AddBusinessRules, so those keys must stay in cRules.
                BusinessRules.AddRule(new ValidateSpecialCharRule(ExpressionProperty, pc.GetPageContentValue("80297"), pc.GetPageContentValue("96211")));

            }
        }

        #region Constructor
        public TblFilterExpressionEntity() : base() {
            DisableIEditableObject = true;
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// Both ids come from the caller, so DataPortal_Create does no database work. The object
        /// starts new and unsaved, and saving it runs the INSERT.
        /// </summary>
        public static TblFilterExpressionEntity NewTblFilterExpression(Guid FilterId, Guid ExpressionId) {
            return DataPortal.Create<TblFilterExpressionEntity>(new NewExpressionCriteria(FilterId, ExpressionId));
        }
        /// <summary>
        /// The argument is a FilterId, not an ExpressionId. The stored procedure is queried by
        /// filter, and only its first returned row is loaded.
        /// </summary>
        public static TblFilterExpressionEntity GetTblFilterExpression(Guid FilterId) {
            return DataPortal.Fetch<TblFilterExpressionEntity>(new SingleCriteria<TblFilterExpressionEntity, Guid>(FilterId));
        }
        /// <summary>
        /// The id is matched against ExpressionId by DataPortal_Delete, even though the fetch
        /// factory takes a FilterId.
        /// </summary>
        public static void DeleteTblFilterExpression(Guid id) {
            DataPortal.Delete<TblFilterExpressionEntity>(new SingleCriteria<TblFilterExpressionEntity, Guid>(id));
        }
        #endregion

        #region Data Access

        protected void InitializeLists() {
        }

        #region CRITERIA CLASSES

        /// <summary>
        /// Carries both ids through the data portal into DataPortal_Create. The parameterless
        /// constructor lets the serializer rebuild it on the far side.
        /// </summary>
        [Serializable()]
        protected internal class NewExpressionCriteria : CPCriteriaBase<NewExpressionCriteria> {
            internal static PropertyInfo<Guid> FilterIdProperty = RegisterProperty<Guid>(c => c.FilterId);
            internal Guid FilterId {
                get { return ReadProperty(FilterIdProperty); }
                set { LoadProperty(FilterIdProperty, value); }
            }
            internal static PropertyInfo<Guid> ExpressionIdProperty = RegisterProperty<Guid>(c => c.ExpressionId);
            internal Guid ExpressionId {
                get { return ReadProperty(ExpressionIdProperty); }
                set { LoadProperty(ExpressionIdProperty, value); }
            }
            internal NewExpressionCriteria() : base() {
            }
            internal NewExpressionCriteria(Guid sFilterId, Guid sExpressionId) : base() {
                FilterId = sFilterId;
                ExpressionId = sExpressionId;
            }
        }
        #endregion

        /// <summary>
        /// LoadProperty sets values without running rules or marking the object dirty. CheckRules
        /// at the end is what evaluates the rules, so a new object with no Expression starts out
        /// broken on the required rule.
        /// </summary>
        protected void DataPortal_Create(NewExpressionCriteria criteria) {
            //This supports IdentityFields
            InitializeIdentityFields();

            InitializeLists();

            //set-up defaults, if any
            LoadProperty(FilterIdProperty, criteria.FilterId);
            LoadProperty(ExpressionIdProperty, criteria.ExpressionId);

            //Specify any object-level rules to be called here
            //For explicit control on when they are checked, call CheckRules after setting one or multiple properties.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// The row is loaded with LoadProperty, so the fetched object is not dirty. CheckRules then
        /// reports any stored value that fails the current rules.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<TblFilterExpressionEntity, Guid> criteria) {
            //This supports IdentityFields
            InitializeIdentityFields();

            InitializeLists();

            //Load from database
            var database = CPUtilities.CreateDatabase();
            using (var cmd = CPUtilities.GetStoredProcCommand(database, "daTblFilterExpressionEdit_GetPK")) {
                database.AddInParameter(cmd, "@FilterId", DbType.Guid, criteria.Value);
                // new Guid throws FormatException if the stored LoggedInUser value is not a GUID
                // string, and the fetch then fails before the query runs.
                database.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                database.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                using (var dr = new CPSafeDataReader(database.ExecuteReader(cmd))) {
                    // If there is no row, RecordNotFoundException is thrown instead of returning
                    // an empty object. If there are several rows, only the first is read.
                    if (dr.Read()) {
                        Fetch(dr);
                    }
                    else {
                        throw new RecordNotFoundException();
                    }
                }
            }

            //Specify any object-level rules to be called here
            BusinessRules.CheckRules();
        }
        /// <summary>
        /// Maps reader columns onto properties by name, so the stored procedure's result set must
        /// return every column named here. Each audit user is built from three columns: id, name
        /// and alternate name.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader) {
            LoadProperty(ExpressionIdProperty, reader.GetGuid("ExpressionId"));
            LoadProperty(FilterIdProperty, reader.GetGuid("FilterId"));
            LoadProperty(ExpressionProperty, reader.GetString("Expression"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
        }

        /// <summary>
        /// Both audit users are set to the logged-in user before the SQL is built. CreatedOn and
        /// UpdatedOn are filled by the server's GetDate(), so the in-memory dates keep their old
        /// values until the object is fetched again.
        /// </summary>
        protected override void DataPortal_Insert() {
            //This supports IdentityFields
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            var database = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(512);
            query.Append("INSERT INTO   dbo.TblFilterExpression (");
            query.Append("             ExpressionId ");
            query.Append("            ,FilterId ");
            query.Append("            ,Expression ");
            query.Append("            ,CreatedOn ");
            query.Append("            ,CreatedBy ");
            query.Append("            ,UpdatedOn ");
            query.Append("            ,UpdatedBy ");
            query.Append(") VALUES (");
            query.Append("             @ExpressionId ");
            query.Append("            ,@FilterId ");
            query.Append("            ,@Expression ");
            query.Append("            ,GetDate() ");
            query.Append("            ,@CreatedBy ");
            query.Append("            ,GetDate() ");
            query.Append("            ,@UpdatedBy ");
            query.Append(")");

            using (SqlConnection connection = (SqlConnection)database.CreateConnection()) {
                connection.Open();
                // The transaction spans the INSERT and the child saves, so a failing child undoes
                // the inserted row as well.
                SqlTransaction transaction = connection.BeginTransaction();
                try {
                    using (var cmd = CPUtilities.GetSqlStringCommand(database, query.ToString())) {
                        cmd.Connection = connection;
                        cmd.Transaction = transaction;

                        database.AddInParameter(cmd, "@ExpressionId", DbType.Guid, ReadProperty(ExpressionIdProperty));
                        database.AddInParameter(cmd, "@FilterId", DbType.Guid, ReadProperty(FilterIdProperty));
                        database.AddInParameter(cmd, "@Expression", DbType.String, ReadProperty(ExpressionProperty));
                        // DBValue turns the identity wrapper into the raw value sent as the
                        // parameter.
                        database.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        database.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        cmd.ExecuteNonQuery();
                    }

                    //Update any/all child business collections
                    FieldManager.UpdateChildren(transaction);

                    transaction.Commit();
                }
                catch (Exception) {
                    //An unhandled exception has occurred, roll back all changes (will automatically rollback when the connection is closed as well, but we'll  
                    //  explicitly rollback here for readability).
                    transaction.Rollback();
                    // A bare throw rethrows the original exception with its stack trace after the
                    // rollback.
                    throw;
                }

                //Close the connection now that all the updates have completed
                connection.Close();
            }

        }
        /// <summary>
        /// Only Expression, UpdatedOn and UpdatedBy are written. FilterId and the created fields
        /// keep their stored values. The affected-row count is not checked, so an ExpressionId with
        /// no row completes without error.
        /// </summary>
        protected override void DataPortal_Update() {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            var database = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(512);
            query.Append("UPDATE   dbo.TblFilterExpression ");
            query.Append("SET     Expression = @expression ");
            query.Append("       ,UpdatedOn = GetDate() ");
            query.Append("       ,UpdatedBy = @UpdatedBy ");
            query.Append("WHERE   ExpressionId = @ExpressionId ");

            using (SqlConnection connection = (SqlConnection)database.CreateConnection()) {
                connection.Open();
                // As in the insert path, the row update and the child saves commit or roll back
                // together.
                SqlTransaction transaction = connection.BeginTransaction();
                try {
                    using (var cmd = CPUtilities.GetSqlStringCommand(database, query.ToString())) {
                        cmd.Connection = connection;
                        cmd.Transaction = transaction;

                        database.AddInParameter(cmd, "@Expression", DbType.String, ReadProperty(ExpressionProperty));
                        database.AddInParameter(cmd, "@ExpressionId", DbType.Guid, ReadProperty(ExpressionIdProperty));
                        database.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        cmd.ExecuteNonQuery();
                    }

                    // Update any/all child business collections
                    FieldManager.UpdateChildren(transaction);

                    transaction.Commit();
                }
                catch (Exception) {
                    //An unhandled exception has occurred, roll back all changes (will automatically rollback when the connection is closed as well, but we'll  
                    //  explicitly rollback here for readability).
                    transaction.Rollback();
                    throw;
                }

                //Close the connection now that all the updates have completed
                connection.Close();
            }
        }

        /// <summary>
        /// Deleting through a saved object reuses the criteria-based delete, keyed by the object's
        /// own ExpressionId.
        /// </summary>
        protected override void DataPortal_DeleteSelf() {
            DataPortal_Delete(new SingleCriteria<TblFilterExpressionEntity, Guid>(ReadProperty(ExpressionIdProperty)));
        }
        /// <summary>
        /// Removes the row with the given ExpressionId inside a transaction, then saves children in
        /// that same transaction. A missing row deletes nothing and raises no error.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<TblFilterExpressionEntity, Guid> criteria) {
            //This supports IdentityFields
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            var database = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(512);
            query.Append("Delete dbo.TblFilterExpression ");
            query.Append("WHERE ExpressionId = @ExpressionId ");

            using (SqlConnection connection = (SqlConnection)database.CreateConnection()) {
                connection.Open();
                SqlTransaction transaction = connection.BeginTransaction();
                try {
                    using (var cmd = CPUtilities.GetSqlStringCommand(database, query.ToString())) {
                        cmd.Connection = connection;
                        cmd.Transaction = transaction;

                        // criteria.Value is the only key used, whether it came from the static
                        // factory or from DeleteSelf.
                        database.AddInParameter(cmd, "@ExpressionId", DbType.Guid, criteria.Value);
                        cmd.ExecuteNonQuery();
                    }

                    // Update any/all child business collections
                    FieldManager.UpdateChildren(transaction);

                    transaction.Commit();
                }
                catch (Exception) {
                    //An unhandled exception has occurred, roll back all changes (will automatically rollback when the connection is closed as well, but we'll  
                    //  explicitly rollback here for readability).
                    transaction.Rollback();
                    throw;
                }

                //Close the connection now that all the updates have completed
                connection.Close();
            }
        }
        #endregion

        /// <summary>
        /// Returns an empty string when the server accepts the clause, and the server's error text
        /// when it does not. For example, "1 = 1" becomes "SELECT 1 WHERE 1 = 1", which the server
        /// describes, so the method returns "". Any failure, including a connection failure, is
        /// returned as text rather than thrown.
        /// </summary>
        public static string ValidateExpression(string strExp) {
            StringBuilder sql = new StringBuilder(512);
            sql.Append("SELECT 1 WHERE " + strExp);
            try {
                var database = CPUtilities.CreateDatabase();
                //The statement is compiled by the server and described, but not run
                using (var cmd = CPUtilities.GetStoredProcCommand(database, "sys.sp_describe_first_result_set")) {
                    // sp_describe_first_result_set parses and binds the statement to describe its
                    // result shape without running it, so a syntax or binding error surfaces as an
                    // exception.
                    database.AddInParameter(cmd, "@tsql", DbType.String, sql.ToString());
                    // The reader is opened only to make the call run, and it is disposed at once;
                    // its rows are never read.
                    using (new CPSafeDataReader(database.ExecuteReader(cmd))) { }
                }
                return "";
            }
            catch (Exception ex) {
                return ex.Message;
            }
        }

    }
}
