/*
 * Holds process-wide Cognos settings as static properties, filled once by the static constructor
 * from application settings. Where a key is absent, the code default is kept. ContentManagerUrl
 * falls back to the server settings' CognosURL whenever no non-empty value has been set, and
 * CognosEnabled reads server settings on every get. BmtScriptPlayerPath is built from the 32-bit
 * Program Files folder. The static constructor runs before the first access to any static member,
 * so every later read sees the configured values.
 */
namespace Albezo.CommonServices.Cognos
{
    using System;
    using Albezo.CommonServices.Shared;
    using System.Configuration;

    public class CognosSettings
    {
        /// <summary>
        /// PROGRAMFILES(X86) exists on 64-bit Windows; when it is missing, the regular Program
        /// Files folder is used instead.
        /// </summary>
        private static string _baseFilePath { get; set; } = System.Environment.GetEnvironmentVariable("PROGRAMFILES(X86)") ?? System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles);

        private static string _contentManagerUrl = String.Empty;

        /// <summary>
        /// Only receives the out value of TryParse in the static constructor; Revision is the
        /// property that keeps the parsed result.
        /// </summary>
        private static Int32 _revision = 5;

		public static String Package { get; set; } = String.Empty;

        public static string UnsecuredPackage { get; set; }

        public static String SupportedLanguage { get; set; } = String.Empty;

        /// <summary>
        /// Custom Report Namespace
        /// </summary>
        public static String RenrinexNameSpace { get; set; } = "Albezo";

        public static bool CognosEnabled
        {
            get
            {
                return ServerSettingsInfo.GetServerSettingsInfo().CognosEnabled;
            }
        }

        public static string CompanyProfile { get; set; } = String.Empty;

        public static string ConnectionString { get; set; } = String.Empty;
        
        public static int Revision { get; set; } = 1;

        public static string ContentManagerUrl
        {
            set { _contentManagerUrl = value; }
            get
            {
                // The case-insensitive compare against empty means an unset or empty value defers
                // to the server settings, re-read on each get.
                if (0 == String.Compare(String.Empty, _contentManagerUrl, true))
                    return ServerSettingsInfo.GetServerSettingsInfo().CognosURL;

                return _contentManagerUrl;
            }
        }

        public static string PublishFolder
        {
            get { return "/content"; }
        }

        public static string DataSourceConnection { get; set; } = "Albezo";


        static CognosSettings()
        {
            // Unlike the Cognos keys below, these two are assigned without a null check, so a
            // missing key leaves them null rather than empty.
            CompanyProfile = ConfigurationManager.AppSettings["CompanyProfile"];
            ConnectionString = ConfigurationManager.AppSettings["SQLSettings"];
            
            
            if (ConfigurationManager.AppSettings["Cognos.Package"] != null)
            {
                Package = ConfigurationManager.AppSettings["Cognos.Package"];
            }
            if(ConfigurationManager.AppSettings["Cognos.UnsecuredPackage"] != null)
            {
                UnsecuredPackage = ConfigurationManager.AppSettings["Cognos.UnsecuredPackage"];
            }
            if (ConfigurationManager.AppSettings["Cognos.SupportedLanguage"] != null)
            {
                SupportedLanguage = ConfigurationManager.AppSettings["Cognos.SupportedLanguage"];
            }
            if (ConfigurationManager.AppSettings["Cognos.Revision"] != null)
            {
                // A numeric value is parsed, so "7" gives 7, while a non-numeric value such as
                // "abc" gives 5. If the key is absent, Revision keeps its default of 1.
                Revision = Int32.TryParse(ConfigurationManager.AppSettings["Cognos.Revision"], out _revision) ? Int32.Parse(ConfigurationManager.AppSettings["Cognos.Revision"]) : 5;
            }
            if (ConfigurationManager.AppSettings["Cognos.UDFEntities"] != null)
            {
                UDFEntities = ConfigurationManager.AppSettings["Cognos.UDFEntities"];
            }
            // This path is always built and has no config key; a base of C:\Program Files (x86)
            // gives C:\Program Files (x86)\ibm\cognos\model\bin\BmtScriptPlayer.exe.
            BmtScriptPlayerPath = String.Format("{0}\\{1}",  _baseFilePath, "ibm\\cognos\\model\\bin\\BmtScriptPlayer.exe");
            if (ConfigurationManager.AppSettings["Cognos.DataSourceConnection"] != null)
            {
                DataSourceConnection = ConfigurationManager.AppSettings["Cognos.DataSourceConnection"];
            }
            if (ConfigurationManager.AppSettings["Cognos.Dispatcher"] != null)
            {
                // The value goes through the setter, so an empty Dispatcher value still falls back
                // to the server settings URL.
                ContentManagerUrl = ConfigurationManager.AppSettings["Cognos.Dispatcher"];
            }
        }

        public static string BmtScriptPlayerPath { get; set; }

        public static String Project { get; set; }

        public static String UDFEntities { get; set; }
    }
}
