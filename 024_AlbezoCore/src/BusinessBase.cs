/*
 * Holds database settings and a live connection for the business classes that derive from it. The
 * parameterless constructor fills ServerSettings from the SQLSettings, CompanyProfile and
 * CommandTimeOut app settings and copies provider, connection string and timeout into the public
 * fields. Any failure there is stored in the CPEx error object instead of being thrown.
 * CreateConnection reads the settings again, including a Provider key, builds a provider factory
 * and opens oConnection. CloseConnection disposes that connection and drops the factory, so the
 * two calls must be paired around each unit of work. CreateDBAccess and the
 * CreateProvider/CloseProvider pair offer the same settings as a DBAccess object or as a bare
 * factory.
 */
using System;
using System.Data;
using System.Diagnostics;
using Albezo.CommonServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Albezo.Core
{
    public class BusinessBase
    {
        public string Provider;

        public string ConnectionString;

        /// <summary>
        /// Command timeout in seconds. CreateConnection falls back to 30 when the configured value
        /// is not numeric.
        /// </summary>
        public int CommandTimeout;

        /// <summary>
        /// Factory set by CreateConnection or CreateProvider and cleared by CloseConnection or
        /// CloseProvider. Derived classes build their commands and parameters through it.
        /// </summary>
        public CommonServices.DataAccess.CPProviderFactory oDataProvider;

        /// <summary>
        /// Holds the open connection from CreateConnection until CloseConnection, which sets it
        /// back to null.
        /// </summary>
        public IDbConnection oConnection;

        public CommonServices.DataTypes.CPServerSettings ServerSettings;

        /// <summary>
        /// Error holder shared with derived classes. Both constructors create it, so CPEx is not
        /// null after construction.
        /// </summary>
        protected CommonServices.CPException.CPException myEx;

        public CommonServices.CPException.CPException CPEx
        {
            get
            {
                return myEx;
            }
        }

        public BusinessBase()
        {
            // Created before the try so that errors from reading configuration can be recorded in
            // it.
            myEx = new CommonServices.CPException.CPException();
            try
            {
                ServerSettings.ConnectionString = System.Configuration.ConfigurationManager.AppSettings["SQLSettings"];
                ServerSettings.Provider = CommonServices.Enumerations.CPDBProviderType.SQL;
                // Comparison is upper-cased, so "pso" or "Pso" also selects PSO; any other value,
                // including a missing one, gives ITD.
                if (Strings.UCase(System.Configuration.ConfigurationManager.AppSettings["CompanyProfile"]) == "PSO")
                {
                    ServerSettings.CompanyProfile = CommonServices.Enumerations.CPProfileType.PSO;
                }
                else
                {
                    ServerSettings.CompanyProfile = CommonServices.Enumerations.CPProfileType.ITD;
                }
                // Text that is not a number, or a value outside the short range such as 40000,
                // makes Conversions.ToShort throw. The catch then records the error and the three
                // field copies below are skipped.
                ServerSettings.CommandTimeOut = Conversions.ToShort(System.Configuration.ConfigurationManager.AppSettings["CommandTimeOut"]);
                Provider = ServerSettings.ProviderString;
                ConnectionString = ServerSettings.ConnectionString;
                CommandTimeout = ServerSettings.CommandTimeOut;
            }
            catch (Exception ex)
            {
                // Errors are stored rather than rethrown, so callers must check CPEx to learn that
                // construction failed. Fields assigned after the failing step keep their defaults.
                myEx.CopyError(ex);
            }
        }

        /// <summary>
        /// Takes the settings as given and reads no configuration, so Provider, ConnectionString
        /// and CommandTimeout stay unset. CreateDBAccess reads ServerSettings directly.
        /// </summary>
        public BusinessBase(CommonServices.DataTypes.CPServerSettings oServersettings)
        {
            myEx = new CommonServices.CPException.CPException();
            ServerSettings = oServersettings;
        }

        protected void SetSource(StackFrame sf)
        {
            myEx.SetSource(sf);
        }

        /// <summary>
        /// Uses the explicit DBAccess constructor only when both the connection string and the
        /// provider string are non-empty; otherwise it uses the parameterless one. Strings.Len
        /// returns 0 for null, so a null setting also picks the parameterless constructor.
        /// </summary>
        public CommonServices.DataAccess.DBAccess CreateDBAccess()
        {
            CommonServices.DataAccess.DBAccess oDB;
            if (Strings.Len(ServerSettings.ConnectionString) > 0 & Strings.Len(ServerSettings.ProviderString) > 0)
            {
                oDB = new CommonServices.DataAccess.DBAccess(ServerSettings.ConnectionString, ServerSettings.ProviderString);
            }
            else
            {
                oDB = new CommonServices.DataAccess.DBAccess();
            }
            return oDB;
        }

        /// <summary>
        /// Reads connection string, timeout and provider from app settings on every call, not from
        /// the fields the constructor set. For example, a CommandTimeOut of "45" gives 45 seconds,
        /// while "abc" or a missing key gives 30.
        /// </summary>
        public void CreateConnection()
        {
            string strConnectionString = System.Configuration.ConfigurationManager.AppSettings["SQLSettings"];
            string strCommandTimeout = System.Configuration.ConfigurationManager.AppSettings["CommandTimeOut"];
            string strProvider = System.Configuration.ConfigurationManager.AppSettings["Provider"];
            try
            {
                ConnectionString = strConnectionString;
                if (Versioned.IsNumeric(strCommandTimeout))
                {
                    CommandTimeout = Conversions.ToInteger(strCommandTimeout);
                }
                else
                {
                    CommandTimeout = 30;
                }
                Provider = strProvider;
                oDataProvider = new CommonServices.DataAccess.CPProviderFactory(strProvider);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            try
            {
                // The connection is opened here and stays open until the caller runs
                // CloseConnection.
                oConnection = oDataProvider.CreateConnection(strConnectionString);
                oConnection.Open();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Follows the same steps as the parameterless overload, but takes provider, connection
        /// string and timeout from its arguments instead of configuration.
        /// </summary>
        public void CreateConnection(string strProvider, string strConnectionString, string strCommandTimeout)
        {
            try
            {
                ConnectionString = strConnectionString;
                if (Versioned.IsNumeric(strCommandTimeout))
                {
                    CommandTimeout = Conversions.ToInteger(strCommandTimeout);
                }
                else
                {
                    CommandTimeout = 30;
                }
                if (strProvider == "")
                {
                    Provider = "SqlClient";
                }
                oDataProvider = new CommonServices.DataAccess.CPProviderFactory(strProvider);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            try
            {
                oConnection = oDataProvider.CreateConnection(strConnectionString);
                oConnection.Open();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Each step checks for null, so calling this when nothing is open, or calling it twice,
        /// does nothing. Resetting oConnection to null lets the next CreateConnection start fresh.
        /// </summary>
        public void CloseConnection()
        {
            if (oConnection != null)
            {
                oConnection.Close();
                oConnection.Dispose();
                oConnection = null;
            }
            if (oDataProvider != null)
            {
                oDataProvider = null;
            }
        }

        /// <summary>
        /// Builds only the factory, from the Provider app setting, and opens no connection.
        /// </summary>
        public virtual void CreateProvider()
        {
            string sProvider = System.Configuration.ConfigurationManager.AppSettings["Provider"];
            try
            {
                Provider = sProvider;
                oDataProvider = new CommonServices.DataAccess.CPProviderFactory(sProvider);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public virtual void CreateProvider(string sProvider)
        {
            try
            {
                // An empty name becomes SqlClient. A null argument throws on Length before this
                // check.
                if (sProvider.Length == 0)
                    sProvider = "SqlClient";
                Provider = sProvider;
                oDataProvider = new CommonServices.DataAccess.CPProviderFactory(sProvider);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Clears the factory and Provider only when a factory exists. Any open connection is left
        /// alone.
        /// </summary>
        public void CloseProvider()
        {
            try
            {
                if (oDataProvider != null)
                {
                    oDataProvider = null;
                    Provider = string.Empty;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
