/*
 * Fetches one IPITargetType row by TargetTypeId and returns its id, language, name, description,
 * operation and sort order. The static Execute fills a command with the id and runs it through the
 * CSLA DataPortal. The server-side DataPortal_Execute then dispatches on CommandType to
 * Execute_Execute, which runs a parameterized SELECT and stores the row in an ExecuteResultObject.
 * The caller reads that object from the ExecuteResult property of the command returned by Execute.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Core;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable()]
    public class IPITargetTypeCommand : CPCommandBase<IPITargetTypeCommand>
    {
        #region Enum Definitions

        /// <summary>
        /// Only one command kind exists, and DataPortal_Execute runs nothing for any other value.
        /// </summary>
        public enum IPITargetTypeCommandType
        {
            Execute
        }

        #endregion

        #region Properties

        public static readonly PropertyInfo<IPITargetTypeCommandType> CommandTypeProperty = RegisterProperty<IPITargetTypeCommandType>(c => c.CommandType);
        public IPITargetTypeCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        /// <summary>
        /// Always returns true, so the check in Execute never throws.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// The only input; Execute_Execute compares it with IPITargetType.TargetTypeId.
        /// </summary>
        public static readonly PropertyInfo<Guid> TargetTypeIdProperty = RegisterProperty<Guid>(c => c.TargetTypeId);
        public Guid TargetTypeId
        {
            get { return ReadProperty(TargetTypeIdProperty); }
            set { LoadProperty(TargetTypeIdProperty, value); }
        }

        /// <summary>
        /// Stays unset when no live row matches the id, so callers get no result object in that
        /// case.
        /// </summary>
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty<ExecuteResultObject>(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }

        #endregion

        /// <summary>
        /// Used to retrieve the IPITargetType for a provided TargetTypeId
        /// </summary>
        public static IPITargetTypeCommand Execute(Guid targetTypeIdField)
        {
            // Builds the command and sends it through DataPortal.Execute. After a remote call the
            // returned command is a separate copy from the one built here, so read ExecuteResult
            // from the return value.
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            return DataPortal.Execute<IPITargetTypeCommand>(new IPITargetTypeCommand() {
                CommandType = IPITargetTypeCommandType.Execute,
                TargetTypeId = targetTypeIdField
            });
        }

        protected override void DataPortal_Execute()    // not flagged as RunLocal, so it will execute on the server
        {
            // A command whose CommandType is anything other than Execute finishes without querying
            // and leaves ExecuteResult unset.
            if (CommandType == IPITargetTypeCommandType.Execute)
                Execute_Execute();
        }

        private void Execute_Execute()
        {                   
            StringBuilder sSql = null;
            SqlDatabase database = CPUtilities.CreateDatabase();

            sSql = new StringBuilder(512);
            // Append adds no line breaks, so each fragment ends with a space. Dropping one would
            // fuse tokens, for example 'SortOrder' and 'FROM' into 'SortOrderFROM'.
            sSql.Append("SELECT TargetTypeId, Language, Name, Description, Operation, SortOrder ");
            sSql.Append("FROM   IPITargetType WITH (NOLOCK) ");
            // Rows with Deleted set are ignored. NOLOCK lets the read skip locks, so it may return
            // uncommitted data.
            sSql.Append("WHERE  TargetTypeId = @TargetTypeId AND Deleted = 0  ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sSql.ToString()))
            {
                database.AddInParameter(dbCommand, "@TargetTypeId", DbType.Guid, TargetTypeId);
                using (CPSafeDataReader safeDataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    // Each row read overwrites ExecuteResult, so if several live rows share the id
                    // only the last one survives. Which one that is isn't fixed, since the query
                    // has no ORDER BY.
                    while (safeDataReader.Read())
                    {
                        ExecuteResult = new ExecuteResultObject(safeDataReader.GetGuid("TargetTypeId"),
                                                                  safeDataReader.GetString("Language"),
                                                                  safeDataReader.GetString("Name"),
                                                                  safeDataReader.GetString("Description"),
                                                                  safeDataReader.GetString("Operation"),
                                                                  safeDataReader.GetInt32("SortOrder"));
                    }
                }
            }
        }

        /// <summary>
        /// Snapshot of one IPITargetType row. Its private setters leave the six-argument
        /// constructor as the only way to fill it, and its getters go through GetProperty, which
        /// applies CSLA read authorization.
        /// </summary>
        [Serializable()]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            /// <summary>
            /// The parameterless form leaves every value at its default.
            /// </summary>
            public ExecuteResultObject() { }
      
            public ExecuteResultObject(Guid targetTypeIdField, 
                                        string languageField, 
                                        string nameField, 
                                        string descriptionField, 
                                        string operationField, 
                                        int sortOrderField)
            {
                TargetTypeId = targetTypeIdField;
                Language = languageField;
                Name = nameField;
                Description = descriptionField;
                Operation = operationField;
                SortOrder = sortOrderField;
            }

            public static readonly PropertyInfo<Guid> TargetTypeIdProperty = RegisterProperty<Guid>(c => c.TargetTypeId);
            public Guid TargetTypeId
            {
                get { return GetProperty(TargetTypeIdProperty); }
                private set { LoadProperty(TargetTypeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>(c => c.Language);
            public string Language
            {
                get { return GetProperty(LanguageProperty); }
                private set { LoadProperty(LanguageProperty, value); }
            }

            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
            public string Description
            {
                get { return GetProperty(DescriptionProperty); }
                private set { LoadProperty(DescriptionProperty, value); }
            }

            /// <summary>
            /// Carried through as text exactly as stored; nothing in this class interprets it.
            /// </summary>
            public static readonly PropertyInfo<string> OperationProperty = RegisterProperty<string>(c => c.Operation);
            public string Operation
            {
                get { return GetProperty(OperationProperty); }
                private set { LoadProperty(OperationProperty, value); }
            }

            /// <summary>
            /// Ordering key copied unchanged from the row's SortOrder column.
            /// </summary>
            public static readonly PropertyInfo<int> SortOrderProperty = RegisterProperty<int>(c => c.SortOrder);
            public int SortOrder
            {
                get { return GetProperty(SortOrderProperty); }
                private set { LoadProperty(SortOrderProperty, value); }
            }
        }
    }
}
