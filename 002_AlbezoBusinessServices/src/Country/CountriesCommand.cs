using System;
using System.Linq;
using System.Data;
using System.Data.Common;
using System.Web;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;
using System.Security;

namespace Albezo.BusinessServices.Country {
    /// <summary>
    /// Command that checks whether a country is in use.
    /// </summary>
    [Serializable]
    public class CountriesCommand : CPCommandBase<CountriesCommand> {

        #region Enumerations/Classes used to return results from Execute

        /// <summary>
        /// The command types.
        /// </summary>
        public enum CountriesCommandType
        {
            /// <summary>
            /// Execute
            /// </summary>
            Execute
        }

        /// <summary>
        /// Command result definition
        /// </summary>
        [Serializable]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            /// <summary>
            /// Managed property for InputField
            /// </summary>
            public static readonly PropertyInfo<string> InputFieldProperty = RegisterProperty<String>(c => c.InputField);
            /// <summary>
            /// Gets the input field.
            /// </summary>
            public string InputField
            {
                get { return this.GetProperty<string>(InputFieldProperty); }
                private set { this.LoadProperty<string>(InputFieldProperty, value); }
            }
            /// <summary>
            /// Managed property for OutputField
            /// </summary>
            public static readonly PropertyInfo<string> OutputFieldProperty = RegisterProperty<String>(c => c.OutputField);
            /// <summary>
            /// Gets the output field.
            /// </summary>
            public string OutputField
            {
                get { return this.GetProperty<string>(OutputFieldProperty); }
                private set { this.LoadProperty<string>(OutputFieldProperty, value); }
            }
            /// <summary>
            /// Initializes a new instance of the <see cref="ExecuteResultObject"/> class.
            /// </summary>
            public ExecuteResultObject()
            { }
            /// <summary>
            /// Initializes a new instance of the <see cref="ExecuteResultObject"/> class with the given fields.
            /// </summary>
            public ExecuteResultObject(string inputField, string outputField) 
            {
                this.InputField = inputField;
                this.OutputField = outputField;
            }
        }

        #endregion

        #region Business methods

        /// <summary>
        /// Gets or sets the command type.
        /// </summary>
        /// <value>The command type.</value>
        public static readonly PropertyInfo<CountriesCommandType> CommandTypeProperty = RegisterProperty<CountriesCommandType>(c => c.CommandType);
        /// <summary>
        /// Gets or sets the command type.
        /// </summary>
        public CountriesCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        /// <summary>
        /// Determine if the command can be executed
        /// </summary>
        /// <returns>True if the command can be executed, false if not</returns>
        public static bool CanExecuteCommand() {
            return true;
        }

        /// <summary>
        /// Gets or sets the output boolean.
        /// </summary>
        /// <value>The output boolean.</value>
        public static readonly PropertyInfo<bool> OutputBooleanProperty = RegisterProperty<bool>(c => c.OutputBoolean);
        /// <summary>
        /// Get the Output boolean result.
        /// </summary>
        public bool OutputBoolean
        {
            get { return ReadProperty(OutputBooleanProperty); }
            set { LoadProperty(OutputBooleanProperty, value); }
        }

        /// <summary>
        /// Gets or sets the output string.
        /// </summary>
        /// <value>The output string.</value>
        public static readonly PropertyInfo<string> OutputStringProperty = RegisterProperty<string>(c => c.OutputString);
        /// <summary>
        /// Gets the Output string result.
        /// </summary>
        public string OutputString
        {
            get { return ReadProperty(OutputStringProperty); }
            set { LoadProperty(OutputStringProperty, value); }
        }
        /// <summary>
        /// Checks whether the country with the given code is in use.
        /// </summary>
        public static CountriesCommand CheckCountryIsDeletable(string ID)
        {
            // CanExecuteCommand always returns true, so this exception is not thrown as the code
            // stands.
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            CountriesCommand command = new CountriesCommand();
            //This means that we will check if the country is in use - when we execute
            //Check resources, contacts, customers, etc..
            command.m_CommandType = "CheckCountryIsDeletable";
            command.m_parm1String = ID;
            // Called directly rather than through DataPortal, so the query runs in the caller's
            // process.
            command.DataPortal_Execute();
            return command;
        }


        #region variables


        private string m_CommandType = string.Empty;
        private string m_parm1String = string.Empty;

        #endregion


        #endregion


