/*
 * Represents one row of the GLACodes table as a CSLA editable business object and saves it with
 * inline parameterized SQL. The static factory methods go through the CSLA DataPortal, which calls
 * the matching DataPortal_Create, DataPortal_Fetch or DataPortal_Delete method. Saving the object
 * calls DataPortal_Insert or DataPortal_Update. Validation rules are built in AddBusinessRules
 * from page-content text loaded by two keys, and a nested rule asks GLAccountsCommand whether an
 * account marked deleted is still referenced elsewhere. Deletion only flags the row, and every
 * write records the user id taken from the LoggedInUser entry of the CSLA global context.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using System.Web;
using Albezo.CommonServices.Security;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Core;
using DataPortalException = Csla.DataPortalException;
using System.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.GLAccounts
{
    /// <summary>
    /// Description of GLAccount.
    /// </summary>
    [Serializable()]
    public class GLAccountEntity : CPBusinessBase<GLAccountEntity>
    {
        #region Property GLAccountsId

        /// <summary>
        /// Registered CSLA property that holds the row's key; it is filled from the criteria on
        /// create and from the ID column on fetch.
        /// </summary>
        public static readonly PropertyInfo<Guid> GLAccountsIdProperty = RegisterProperty<Guid>((p) => p.GLAccountsId);
        /// <summary>
        /// Gets and sets the GLAccount's id
        /// </summary>
        public Guid GLAccountsId
        {
            get
            {
                return GetProperty(GLAccountsIdProperty);
            }
            set
            {
                // SetProperty runs the property's rules and marks the object dirty, unlike the
                // LoadProperty calls used during data access.
                SetProperty(GLAccountsIdProperty, value);
            }
        }

        #endregion
        #region Property GLACode
        /// <summary>
        /// The backing field for the <see cref="GLACode"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> GLACodeProperty = RegisterProperty<string>(c => c.GLACode);
        /// <summary>
        /// Gets or sets the GLAccount Code
        /// </summary>
        /// <value>The value of the GLAccount Code  for this instance.</value>
        public string GLACode
        {
            get { return GetProperty(GLACodeProperty); }
            set { SetProperty(GLACodeProperty, value); }
        }

        #endregion

        #region Property Description

        /// <summary>
        /// The backing field for the <see cref="Description"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
        /// <summary>
        /// Gets or sets the Description for the GLAccount.
        /// </summary>
        /// <value>The Description for the GLAccount.</value>
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        #endregion

        #region Property GLACodesType

        /// <summary>
        /// The backing field for the <see cref="GLACodesType"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> GLACodesTypeProperty = RegisterProperty<string>(c => c.GLACodesType);
        /// <summary>
        /// Gets or sets the type of the GLAccount.
        /// </summary>
        /// <value>The type of the GLAccount.</value>
        public string GLACodesType
        {
            get { return GetProperty(GLACodesTypeProperty); }
            set { SetProperty(GLACodesTypeProperty, value); }
        }

        #endregion

        #region Property GLAIndex

        /// <summary>
        /// The backing field for the <see cref="GLAIndex"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> GLAIndexProperty = RegisterProperty<string>(c => c.GLAIndex);
        /// <summary>
        /// Gets or sets the index of the GLAccount.
        /// </summary>
        /// <value>The index of the GLAccount.</value>
        public string GLAIndex
        {
            get { return GetProperty(GLAIndexProperty); }
            set { SetProperty(GLAIndexProperty, value); }
        }

        #endregion

        /// <summary>
        /// Registers validation rules; the two keys below are resolved through
        /// BusinessRulesLoaderCommand, and the page content it returns supplies the rule text.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            MobileList<string> pageContent = new MobileList<string>();

            pageContent.Add("41480");
            pageContent.Add("40312");

            // The loader gets the key list and an empty second argument; whatever PageContent it
            // returns is handed to AddRules.
            BusinessRulesLoaderCommand results = BusinessRulesLoaderCommand.Execute(pageContent, string.Empty);

            // Metadata is passed as null, so only the page-content branch of AddRules can add
            // rules from this call.
            AddRules(results.PageContent, null);
        }

        /// <summary>
        /// Adds metadata-driven rules when metaData is given, then the two required-text rules and
        /// the delete check only when page content is present; with a null pc none of those three
        /// rules is registered, and an empty GLACode passes validation.
        /// </summary>
        private void AddRules(PageContentNameValueList pc,MetaDataEntityList metaData)
        {
            if(metaData != null)
                metaData.AddMetaDataRules(BusinessRules, FieldManager);

            if (pc != null)
            {
                // A minimum length of 1 makes GLACode required, because an empty string has length
                // 0 and breaks the rule; the second argument is the text found for key 41480 in
                // the loaded content.
                this.BusinessRules.AddRule(new StringMinLengthRule(GLACodeProperty, pc.GetPageContentValue("41480"),1));
                this.BusinessRules.AddRule(new StringMinLengthRule(GLACodesTypeProperty, pc.GetPageContentValue("40312"), 1));
                // Object-level delete check defined by the nested ValidateDeleteable class.
                this.BusinessRules.AddRule(new ValidateDeleteable());
            }
        }

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="GLAccountEntity"/> class.
        /// </summary>
        public GLAccountEntity()
            : base()
        {
            // Turns off CSLA's IEditableObject handling, so data-binding BeginEdit and CancelEdit
            // calls do not snapshot or roll back field values.
            DisableIEditableObject = true;
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Factory method. Creates a new <see cref="GLAccountEntity"/> object.
        /// </summary>
        /// <returns>A reference to the created <see cref="GLAccountEntity"/> object.</returns>
        public static GLAccountEntity NewGLAccount()
        {
            // A fresh Guid becomes the new key; the DataPortal routes this criteria to
            // DataPortal_Create.
            return DataPortal.Create<GLAccountEntity>(new SingleCriteria<GLAccountEntity, Guid>(Guid.NewGuid()));
        }

        /// <summary>
        /// Overload that lets the caller choose the key; nothing here checks that the id is not
        /// already in GLACodes.
        /// </summary>
        public static GLAccountEntity NewGLAccount(Guid newGLAccountEntityId)
        {
            return DataPortal.Create<GLAccountEntity>(new SingleCriteria<GLAccountEntity, Guid>(newGLAccountEntityId));
        }

        /// <summary>
        /// Factory method. Loads a <see cref="GLAccountEntity"/> object, based on given parameters.
        /// </summary>
        /// <param name="id">The Id parameter of the GLAccount to fetch.</param>
        /// <returns>A reference to the fetched <see cref="GLAccountEntity"/> object.</returns>
        public static GLAccountEntity GetGLAccount(Guid id)
        {
            // Routes to DataPortal_Fetch, which throws RecordNotFoundException when no row has
            // this id.
            return DataPortal.Fetch<GLAccountEntity>(new SingleCriteria<GLAccountEntity, Guid>(id));
        }

        /// <summary>
        /// Factory method. Deletes a <see cref="GLAccountEntity"/> object, based on given parameters.
        /// </summary>
        /// <param name="id">The Id of the GLAccount to delete.</param>
        public static void DeleteGLAccount(Guid id)
        {
            // Routes to DataPortal_Delete, which flags the row by id without loading an object, so
            // ValidateDeleteable does not run on this path.
            DataPortal.Delete<GLAccountEntity>(new SingleCriteria<GLAccountEntity, Guid>(id));
        }

        #endregion

        #region Lazy loading of Collections and references
        /// <summary>
        /// Called by create and fetch before properties are loaded; it sets up no collections.
        /// </summary>
        protected void InitializeLists()
        {
                        
        }
        #endregion

        #region Data Access

        /// <summary>
        /// Loads default values for the <see cref="GLAccountEntity"/> object properties.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<GLAccountEntity, Guid> criteria)
        {
            InitializeIdentityFields();

            InitializeLists();

            // LoadProperty sets the key without running rules or marking the field changed.
            LoadProperty(GLAccountsIdProperty, criteria.Value);

            // Rules run against the default values at once. A CSLA string property starts as an
            // empty string, so when the page-content rules are registered a new object stays
            // invalid until GLACode and GLACodesType are both set.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads a <see cref="GLAccountEntity"/> object from the database, based on given criteria.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<GLAccountEntity, Guid> criteria)
        {
            InitializeIdentityFields();

            InitializeLists();

            var db = CPUtilities.CreateDatabase();
            var query = new StringBuilder(512);

            // ID is aliased to GLAccountsId because Fetch reads the column by that name; every
            // alias in this SELECT must match a name read in Fetch.
            query.Append(" SELECT ID 'GLAccountsId' ");
            query.Append("	    , GLACode ");
            query.Append("	    , GLAIndex ");
            query.Append("	    , [Description] ");
            query.Append("	    , GLACodesType ");
            // The query does not filter on Deleted, so a row flagged by DataPortal_Delete still
            // loads.
            query.Append(" FROM GLACodes WITH (NOLOCK) ");
            query.Append(" WHERE ID = @GLAccountId ");
            
            using (var cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
            {
                // The key is bound as a parameter and is never concatenated into the SQL text.
                db.AddInParameter(cmd, "@GLAccountId", DbType.Guid, criteria.Value);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row returned is read.
                    if (dr.Read())
                    {
                        Fetch(dr);
                    }
                    else
                    {
                        // Couldn't find the row, so raise an exception
                        throw new RecordNotFoundException();
                    }
                }
            }

            // Rules are checked after loading because the LoadProperty calls in Fetch do not run
            // them; broken-rule state then reflects the stored values.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Update values from the database to the <see cref="GLAccountEntity"/> object.
        /// </summary>
        /// <param name="reader">A SafeDataReader</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(GLAccountsIdProperty, reader.GetGuid("GLAccountsId"));
            LoadProperty(GLACodeProperty, reader.GetString("GLACode"));
            LoadProperty(GLAIndexProperty, reader.GetString("GLAIndex"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(GLACodesTypeProperty, reader.GetString("GLACodesType"));
        }

        /// <summary>
        /// Inserts a new <see cref="GLAccountEntity"/> object in the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // The column list and the VALUES list are matched by position. Deleted starts as 0x0
            // and DeletedBy as NULL, CreatedOn takes the database server's time, and CreatedBy
            // takes the current user.
            var db = CPUtilities.CreateDatabase();
            var sqlCommand = new StringBuilder(512);

            #region Build The Query
            sqlCommand.Append(" INSERT INTO GLACodes (");
            sqlCommand.Append("	ID ");
            sqlCommand.Append("	    , GLACode ");
            sqlCommand.Append("	    , GLAIndex ");
            sqlCommand.Append("	    , [Description] ");
            sqlCommand.Append("	    , GLACodesType ");
            sqlCommand.Append("	    , Deleted ");
            sqlCommand.Append("	    , DeletedBy ");
            sqlCommand.Append("	    , CreatedOn ");
            sqlCommand.Append("	    , CreatedBy ");
            sqlCommand.Append(" ) ");
            sqlCommand.Append(" VALUES ( ");
            sqlCommand.Append("	    @GLAccountId ");
            sqlCommand.Append("	    , @GLACode ");
            sqlCommand.Append("	    , @GLAIndex ");
            sqlCommand.Append("	    , @Description ");
            sqlCommand.Append("	    , @GLACodesType ");
            sqlCommand.Append("	    , 0x0 ");
            sqlCommand.Append("	    , NULL ");
            sqlCommand.Append("	    , GetDate() ");
            sqlCommand.Append("	    , @ResourceID ");
            sqlCommand.Append(" ) ");
            #endregion

            // The code opens its own connection and transaction so that the insert and any child
            // saves run in one transaction.
            using (var Con = (SqlConnection)db.CreateConnection())
            {
                Con.Open();
                var Tran = Con.BeginTransaction();
                try
                {
                    using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
                    {
                        #region Add the Parameters
                        // The command must be bound to this connection and transaction before it
                        // runs; SqlClient rejects a command on a connection with a pending local
                        // transaction unless the command carries that transaction.
                        cmd.Connection = Con;
                        cmd.Transaction = Tran;

                        db.AddInParameter(cmd, "@GLAccountId", DbType.Guid, ReadProperty(GLAccountsIdProperty));
                        db.AddInParameter(cmd, "@GLACode", DbType.String, ReadProperty(GLACodeProperty));
                        db.AddInParameter(cmd, "@GLAIndex", DbType.String, ReadProperty(GLAIndexProperty));
                        db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(cmd, "@GLACodesType", DbType.String, ReadProperty(GLACodesTypeProperty));
                        // The user id comes from the CSLA global context entry LoggedInUser, which
                        // must hold a Guid string. A missing entry throws on ToString and a
                        // malformed one throws in the Guid constructor; both happen inside the
                        // try, so the transaction is rolled back.
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid,new Guid( ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                        #endregion

                        cmd.ExecuteNonQuery();

                        // Child objects are saved with the same transaction after the row exists,
                        // and the commit waits for them, so a failing child also undoes the
                        // insert.
                        FieldManager.UpdateChildren(Tran);

                        Tran.Commit();
                    }
                }
                catch (Exception)
                {
                    // Any failure rolls back the insert and the child saves; throw without an
                    // argument keeps the original stack trace.
                    Tran.Rollback();
                    throw;
                }
                Con.Close();
            }
        }

        /// <summary>
        /// Updates in the database all changes made to the <see cref="GLAccountEntity"/> object.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // Only the editable columns plus UpdatedOn and UpdatedBy change; CreatedOn, CreatedBy
            // and the Deleted flags keep their stored values.
            var db = CPUtilities.CreateDatabase();
            var sqlCommand = new StringBuilder(160);


            #region Build The Query
            sqlCommand.Append(" UPDATE	GLACodes ");
            sqlCommand.Append(" SET	GLACode = @GLACode ");
            sqlCommand.Append("		, GLAIndex = @GLAIndex ");
            // The parameter is named @GLADescription, not @Description, and the parameter added
            // below must use the same name.
            sqlCommand.Append("		, [Description] = @GLADescription ");
            sqlCommand.Append("		, GLACodesType = @GLACodesType ");
            sqlCommand.Append("		, UpdatedOn = GetDate() ");
            sqlCommand.Append("		, UpdatedBy = @ResourceID ");
            sqlCommand.Append(" WHERE	ID = @GLAccountId ");
            #endregion

            using (var Con = (SqlConnection)db.CreateConnection())
            {
                Con.Open();
                var Tran = Con.BeginTransaction();
                try
                {
                    using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
                    {
                        #region Add the Parameters
                        cmd.Connection = Con;
                        cmd.Transaction = Tran;

                        // SqlClient matches parameters by name, so they need not be added in the
                        // order of the SET clause.
                        db.AddInParameter(cmd, "@GLAccountId", DbType.Guid, ReadProperty(GLAccountsIdProperty));
                        db.AddInParameter(cmd, "@GLAIndex", DbType.String, ReadProperty(GLAIndexProperty));
                        db.AddInParameter(cmd, "@GLACode", DbType.String, ReadProperty(GLACodeProperty));
                        db.AddInParameter(cmd, "@GLADescription", DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(cmd, "@GLACodesType", DbType.String, ReadProperty(GLACodesTypeProperty));
                        db.AddInParameter(cmd, "@ResourceID", DbType.Guid,new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        #endregion

                        // An id with no matching row updates nothing and raises no error.
                        cmd.ExecuteNonQuery();

                        FieldManager.UpdateChildren(Tran);

                        Tran.Commit();
                    }
                }
                catch (Exception)
                {
                    Tran.Rollback();
                    throw;
                }
                Con.Close();
            }
        }

        /// <summary>
        /// CSLA calls this when a loaded object marked deleted is saved; it issues no SQL, so only
        /// DeleteGLAccount, through DataPortal_Delete, flags a row.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
        }

        /// <summary>
        /// Deletes the <see cref="GLAccountEntity"/> object from database.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<GLAccountEntity, Guid> criteria)
        {
            // The row is flagged with Deleted = 0x1 and the deleting user rather than removed, in
            // a single statement with no transaction.
            var db = CPUtilities.CreateDatabase();

            using (var cmdConnection = (SqlConnection)db.CreateConnection())
            {
                cmdConnection.Open();
                var query = new StringBuilder(118);
                query.Append(" UPDATE	GLACodes ");
                query.Append(" SET		Deleted = 0x1 ");
                query.Append("		    , DeletedBy = @ResourceID ");
                query.Append("		    , UpdatedOn = GetDate() ");
                query.Append("         , UpdatedBy = @ResourceID ");
                query.Append(" WHERE	Id = @GLAccountId ");

                using (var cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
                {
                    cmd.Connection = cmdConnection;
                    // The LoggedInUser entry follows the same rules as on insert, and a missing or
                    // malformed value throws before the statement runs.
                    db.AddInParameter(cmd, "@ResourceID", DbType.Guid,new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    db.AddInParameter(cmd, "@GLAccountId", DbType.Guid, criteria.Value);
                    cmd.ExecuteNonQuery();
                }
                cmdConnection.Close();
            }
        }

        #endregion

        /// <summary>
        /// Object-level rule with no primary property; it adds an error result when an account
        /// marked deleted is still referenced by another table.
        /// </summary>
        private class ValidateDeleteable : CPBusinessRule
        {
            public ValidateDeleteable()
                : base(null,string.Empty,string.Empty,-9)
            {

            }

            /// <summary>
            /// Does work only when the object is both dirty and marked deleted. GLAccountsCommand
            /// then returns an empty OutputString when no referencing row exists, or one of the
            /// keys 40310, 40991 or 40311 for the first referencing table found.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                var rulesTarget = ((GLAccountEntity)context.Target);

                GLAccountsCommand cmd = null;

                if(rulesTarget.IsDirty && rulesTarget.IsDeleted)
                {
                    cmd = GLAccountsCommand.CheckGLAccountIsDeletable(rulesTarget.GLAccountsId);

                    if(!cmd.OutputString.Equals(string.Empty))
                    {
                        // The three keys requested are the same three that the command's query can
                        // return, so any returned key can be looked up. The message is formatted
                        // with the singular caption description of WorkGroup as its only argument.
                        var contents = PageContentNameValueList.GetStrings(new string[] {"40310", "40991","40311" });
                        context.AddErrorResult(contents.GetPageContentValue(cmd.OutputString, new string[] { Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle","WorkGroup").Description }));
                    }
                }
               
            }
        }
    }
}
