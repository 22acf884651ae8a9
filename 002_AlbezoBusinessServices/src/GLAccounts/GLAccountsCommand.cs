/*
 * Runs one read-only check that tells whether a GL account id is still referenced, and reports the
 * result as a page-content key. CheckGLAccountIsDeletable puts a command name and the id into
 * private fields, then calls DataPortal_Execute directly in the current process instead of going
 * through the DataPortal. DataPortal_Execute queries three tables and writes the first key it
 * reads into OutputString. ValidateDeleteable in GLAccountEntity reads that string to decide
 * whether to add an error.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.GLAccounts
{
    #region GLAccountsCommand Serializable Class
    /// <summary>
    /// Custom Object used to return Application tier implemented command method results
    /// </summary>
    [Serializable]
    public class GLAccountsCommand : CPCommandBase<GLAccountsCommand>
    {
        /// <summary>
        /// GLAccountsCommand Command Types Enums
        /// </summary>
        public enum GLAccountsCommandType
        {
            Execute
        }

        /// <summary>
        /// Result object holding an input and an output field
        /// </summary>
        [Serializable]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            /// <summary>
            /// Read-only pair whose values are set only through the two-argument constructor, which
            /// stores them with LoadProperty through the private setters.
            /// </summary>
            public static readonly PropertyInfo<string> InputFieldProperty = RegisterProperty<string>(c => c.InputField);
            /// <summary>
            /// Gets the input field
            /// </summary>
            public string InputField
            {
                get { return GetProperty(InputFieldProperty); }
                private set { LoadProperty(InputFieldProperty, value); }
            }

            public static readonly PropertyInfo<string> OutputFieldProperty = RegisterProperty<string>(c => c.OutputField);
            /// <summary>
            /// Gets the output field
            /// </summary>
            public string OutputField
            {
                get { return GetProperty(OutputFieldProperty); }
                private set { LoadProperty(OutputFieldProperty, value); }
            }

            public ExecuteResultObject()
            {
            }

            public ExecuteResultObject(string inputField, string outputField)
            {
                InputField = inputField;
                OutputField = outputField;
            }
        }

        /// <summary>
        /// Determins if sub will execute
        /// </summary>
        /// <returns>bool</returns>
        public static bool CanExecuteCommand()
        {
            // Returns true for every caller, so the authorization check in
            // CheckGLAccountIsDeletable always passes.
            return true;
        }

        #region Property CommandType

        public static readonly PropertyInfo<GLAccountsCommandType> CommandTypeProperty = RegisterProperty<GLAccountsCommandType>(c => c.CommandType);
        /// <summary>
        /// Gets and sets the command type to execute
        /// </summary>
        public GLAccountsCommandType CommandType
        {
            // ReadProperty and LoadProperty skip CSLA authorization and rule checks, so these
            // accessors only store and return the value.
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }
        #endregion

        #region Property OutputBoolean

        public static readonly PropertyInfo<bool> OutputBooleanProperty = RegisterProperty<bool>(c => c.OutputBoolean);
        /// <summary>
        /// Get or Set the Output Boolean
        /// </summary>
        public bool OutputBoolean
        {
            get { return ReadProperty(OutputBooleanProperty); }
            set { LoadProperty(OutputBooleanProperty, value); }
        }

        #endregion

        #region Property OutputString

        public static readonly PropertyInfo<string> OutputStringProperty = RegisterProperty<string>(c => c.OutputString);
        /// <summary>
        /// Get or Set the Output String
        /// </summary>
        public string OutputString
        {
            get { return ReadProperty(OutputStringProperty); }
            set { LoadProperty(OutputStringProperty, value); }
        }

        #endregion

        /// <summary>
        /// Checks to see if a GLAccount is used in any table
        /// </summary>
        /// <param name="ID">The GLAccount</param>
        /// <returns>The results</returns>
        public static GLAccountsCommand CheckGLAccountIsDeletable(Guid ID)
        {
            if (!GLAccountsCommand.CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            // The object initializer sets the private fields that DataPortal_Execute branches on.
            // The command name must match the string compared there exactly, or no query runs.
            var results = new GLAccountsCommand { m_CommandType = "CheckGLAccountIsDeletable", m_parm1Guid = ID };

            // Calling DataPortal_Execute directly runs the query in the caller's process and
            // bypasses the DataPortal pipeline.
            results.DataPortal_Execute();

            return results;
        }

        #region Command Members


        /// <summary>
        /// Selects which query DataPortal_Execute runs; only CheckGLAccountIsDeletable is handled.
        /// </summary>
        string m_CommandType = string.Empty;
        Guid m_parm1Guid = Guid.Empty;

        protected override void DataPortal_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            // 32767 is only the builder's starting capacity and does not limit the length of the
            // query.
            var query = new StringBuilder(32767);

            if (this.m_CommandType == "CheckGLAccountIsDeletable")
            {
                // AppendFormat is given no format arguments, so it appends the text unchanged; any
                // literal brace added here would have to be doubled.
                query.AppendFormat(@" SELECT a.PCID ");
                query.AppendFormat(@" FROM( ");
                // Each branch returns at most one row holding a constant key when its table
                // references the account. The tables are expense GLAs as billable or non-billable,
                // a revenue-type GLA debit or credit segment, and a non-deleted workgroup's
                // default invoice GLA. UNION merges the branches, so the result has zero to three
                // rows.
                query.AppendFormat(@"		SELECT	TOP 1 '40310' 'PCID' ");
                query.AppendFormat(@"		FROM	ExpenseGLAs e ");
                query.AppendFormat(@"		WHERE	(");
                query.AppendFormat(@"					e.BillableGLAId = @GLAccID ");
                query.AppendFormat(@"					OR");
                query.AppendFormat(@"					e.NonBillableGLAId = @GLAccID ");
                query.AppendFormat(@"				) ");
                query.AppendFormat(@"		UNION ");
                query.AppendFormat(@"		SELECT	TOP 1 '40991' 'PCID' ");
                query.AppendFormat(@"		FROM	RevenueTypeGLA rt  WITH (NOLOCK) ");
                query.AppendFormat(@"		WHERE	rt.DR_RevRec_GLA_Seg_1 = @GLAccID ");
                query.AppendFormat(@"				OR ");
                query.AppendFormat(@"				rt.CR_RevRec_GLA_Seg_1 = @GLAccID ");
                query.AppendFormat(@"				");
                query.AppendFormat(@"		UNION ");
                query.AppendFormat(@"		SELECT	TOP 1 '40311' 'PCID' ");
                query.AppendFormat(@"		FROM	Workgroup W  WITH (NOLOCK) ");
                query.AppendFormat(@"		WHERE	w.Deleted = 0x0 ");
                query.AppendFormat(@"				AND W.DefaultInvoiceGLAId = @GLAccID ");
                // The query has no ORDER BY, so when several tables match, it does not fix which
                // key is read first.
                query.AppendFormat(@"	) a ");
                using (var cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
                {
                    db.AddInParameter(cmd, "@GLAccID", DbType.Guid, this.m_parm1Guid);
                    using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {
                        // Only the first row is read. With no rows, OutputString keeps its
                        // default, which is an empty string for a CSLA string property, and the
                        // caller treats an empty string as deletable.
                        if (dr.Read())
                            this.LoadProperty(OutputStringProperty, dr.GetString("PCID"));
                    }
                }
            }
        }
        #endregion
    }
    #endregion
}