        #region Server-side code

        //Uses the underlying dynamic command class to fire execute with 
        //the command type set by instantiation.
        /// <summary>
        /// Runs the command on the server.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            // Initial capacity only; the builder grows if the text is longer.
            StringBuilder query = new StringBuilder(32767); //allow plenty of space, though we should fit in 16K:
            if (String.Equals(m_CommandType, "CheckCountryIsDeletable"))
            {
                query.Append(" SELECT	( ");
                // Every branch returns the same message key '40310', so the caller learns that the
                // country is used but not where; TOP 1 stops each branch at its first match.
                query.Append("			SELECT	TOP 1 '40310' ");
                query.Append("			FROM	Customer cus WITH (NOLOCK) ");
                // Provinces flagged deleted are ignored, so a customer whose only link to the
                // country is through a deleted province does not block deletion.
                query.Append("					INNER JOIN Province p WITH (NOLOCK) ON p.Deleted = 0x0 ");
                query.Append("						AND (");
                query.Append("								Business1Province = p.ProvinceId");
                query.Append("								OR ");
                query.Append("								Business2Province = p.ProvinceId");
                query.Append("								OR ");
                query.Append("								Business3Province = p.ProvinceId");
                query.Append("							)");
                query.Append("			WHERE	cus.Deleted = 0x0 ");
                query.Append("					AND p.CountryCode = C.Code ");
                // UNION removes duplicates, so the subquery yields one '40310' row or none, which
                // keeps the scalar subquery from failing with more than one row.
                query.Append("			UNION            ");
                query.Append("			SELECT	TOP 1 '40310' ");
                query.Append("			FROM	Contact con WITH (NOLOCK) ");
                query.Append("					INNER JOIN Province p WITH (NOLOCK) ON p.Deleted = 0x0 ");
                query.Append("						AND (");
                query.Append("								HomeProvince = p.ProvinceId");
                query.Append("								OR ");
                query.Append("								OtherProvince = p.ProvinceId");
                query.Append("								OR ");
                query.Append("								BusinessProvince = p.ProvinceId");
                query.Append("							)										");
                query.Append("			WHERE	con.Deleted = 0x0 ");
                query.Append("					AND p.CountryCode = C.Code ");
                query.Append("			UNION			");
                query.Append("			SELECT	TOP 1 '40310' ");
                query.Append("			FROM	ResourceAddress RA WITH (NOLOCK)");
                query.Append("					INNER JOIN Province p WITH (NOLOCK) ON p.Deleted = 0x0 ");
                query.Append("						AND RA.Province =  p.ProvinceId");
                // Staff addresses count only for undeleted, licensed resources; the address rows
                // themselves have no deleted filter.
                query.Append("					INNER JOIN Resources R WITH (NOLOCK) ON RA.ResourceID = R.ResourceId AND R.Deleted = 0x0 ");
                query.Append("						AND R.Licensed = 0x1 ");
                query.Append("			WHERE	p.CountryCode = C.Code ");
                query.Append("			UNION       ");
                query.Append("			SELECT	TOP 1 '40310' ");
                query.Append("			FROM	WorkLocations w WITH (NOLOCK) ");
                query.Append("					INNER JOIN Province p WITH (NOLOCK) ON p.Deleted = 0x0 ");
                query.Append("						AND w.WLProvince = p.ProvinceId");
                query.Append("			WHERE	w.Deleted = 0x0 ");
                query.Append("					AND p.CountryCode = C.Code ");
                // PCID is NULL when no branch matches, and '40310' when the country is in use.
                query.Append("	    ) 'PCID' ");
                query.Append(" FROM	Country C  WITH (NOLOCK) ");
                query.Append(" WHERE	c.Code = @ID ");

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
                {

                    db.AddInParameter(cmd, "@ID", DbType.String, m_parm1String);

                    using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {
                        if (dr.Read())
                        {
                            // If the country code does not exist no row is read and OutputString
                            // keeps its default; a found but unused country reads NULL PCID
                            // through the safe reader.
                            LoadProperty(OutputStringProperty, dr.GetString("PCID"));
                        }
                    }
                }
            }
        }//end execute
        #endregion

        //This is to allow factory creation
        /// <summary>
        /// Initializes a new instance of the <see cref="CountriesCommand"/> class.
        /// </summary>
        public CountriesCommand()
        { }
    }
}
