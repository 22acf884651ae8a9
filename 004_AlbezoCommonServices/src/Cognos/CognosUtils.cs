#region Using Directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Services.Protocols;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Linq;

using cognosdotnet_10_2;

using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.DataAccess;

using Ionic.Zip;
using Ionic.Zlib;
#endregion

namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// Albezo utility class to intrect with cognos.
    /// </summary>
    public partial class CognosUtils : IDisposable
    {
        #region Private 

        #region Constants

        /// <summary>
        /// The constants here are exposed through the properties below; the path constants are
        /// joined by plain concatenation rather than Path.Combine, so their leading and trailing
        /// backslashes matter.
        /// </summary>
        private const string ACTIVELANGUAGE = "en";
        /// <summary>
        /// Returned as is by DataSource.
        /// </summary>
        private const string DATASOURCE = "[].[dataSources].[Albezo]";
        private const string EXPORTNAMESPACE = "[Business Layer]";
        private const string EXTLOGFILE = "session-log.ext.xml";
        private const string KEYFILE = "key.txt";
        private const string MODELARCHIVE = "model.zip";
        private const string MODELFILE = "model.xml";
        /// <summary>
        /// Appended directly to the local application data folder, so the leading backslash
        /// supplies the separator and the trailing one lets file names be appended as they are;
        /// &lt;LocalAppData&gt; plus this plus model.xml gives the model file, and this folder is
        /// where every load, purge and compress step works.
        /// </summary>
        private const string MODELPATH = @"\Albezo\Albezo\Cognos Automation\model\";
        private const string PROJECTFILE = "Albezo.cpf";
        private const string TRANSLATIONFILE = "languages.txt";
        /// <summary>
        /// Sibling of the model folder, built with the same concatenation rule; PurgeModelArtifacts
        /// works only inside ModelPath, so nothing under this folder is purged by it.
        /// </summary>
        private const string TRANSLATIONPATH = @"\Albezo\Albezo\Cognos Automation\translation\";

        #endregion

        #region Private Members

        /// <summary>
        /// Read once when the instance is constructed; every path property concatenates onto this
        /// value, so all instances running for the same user share one model folder on disk.
        /// </summary>
        private readonly string _baseFilePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData); 

        /// <summary>
        /// The two revision-kind flags start false and are set by ExportModelRevision from the
        /// chosen key, or by ImportModelRevision from the password that worked; callers read them
        /// through BaseModelRevision and CustomModelRevision.
        /// </summary>
        private bool _baseModelRevision;
        private bool _customModelRevision;
        /// <summary>
        /// Archive passwords indexed by casting EncryptionKey to int: Private (0) picks the first
        /// entry and Public (1) the second, so the array order must match the enum values.
        /// </summary>
        private readonly string[] _encryptionKeys = { "<zip-password-private>", 
                                                        "<zip-password-public>"};
        /// <summary>
        /// Bare file names kept out of every archive; they are turned into full paths
        /// (ExcludedFiles for the top folder, a per-folder projection in CompressModel) and removed
        /// with Except, which is an exact, case-sensitive string match.
        /// </summary>
        private readonly string[] _excludedFiles = { "archive-log.xml", "IDlog.xml", "log.xml", "session-log.xml", "session-log-backup.xml", "session-log.ext.xml", "session-log-backup.ext.xml" };
        /// <summary>
        /// Stays null until UnavailableMessage first loads it.
        /// </summary>
        private string _unavailableMessage;

        /// <summary>
        /// Sequence shared by both ConstructModelNameMappingEntity overloads; each call increments
        /// it before use, so the first entity built by a new instance gets Id 1000000001 and
        /// PageContentId "1000000001".
        /// </summary>
        int iSeq = 1000000000;
        #endregion

        #endregion

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="CognosUtils" /> class.
        /// </summary>
        public CognosUtils()
        {
            // Each instance owns its own script utility; the methods that consult it (supported
            // entities, layer namespaces, new and updated UDF lists) fail with
            // NullReferenceException once Dispose has set it to null.
            ScriptUtility = new CognosScriptUtility();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets the name of the active language.
        /// </summary>
        /// <value>The name of the active language.</value>
        public string AciveLanguage
        {
            get 
            {
                return ACTIVELANGUAGE;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the handled model revision is a base revision.
        /// </summary>
        public bool BaseModelRevision
        {
            get
            {
                return _baseModelRevision;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the handled model revision is a custom revision.
        /// </summary>
        public bool CustomModelRevision
        {
            get
            {
                return _customModelRevision;
            }
        }

        /// <summary>
        /// Gets the name of the data source.
        /// </summary>
        /// <value>The name of the data source.</value>
        public string DataSource
        {
            get 
            {
                return DATASOURCE;
            }
        }

        /// <summary>
        /// Gets the name of the export namespace.
        /// </summary>
        /// <value>The name of the export namespace.</value>
        public string ExportNamespace
        {
            get 
            {
                return EXPORTNAMESPACE;
            }
        }

        /// <summary>
        /// Gets the transaction log file's file name.
        /// </summary>
        /// <value>The log file path.</value>
        public string ExtLogFile
        {
            get 
            {
                // Resolves to <model folder>\session-log.ext.xml; that name is also in
                // _excludedFiles, so this log never goes into an archive.
                return _baseFilePath + MODELPATH + EXTLOGFILE;
            }
        }

        /// <summary>
        /// Gets the model revision files key file's file name.
        /// </summary>
        /// <value>The key file path.</value>
        public string KeyFile
        {
            get 
            {
                // Written by CreateKeyFile inside the model folder and not in the exclusion list,
                // so CompressModel packs it into a custom export when it is present.
                return _baseFilePath + MODELPATH + KEYFILE;
            }
        }

        /// <summary>
        /// Gets the model file's file name.
        /// </summary>
        /// <value>The model file path.</value>
        public string ModelFile
        {
            get 
            {
                return _baseFilePath + MODELPATH + MODELFILE;
            }
        }

        /// <summary>
        /// Gets the model folder.
        /// </summary>
        /// <value>The model path.</value>
        public string ModelPath
        {
            get 
            {
                // Ends with a backslash so callers can append names directly; ExtractModelArchive
                // normalises it with Path.GetFullPath before comparing entry paths against it.
                return _baseFilePath + MODELPATH;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is logged in.
        /// </summary>
        /// <value>
        /// 	<c>true</c> if this instance is logged in; otherwise, <c>false</c>.
        /// </value>
        public bool LoggedIn { get; set; }

        /// <summary>
        /// Gets the cognos project file's file name.
        /// </summary>
        /// <value>The project file path.</value>
        public string ProjectFile
        {
            get 
            {
                // Passed to the script player as the -m argument by ExecuteModelAction.
                return _baseFilePath + MODELPATH + PROJECTFILE;
            }
        }

        /// <summary>
        /// Gets the script utility.
        /// </summary>
        /// <value>The script utility.</value>
        public CognosScriptUtility ScriptUtility { get; private set; }

        /// <summary>
        /// Gets the translation file.
        /// </summary>
        /// <value>The translation file.</value>
        public string TranslationFile
        {
            get 
            {
                // Uses the translation folder, not the model folder, so archives and purges never
                // include this file.
                return _baseFilePath + TRANSLATIONPATH + TRANSLATIONFILE;
            }
        }

        /// <summary>
        /// Gets the unavailable message.
        /// </summary>
        /// <value>The unavailable message.</value>
        public string UnavailableMessage
        {
            get
            {
                // Loaded on first read: page content id 71774 is fetched and its value cached in
                // the field; if the lookup yields null the field stays null and the next read
                // queries again.
                if (_unavailableMessage == null)
                {
                    PageContentNameValueList namevalues = PageContentNameValueList.GetStrings(new[] { "71774" });
                    _unavailableMessage = namevalues.GetPageContentValue("71774");
                }
                return _unavailableMessage;
            }
        }

        /// <summary>
        /// Gets the full paths of the files excluded from the model archive.
        /// </summary>
        private IEnumerable<string> ExcludedFiles
        {
            get
            {
                // Maps each excluded name to <model folder>\name so it matches the full paths
                // Directory.GetFiles returns for the top folder; subfolders get their own
                // projection in CompressModel.
                return _excludedFiles.Select(files => ModelPath + files);
            }
        }

        /// <summary>
        /// Gets the model archive's file name.
        /// </summary>
        private string ModelArchiveFile
        {
            get
            {
                return _baseFilePath + MODELPATH + MODELARCHIVE;
            }
        }

        #endregion

        #region Methods

        #region Public
        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            // Standard dispose pattern: the managed cleanup runs through Dispose(true), and
            // finalization is suppressed because that work is already done.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Removes the access control items from the model file and renames its package.
        /// </summary>
        /// <param name="path">The model file path.</param>
        /// <param name="packageName">Name of the package.</param>
        public static void RemoveAcl(string path, string packageName)
        {
            // Loads the whole model file; the root element's XML namespace is reused as the prefix
            // for every element lookup below.
            XElement model = XElement.Load(path);
            XNamespace prefix = model.Name.Namespace;
            // A model without a top namespace element is left untouched, because the method
            // returns before anything is saved.
            XElement rootNamespace = model.Element(prefix + "namespace");
            if (rootNamespace == null)
                return;

            // GetNamespaceHandle uses Single, so the business layer (whose English name carries a
            // leading |) and the database layer must each appear exactly once under the root
            // namespace, or InvalidOperationException is thrown before the file is written.
            XElement businessLayer = GetNamespaceHandle(rootNamespace, prefix, "|Business Layer");
            RemoveAclFromQuerySubjectDefinitions(businessLayer, prefix);

            XElement databaseLayer = GetNamespaceHandle(rootNamespace, prefix, "Database Layer");
            RemoveAclFromDatabaseLayer(databaseLayer, prefix);

            // Exactly one packages element holding exactly one package is required; every name
            // child of that package, in every locale, receives packageName.
            foreach (XElement name in model.Elements(prefix + "packages").Single().Elements(prefix + "package").Single().Elements(prefix + "name"))
            {
                name.Value = packageName;
            }

            // Overwrites the source file in place, written without indentation.
            model.Save(path, SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// Adds the model name mapping.
        /// </summary>
        /// <param name="entity">The entity.</param>
        public void AddModelNameMapping(UDFEntity entity)
        {
            // Writes the mapping row for a UDF query item and, for code-type items, a second row
            // for its Id companion, both through one connection.
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(1024);
                    sbSql.Append(" INSERT INTO Cognos_ModelNameMapping (Type, Namespace, ");
                    sbSql.Append("  Name, SearchPath, UDF, PageContentId, CustomCaption, Caption, Modified, AddedInRevision, ModifiedInRevision, BillingOfficeId, CreatedOn, UpdatedOn, Deleted, DataType  ) ");
                    // Placeholders are positional: the literal 1 fills Modified and the literal 0
                    // fills Deleted, so the fourteen parameters below must follow the order of the
                    // remaining columns exactly.
                    sbSql.Append("VALUES( ?, ?, ?, ?, ?, ?, ?, ?, 1, ?, ?, ?, ?,  ?, 0, ?)");

                    // Namespace is the entity name plus s (Project gives Projects); Name and
                    // SearchPath carry the billing office id prefix only for Engagement. An empty
                    // PCID stores 0 and any other value goes through int.Parse, so a non-numeric
                    // PCID throws FormatException; DateTime.MinValue dates are swapped for
                    // CognosGlobal.MinDateTime before being sent.
                    ArrayList inputs = new ArrayList
							{
								new CPDBParameter("@Type", DbType.String, "queryItem"),
								new CPDBParameter("@Namespace", DbType.String, string.Format(CultureInfo.InvariantCulture,"{0}s", entity.Entity)),
								new CPDBParameter("@Name", DbType.String, string.Format(CultureInfo.InvariantCulture, "{0}", GetModelNameMappingItemName(entity))),
								new CPDBParameter("@SearchPath", DbType.String, ConstructSearchPath(entity)),
								new CPDBParameter("@UDF", DbType.Boolean, true),
								new CPDBParameter("@PageContentId", DbType.Int32, string.Equals(entity.PCID, string.Empty) ? 0 : int.Parse(entity.PCID)),
								new CPDBParameter("@CustomCaption", DbType.Boolean, entity.bCustomCaption),
								new CPDBParameter("@Caption", DbType.String, entity.Caption),
								new CPDBParameter("@AddedInRevision", DbType.Int32, entity.AddedInRevision),
								new CPDBParameter("@ModifiedInRevision", DbType.Int32, entity.ModifiedInRevision),
								new CPDBParameter("@BillingOfficeId", DbType.Guid, entity.BillingOfficeId),
								new CPDBParameter("@CreatedOn", DbType.DateTime, entity.CreatedOn == DateTime.MinValue ? CognosGlobal.MinDateTime : entity.CreatedOn),
								new CPDBParameter("@UpdatedOn", DbType.DateTime,  entity.UpdatedOn == DateTime.MinValue ? CognosGlobal.MinDateTime : entity.UpdatedOn),
								new CPDBParameter("@DataType", DbType.String, entity.UDFType.ToString())
							};
                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);

                    // The same builder and parameter list are cleared and reused for the optional
                    // second insert.
                    inputs.Clear();
                    // Code items are recognised by prefix, either <Entity>Code or
                    // <BillingOffice>_<Entity>Code; for example Entity Project with ItemName
                    // ProjectCode1 qualifies and also gets a row named ProjectCode1Id whose search
                    // path ends in [ProjectCode1Id].
                    if (entity.ItemName.StartsWith(string.Format(CultureInfo.InvariantCulture, "{0}Code", entity.Entity)) ||
                        entity.ItemName.StartsWith(string.Format(CultureInfo.InvariantCulture, "{0}_{1}Code", entity.BillingOffice, entity.Entity)))
                    {
                        sbSql.Clear();
                        sbSql.Append(" INSERT INTO Cognos_ModelNameMapping (Type, Namespace, ");
                        sbSql.Append("  Name, SearchPath, UDF, PageContentId, CustomCaption, Caption, Modified, AddedInRevision, ModifiedInRevision, BillingOfficeId, CreatedOn, UpdatedOn, Deleted, DataType  ) ");
                        sbSql.Append("VALUES(?, ?, ?, ?, ?, ?, ?, ?, 1, ?, ?, ?, ?, ?, 0, ?)");

                        inputs.Add(new CPDBParameter("@Type", DbType.String, "queryItem"));
                        inputs.Add(new CPDBParameter("@Namespace", DbType.String, string.Format(CultureInfo.InvariantCulture, "{0}s", entity.Entity)));
                        inputs.Add(new CPDBParameter("@Name", DbType.String, string.Format(CultureInfo.InvariantCulture, "{0}Id", GetModelNameMappingItemName(entity))));
                        inputs.Add(new CPDBParameter("@SearchPath", DbType.String, ConstructSearchPath(entity, "Id")));
                        inputs.Add(new CPDBParameter("@UDF", DbType.Boolean, true));
                        // The companion row carries no page content and no custom caption, and its
                        // caption is the raw item name rather than entity.Caption.
                        inputs.Add(new CPDBParameter("@PageContentId", DbType.Int32, 0));
                        inputs.Add(new CPDBParameter("@CustomCaption", DbType.Boolean, false));
                        inputs.Add(new CPDBParameter("@Caption", DbType.String, entity.ItemName));
                        inputs.Add(new CPDBParameter("@AddedInRevision", DbType.Int32, entity.AddedInRevision));
                        inputs.Add(new CPDBParameter("@ModifiedInRevision", DbType.Int32, entity.ModifiedInRevision));
                        inputs.Add(new CPDBParameter("@BillingOfficeId", DbType.Guid, entity.BillingOfficeId));
                        inputs.Add(new CPDBParameter("@CreatedOn", DbType.DateTime, entity.CreatedOn == DateTime.MinValue ? CognosGlobal.MinDateTime : entity.CreatedOn));
                        inputs.Add(new CPDBParameter("@UpdatedOn", DbType.DateTime, entity.UpdatedOn == DateTime.MinValue ? CognosGlobal.MinDateTime : entity.UpdatedOn));
                        inputs.Add(new CPDBParameter("@DataType", DbType.String, entity.UDFType.ToString()));
                        dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                    }
                }
            }
            catch (Exception exp)
            {
                // The error is logged first and then rethrown, so callers still see the failure.
                CognosGlobal.RaiseErrorToEventLog(exp);
                throw exp;
            }
        }

        /// <summary>
        /// Adds the UDF items.
        /// </summary>
        /// <param name="udfEntity">The udf entity.</param>
        public void AddUDFItems(UDFEntity udfEntity)
        {
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(1024);
                    sbSql.Append(" INSERT INTO Cognos_MigratedUDF (BillingOfficeId, BillingOffice, Entity, ItemName, ");
                    sbSql.Append("  FieldFormat, Caption, Multiple,EntityBased, UnUsed, UDFProperties,bCustomCaption, PageContentId, AddedInRevision, Modified, ModifiedInRevision, CreatedOn, UpdatedOn, Deleted ) ");
                    // Fifteen single placeholders plus two more give the seventeen parameters
                    // below, bound in column order; the trailing literal 0 fills Deleted.
                    sbSql.Append("VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?, ?, ?, 0)");

                    // FieldFormat receives UDFType as an Int32 (the mapping table stores its
                    // ToString name instead), UnUsed is fed from Hidden, and Modified starts
                    // false; PCID and dates follow the same rules as in AddModelNameMapping.
                    ArrayList inputs = new ArrayList
							{
								new CPDBParameter("@BillingOfficeId", DbType.Guid, udfEntity.BillingOfficeId),
								new CPDBParameter("@BillingOffice", DbType.String, udfEntity.BillingOffice),
								new CPDBParameter("@Entity", DbType.String, udfEntity.Entity),
								new CPDBParameter("@ItemName", DbType.String, udfEntity.ItemName),
								new CPDBParameter("@FieldFormat", DbType.Int32, udfEntity.UDFType),
								new CPDBParameter("@Caption", DbType.String, udfEntity.Caption),
								new CPDBParameter("@Multiple", DbType.Boolean, udfEntity.Multiple),
								new CPDBParameter("@EntityBased", DbType.Boolean, udfEntity.EntityBased),
								new CPDBParameter("@UnUsed", DbType.Boolean, udfEntity.Hidden),
								new CPDBParameter("@UDFProperties", DbType.Int32, udfEntity.UDFProperties),
								new CPDBParameter("@bCustomCaption", DbType.Boolean, udfEntity.bCustomCaption),
								new CPDBParameter("@PageContentId", DbType.Int32, string.Equals(udfEntity.PCID, string.Empty) ? 0 : int.Parse(udfEntity.PCID)),
								new CPDBParameter("@AddedInRevision", DbType.Int32, udfEntity.AddedInRevision),
								new CPDBParameter("@Modified", DbType.Boolean, false),
								new CPDBParameter("@ModifiedInRevision", DbType.Int32, udfEntity.ModifiedInRevision),
								new CPDBParameter("@CreatedOn", DbType.DateTime, udfEntity.CreatedOn == DateTime.MinValue ? CognosGlobal.MinDateTime : udfEntity.CreatedOn),
								new CPDBParameter("@UpdatedOn", DbType.DateTime, udfEntity.UpdatedOn == DateTime.MinValue ? CognosGlobal.MinDateTime : udfEntity.UpdatedOn)
							};

                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
                throw exp;
            }
        }

        /// <summary>
        /// Bs the has base model.
        /// </summary>
        /// <returns></returns>
        public bool bHasBaseModel()
        {
            StringBuilder sbSql = new StringBuilder(256);
            sbSql.Append(" SELECT * FROM cognos_model m WITH (NOLOCK) ");
            // Existence check across every version: any live row flagged BaseVersion counts;
            // HasModelBaseVersion is the variant restricted to the current version.
            sbSql.Append(" WHERE m.baseversion = 0x01 AND m.Deleted = 0x00 ");

            bool data = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    using (IDataReader dataReader = dal.ExecuteReader(sbSql.ToString()))
                    {
                        // Only the first row matters; the loop stops after one read.
                        while (dataReader.Read())
                        {
                            data = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                // Database errors are logged and reported as false, so a failed query looks the
                // same as having no base model.
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
            return data;
        }

        /// <summary>
        /// Bs the has delta PCI ds.
        /// </summary>
        /// <returns></returns>
        public bool bHasDeltaPCIDs()
        {
            // True when any live mapping row still carries Modified = 1, that is a change
            // UpdateModelNameMappingModifiedFlag has not yet cleared.
            StringBuilder sbSql = new StringBuilder(256);
            sbSql.Append(" SELECT * FROM cognos_modelnamemapping cm WITH (NOLOCK) ");
            sbSql.Append(" WHERE cm.Modified = 0x01 AND cm.Deleted = 0x00 ");

            bool data = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    using (IDataReader dataReader = dal.ExecuteReader(sbSql.ToString()))
                    {
                        while (dataReader.Read())
                        {
                            data = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
            return data;
        }

        /// <summary>
        /// Bs the has delta static UDF PCI ds.
        /// </summary>
        /// <returns></returns>
        public bool bHasDeltaStaticUDFPCIDs()
        {
            StringBuilder sbSql = new StringBuilder(256);
            // Any row returned by the Cognos_FT_getupdatedstaticudfs table function means there
            // are static UDF changes.
            sbSql.Append(" SELECT * FROM Cognos_FT_getupdatedstaticudfs() ");

            bool data = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    using (IDataReader dataReader = dal.ExecuteReader(sbSql.ToString()))
                    {
                        while (dataReader.Read())
                        {
                            data = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
            return data;
        }

        /// <summary>
        /// Bs the has delta UDFs.
        /// </summary>
        /// <returns></returns>
        public bool bHasDeltaUDFs()
        {
            // Both lists are loaded in full and each is filtered to the supported entities; the
            // result is true if either filtered list is non-empty. There is no try/catch here, so
            // script utility or database errors reach the caller.
            List<UDFEntity> newUdfList = ScriptUtility.GetNewUDFsFromDB();
            List<UDFEntity> updatedUdfList = ScriptUtility.GetUpdatedUDFsFromDB();
            List<string> entitylists = ScriptUtility.GetSupportedUDFEntities();
            return (from entity in newUdfList
                    where entitylists.Contains(entity.Entity)
                    select entity).Count() > 0 || (from entity in updatedUdfList where entitylists.Contains(entity.Entity) select entity).Count() > 0;
        }

        /// <summary>
        /// Writes the key file of an exported model revision.
        /// </summary>
        /// <param name="revision">The revision.</param>
        public void CreateKeyFile(int revision)
        {
            // Builds the custom-export key: the text is the registration key followed by the
            // revision number (key k and revision 7 give k7), and the file holds only the decimal
            // string.GetHashCode of that text.
            string serverName = string.Empty;
            string registrationKey = string.Empty;
            Tuple<string, string> keySource = GetExportKeySource();
            // When the registration row cannot be read, both parts stay empty and only the
            // revision digits are hashed.
            if (keySource != null)
            {
                serverName = keySource.Item1;
                registrationKey = keySource.Item2;
            }

            // FileMode.Create replaces an older key file; it lives in the model folder, so it must
            // be written before CompressModel runs for it to be packed.
            using (StreamWriter oStreamWriter = new StreamWriter(new FileStream(KeyFile, FileMode.Create), Encoding.UTF8))
            {
                oStreamWriter.Write(string.Format("{0}{1}", registrationKey, revision.ToString()).GetHashCode().ToString());
            }
        }

        /// <summary>
        /// Deletes all udfs.
        /// </summary>
        /// <returns></returns>
        public bool DeleteAllUdfs()
        {
            // The returned flag is true only if the batch yields a readable row; errors are logged
            // and rethrown.
            bool bReturn = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    // One batch with two statements: all Cognos_MigratedUDF rows and all UDF rows
                    // of the mapping table are physically deleted, unlike the Deleted-flag updates
                    // used elsewhere.
                    const string sbSql = "DELETE FROM cognos_MigratedUDF DELETE FROM cognos_modelnamemapping WHERE udf = 0x01 ";

                    using (IDataReader dataReader = dal.ExecuteReader(sbSql))
                    {
                        while (dataReader.Read())
                        {
                            bReturn = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
                throw exp;
            }
            return bReturn;
        }

        /// <summary>
        /// Deletes from model name mapping.
        /// </summary>
        /// <param name="udfEntity">The udf entity.</param>
        public void DeleteModelNameMapping(UDFEntity udfEntity)
        {
            // Soft-deletes the live mapping row whose search path matches the entity; there is no
            // try/catch, so database errors reach the caller.
            using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
            {
                StringBuilder sbSql = new StringBuilder(1024);
                sbSql.Append(" UPDATE cognos_modelnamemapping SET Deleted = 0x01, UpdatedOn = GetDate() ");
                sbSql.Append(" WHERE SearchPath = ? AND Deleted = 0x00 ");

                ArrayList inputs = new ArrayList { new CPDBParameter("@SearchPath", DbType.String, ConstructSearchPath(udfEntity)) };
                dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);

                //Reomve _Id also if exists
                Regex rx = new Regex(string.Format(CultureInfo.InvariantCulture,"{0}Code\\d+Id$", udfEntity.Entity), RegexOptions.IgnoreCase);
                // The pattern <Entity>Code, digits, Id at the end (case-insensitive) tells whether
                // the item is itself an Id companion: for ItemName ProjectCode2 it does not match,
                // so the companion path ending [ProjectCode2Id] is soft-deleted as well; for
                // ProjectCode2Id it matches and nothing more happens.
                Match m = rx.Match(udfEntity.ItemName);
                if (!m.Success)
                {
                    sbSql.Clear();
                    inputs.Clear();
                    sbSql.Append(" UPDATE cognos_modelnamemapping SET Deleted = 0x01, UpdatedOn = GetDate() ");
                    sbSql.Append(" WHERE SearchPath = ? AND Deleted = 0x00 ");

                    inputs.Add(new CPDBParameter("@SearchPath", DbType.String, ConstructSearchPath(udfEntity, "Id")));
                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                }
            }
        }

        /// <summary>
        /// Deletes the revision udfs.
        /// </summary>
        /// <param name="revisionId">The revision id.</param>
        /// <returns></returns>
        public bool DeleteRevisionUdfs(int revisionId)
        {
            // Rolls the tables back to a revision; errors are logged and rethrown here, while the
            // overload below logs and swallows them.
            bool bRetun = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(256);

                    // One named parameter is referenced by every statement of the batch.
                    ArrayList inputs = new ArrayList {new CPDBParameter("@AddedInRevision", DbType.Int32, revisionId)};

                    // The statements run in order and the Modified updates touch only live rows,
                    // so rows just soft-deleted are not flagged. With revisionId 5: UDFs and UDF
                    // mappings with AddedInRevision 5 or more are deleted, Cognos_Model rows with
                    // Id 6 or more are deleted while 5 stays, and rows with ModifiedInRevision 5
                    // or more are marked Modified.
                    sbSql.Append(" UPDATE cognos_MigratedUDF SET Deleted = 0x01, UpdatedOn = GetDate()  WHERE AddedInRevision >= @AddedInRevision AND Deleted = 0x00 ");
                    sbSql.Append(" UPDATE cognos_modelnamemapping SET Deleted = 0x01, UpdatedOn = GetDate()  WHERE udf = 0x01 AND AddedInRevision >= @AddedInRevision AND Deleted = 0x00 ");
                    sbSql.Append(" UPDATE cognos_Model SET Deleted = 0x01, UpdatedOn = GetDate()  WHERE Id > @AddedInRevision ");
                    sbSql.Append(" UPDATE cognos_modelnamemapping SET Modified = 0x01 WHERE ModifiedInRevision >= @AddedInRevision AND Deleted = 0x00");
                    sbSql.Append(" UPDATE cognos_MigratedUDF SET Modified = 0x01 WHERE ModifiedInRevision >= @AddedInRevision AND Deleted = 0x00");

                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
                throw exp;
            }
            return bRetun;
        }

        /// <summary>
        /// Deletes the revision udfs.
        /// </summary>
        /// <param name="revisionId">The revision id.</param>
        /// <param name="publishedOn">The published on.</param>
        /// <returns></returns>
        public bool DeleteRevisionUdfs(int revisionId, DateTime publishedOn)
        {
            // Same rollback as the overload above, guarded so revision ids of zero or less do
            // nothing; failures are logged and not rethrown.
            bool bRetun = false;
            try
            {
                if (revisionId > 0)
                {
                    using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                    {
                        StringBuilder sbSql = new StringBuilder(256);

                        ArrayList inputs = new ArrayList { new CPDBParameter("@AddedInRevision", DbType.Int32, revisionId) };

                        sbSql.Append(" UPDATE cognos_MigratedUDF SET Deleted = 0x01, UpdatedOn = GetDate()  WHERE AddedInRevision >= @AddedInRevision AND Deleted = 0x00 ");
                        sbSql.Append(" UPDATE cognos_modelnamemapping SET Deleted = 0x01, UpdatedOn = GetDate()  WHERE udf = 0x01 AND AddedInRevision >= @AddedInRevision AND Deleted = 0x00 ");
                        sbSql.Append(" UPDATE cognos_Model SET Deleted = 0x01, UpdatedOn = GetDate()  WHERE Id > @AddedInRevision");
                        sbSql.Append(" UPDATE cognos_modelnamemapping SET Modified = 0x01 WHERE ModifiedInRevision >= @AddedInRevision AND Deleted = 0x00");
                        sbSql.Append(" UPDATE cognos_MigratedUDF SET Modified = 0x01 WHERE ModifiedInRevision >= @AddedInRevision AND Deleted = 0x00 ");

                        // Extra step: live UDF mapping rows changed strictly after the revision
                        // are flagged Modified.
                        sbSql.Append(" UPDATE cognos_modelnamemapping SET Modified = 0x01 WHERE udf = 0x01 AND ModifiedInRevision > @AddedInRevision AND Deleted = 0x00 ");

                        dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                    }
                }
            }
            catch (Exception exp)
            {
                bRetun = false;
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
            return bRetun;
        }

        /// <summary>
        /// Deletes the UDF items.
        /// </summary>
        /// <param name="udfEntity">The udf entity.</param>
        public void DeleteUDFItems(UDFEntity udfEntity)
        {
            // Physical delete of the live migrated UDF row identified by billing office, entity
            // and item name; mapping rows are left alone here, DeleteModelNameMapping handles
            // them.
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(1024);
                    sbSql.Append(" DELETE FROM Cognos_MigratedUDF ");
                    sbSql.Append(" WHERE BillingOfficeId = ? ");
                    sbSql.Append(" AND Entity = ? ");
                    sbSql.Append(" AND ItemName = ? ");
                    sbSql.Append(" AND Deleted = 0x00 ");

                    ArrayList inputs = new ArrayList
							{
								new CPDBParameter("@BillingOfficeId", DbType.Guid, udfEntity.BillingOfficeId),
								new CPDBParameter("@Entity", DbType.String, udfEntity.Entity),
								new CPDBParameter("@ItemName", DbType.String, udfEntity.ItemName)
							};

                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
                throw exp;
            }
        }

        /// <summary>
        /// Executes the model action.
        /// </summary>
        /// <param name="transaction">The transaction.</param>
        /// <param name="dataHandler">The data handler.</param>
        /// <param name="exitHandler">The exit handler.</param>
        /// <param name="bWriteLog">if set to <c>true</c> [b write log].</param>
        /// <exception cref="System.ArgumentNullException"></exception>
        public void ExecuteModelAction(XElement transaction, DataReceivedEventHandler dataHandler, EventHandler exitHandler, bool bWriteLog = false)
        {
            // A null transaction and one without child elements are both rejected with
            // ArgumentNullException.
            if (transaction == null || !transaction.HasElements)
                throw new ArgumentNullException();

            string sTranXml = ScriptUtility.ConvertXElementToString(transaction);

            // The log folder sits next to the model folder and is created on demand below.
            string sLogFolder = _baseFilePath + @"\Albezo\Albezo\Cognos Automation\Logs";
            string sTranXmlFile = string.Format(CultureInfo.InvariantCulture, "{0}\\{1}", sLogFolder, "transaction.xml");

            // Format slots: {0} project file, {1} transaction file, {2} session id, {3} either -z
            // or nothing; with bWriteLog false the command line ends in -h  -w, with true in -h -z
            // -w.
            string bmtArgs = " -m \"{0}\" -a \"{1}\" -u {2}  -s Albezo -h {3} -w ";

            if (!Directory.Exists(sLogFolder))
                Directory.CreateDirectory(sLogFolder);

            // transaction.xml is overwritten on every call; the XML declaration is written by hand
            // in front of the serialized element, and Encoding.UTF8 also emits a byte order mark.
            using (StreamWriter oStreamWriter = new StreamWriter(new FileStream(sTranXmlFile, FileMode.Create), Encoding.UTF8))
            {
                oStreamWriter.Write("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
                oStreamWriter.Write(sTranXml);
            }

            // The session is renewed through a separate instance before the player starts; only a
            // successful login replaces CognosGlobal.SessionId, otherwise the previous id is
            // passed on.
            string sSessionId = CognosGlobal.SessionId;

            using (CognosUtils cognosUtils = new CognosUtils())
            {
                //Re-start the session
                if (cognosUtils.LoginUser(CognosGlobal.ResourceId, string.Empty, ref sSessionId))
                {
                    CognosGlobal.SessionId = sSessionId;
                }
            }

            using (Process process = new Process())
            {
                // Configure the process using the StartInfo properties
                process.StartInfo.FileName = CognosSettings.BmtScriptPlayerPath;
                // The session id read here is the one that may just have been renewed above.
                process.StartInfo.Arguments = string.Format(CultureInfo.InvariantCulture, bmtArgs, ProjectFile, sTranXmlFile, CognosGlobal.SessionId, bWriteLog ? "-z" : string.Empty);
                process.StartInfo.UseShellExecute = false;
                process.StartInfo.CreateNoWindow = true;
                // Redirected output is required for OutputDataReceived, and EnableRaisingEvents is
                // required for Exited to fire.
                process.StartInfo.RedirectStandardOutput = true;
                process.EnableRaisingEvents = true;

                if (dataHandler != null)
                    process.OutputDataReceived += dataHandler;

                if (exitHandler != null)
                    process.Exited += exitHandler;

                process.Start();

                // Asynchronous reading can start only after Start; the handlers run on pool
                // threads while this thread blocks in WaitForExit until the player ends.
                process.BeginOutputReadLine();
                process.WaitForExit();
            }
        }

        /// <summary>
        /// Exports the model revision into an encrypted archive.
        /// </summary>
        /// <param name="revisionId">The revision id.</param>
        /// <param name="filePath">The archive file path.</param>
        /// <param name="encryptionKey">The encryption key.</param>
        /// <returns></returns>
        public bool ExportModelRevision(int revisionId, string filePath = "", EncryptionKey encryptionKey = EncryptionKey.Private)
        {
            bool bExported = false;

            // The key choice also records the revision kind: Private marks a base export, Public a
            // custom one.
            if (encryptionKey == EncryptionKey.Private)
                _baseModelRevision = true;
            else
                _customModelRevision = true;

            // The revision is extracted into the model folder first; when no live row has this id,
            // nothing is written to filePath.
            if (GetSpecificModelRevision(revisionId))
            {
                // Only custom exports get the key file, and it has to exist before compression so
                // it is packed with the model.
                if (_customModelRevision)
                    CreateKeyFile(revisionId);

                // CompressModel packs the folder and empties it; if it fails it returns null and
                // File.WriteAllBytes throws ArgumentNullException, and the default empty filePath
                // is rejected by File.WriteAllBytes as well.
                File.WriteAllBytes(filePath, CompressModel(encryptionKey));
            }

            // The folder is purged again whether or not the revision was found, and true is
            // returned whenever this point is reached.
            PurgeModelArtifacts();
            bExported = true;

            return bExported;
        }

        /// <summary>
        /// Loads the base model revision into the model folder.
        /// </summary>
        /// <returns></returns>
        public bool GetBaseModelRevision()
        {
            // When several live base rows exist, ExecuteScalar takes the model of whichever row
            // the server returns first, since the query has no ORDER BY.
            const string sbSql = "SELECT m.Model FROM Cognos_Model m WITH (NOLOCK) WHERE m.BaseVersion = 0x1 AND m.Deleted = 0x0 ";
            return GetModelRevision(sbSql);
        }

        /// <summary>
        /// Gets the cognos dashboards.
        /// </summary>
        /// <param name="sno">The sno.</param>
        /// <param name="resourceId">The resource id.</param>
        /// <returns></returns>
        [CLSCompliant(false)]
        public baseClass[] GetCognosDashboards(Guid sno, Guid resourceId)
        {
            // Cache lookup per resource id. On a miss, a content manager session is opened for
            // sno, every dashboard under /content is queried with its storeID and defaultName, and
            // the session is logged off; this method reads the cache but does not write to it.
            baseClass[] baseClass = MemCache<baseClass[]>.CacheGet(CacheKeys.AccesibleDashboards + Convert.ToString(resourceId), CacheRegion.Cognos, false, CacheSerializer.Default);
            if (baseClass == null)
            {
                using (var contentmanagerService1 = GetContentManagerService1(sno))
                {
                    var contentmanagerPropEnum = new[] { propEnum.storeID, propEnum.defaultName };
                    var searchPathMultipleObject = new searchPathMultipleObject() { Value = "/content//dashboard" };
                    baseClass = contentmanagerService1.query(searchPathMultipleObject, contentmanagerPropEnum, null, new queryOptions());
                    contentmanagerService1.logoff();
                }
            }

            return baseClass;
        }

        /// <summary>
        /// Imports the cognos reports.
        /// </summary>
        /// <param name="resourceId">The resource id.</param>
        /// <param name="forAdmin">if set to <c>true</c> [for admin].</param>
        /// <param name="sno">The sno.</param>
        /// <returns></returns>
        public string GetCognosReports(Guid resourceId, bool forAdmin, Guid sno)
        {
            return ImportCognosReports(sno, resourceId, forAdmin);
        }

        /// <summary>
        /// Gets the content manager service1.
        /// </summary>
        /// <param name="sno">The sno.</param>
        /// <returns></returns>
        [CLSCompliant(false)]
        public contentManagerService1 GetContentManagerService1(Guid sno)
        {
            // Creates and logs on a content manager client for the given sno; the caller owns the
            // returned object and must log off and dispose it, as GetCognosDashboards does.
            contentManagerService1 contentmanagerservice = new contentManagerService1();
            try
            {
                contentmanagerservice.Url = CognosSettings.ContentManagerUrl;
                xmlEncodedXML xmlEncodedXml = new xmlEncodedXML();
                // Credential XML with a fixed namespace name and the sno in upper case as user
                // name; no password element is sent.
                xmlEncodedXml.Value = new XElement("credential", new XElement("namespace", "Albezo"), new XElement("username", sno.ToString().ToUpper())).ToString();

                contentmanagerservice.logon(xmlEncodedXml, null);
                // Set only after logon succeeded; a failed logon leaves it unchanged.
                LoggedIn = true;
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
                // throw; rethrows with the stack trace intact after logging.
                throw;
            }

            return contentmanagerservice;
        }

        /// <summary>
        /// Gets the CP reports.
        /// </summary>
        /// <param name="resourceId">The resource id.</param>
        /// <param name="isIe">The is ie.</param>
        /// <param name="sessionId">The session id.</param>
        /// <returns></returns>
        public DataTable GetCPReports(Guid resourceId, bool isIe, Guid sessionId)
        {
            // Cache-aside read: a cached table for the resource is returned as is; otherwise the
            // reports are fetched and stored under the same key with the XML serializer before
            // being returned.
            string cacheKey = CacheKeys.AccesibleReports + Convert.ToString(resourceId);

            DataTable lst = MemCache<DataTable>.CacheGet(cacheKey, CacheRegion.Cognos, false, CacheSerializer.Xml);

            if (lst != null)
                return lst;

            lst = GetReports(resourceId, isIe, sessionId);

            MemCacheExtension.CachePut(lst, cacheKey, CacheRegion.Cognos, null, false, false, CacheSerializer.Xml);

            return lst;
        }

        /// <summary>
        /// Gets the server name and registration key used to sign exported model revisions.
        /// </summary>
        /// <returns></returns>
        public Tuple<string, string> GetExportKeySource()
        {
            // Reads the server name and the registration key; only the first row is used, and the
            // key column is read as a Guid and turned into its string form.
            const string sbSql = "SELECT @@SERVERNAME AS servername, registrationkey FROM registration  WITH (NOLOCK) ";
            Tuple<string, string> keySource = null;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    using (IDataReader dataReader = dal.ExecuteReader(sbSql))
                    {
                        if (dataReader.Read())
                        {
                            // GetGuid throws on a NULL or non-uniqueidentifier key; that exception
                            // is logged and null is returned, which CreateKeyFile treats as empty
                            // parts.
                            keySource = new Tuple<string, string>(dataReader.GetString(0), dataReader.GetGuid(1).ToString());
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
                return keySource;
            }
            return keySource;
        }

        /// <summary>
        /// Loads the latest model revision into the model folder.
        /// </summary>
        /// <returns></returns>
        public bool GetLatestModelRevision()
        {
            // Latest means the highest Id among live rows across all versions, unlike
            // GetModelRecentHistory, which looks only at the current version.
            const string sbSql = "SELECT TOP 1 m.Model FROM Cognos_Model m WITH (NOLOCK) WHERE m.Deleted = 0x0 ORDER BY m.Id DESC";
            return GetModelRevision(sbSql);
        }

        /// <summary>
        /// Gets the model history.
        /// </summary>
        /// <returns></returns>
        public DataTable GetModelHistory()
        {
            StringBuilder sbSql = new StringBuilder(256);
            sbSql.Append(" SELECT cm.Id, cm.[Version], cm.BaseVersion, cm.Comments, cm.PublishedOn, r.FullName as Name, cm.Imported ");
            sbSql.Append(" FROM Cognos_Model cm WITH (NOLOCK) ");
            // Inner join: revisions whose PublishedBy has no Resources row are left out of the
            // history.
            sbSql.Append(" INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = cm.PublishedBy ");
            sbSql.Append(" WHERE cm.deleted = 0x0 ");
            sbSql.Append(" ORDER BY [Version] ASC, Id ASC ");

            DataTable history = null;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    using (DataSet ds = dal.ExecuteDataSet(sbSql.ToString(), null, CommandType.Text))
                    {
                        if (ds != null && ds.Tables.Count == 1)
                        {
                            // Copy detaches the table from the DataSet that the using block
                            // disposes; errors return null without being logged.
                            history = ds.Tables[0].Copy();
                        }
                    }
                }
            }
            catch (Exception)
            {
                return history;
            }
            return history;
        }

        /// <summary>
        /// Gets the publish date of the latest model revision.
        /// </summary>
        /// <returns></returns>
        public DateTime GetModelLatestPublishedOn()
        {
            // Relies on GetModelRecentHistory ordering by Id descending and on column 4 being
            // PublishedOn; DateTime.MinValue means no revision for the current version or a failed
            // query.
            DateTime publishedOn = DateTime.MinValue;
            DataTable history = GetModelRecentHistory();
            if (history != null && history.Rows.Count > 0)
            {
                // Field<DateTime> throws if PublishedOn is NULL on the newest row.
                publishedOn = history.Rows[0].Field<DateTime>(4);
                history.Dispose();
            }
            return publishedOn;
        }

        /// <summary>
        /// Gets the id of the latest model revision.
        /// </summary>
        /// <returns></returns>
        public int GetModelLatestRevisionId()
        {
            // Same source as above, reading column 0 (Id); 0 means nothing was found or the query
            // failed.
            int revisionId = 0;
            DataTable history = GetModelRecentHistory();
            if (history != null && history.Rows.Count > 0)
            {
                revisionId = history.Rows[0].Field<int>(0);
                history.Dispose();
            }
            return revisionId;
        }

        /// <summary>
        /// Gets the model revisions of the current version.
        /// </summary>
        /// <returns></returns>
        public DataTable GetModelRecentHistory()
        {
            // Only revisions of the current version, newest first; the column order is fixed
            // because GetModelLatestPublishedOn and GetModelLatestRevisionId read columns by
            // index.
            const string sbSql = "SELECT m.Id, m.[Version], m.BaseVersion, m.Comments, m.PublishedOn FROM Cognos_Model m  WITH (NOLOCK) INNER JOIN [Version] v ON m.Version = v.CurrentVersion WHERE m.Deleted = 0x0 ORDER BY Id DESC";
            DataTable history = null;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    using (DataSet ds = dal.ExecuteDataSet(sbSql, null, CommandType.Text))
                    {
                        if (ds != null && ds.Tables.Count == 1)
                        {
                            history = ds.Tables[0].Copy();
                        }
                    }
                }
            }
            catch (Exception)
            {
                return history;
            }
            return history;
        }

        /// <summary>
        /// Gets the report parameters.
        /// </summary>
        /// <param name="reportPathString">The report path string.</param>
        /// <returns></returns>
        /// <exception cref="System.ArgumentNullException"></exception>
        [CLSCompliant(false)]
        public baseParameter[] getReportParameters(string reportPathString)
        {
            // Null or empty paths throw ArgumentNullException before any service call.
            if (string.IsNullOrEmpty(reportPathString))
            {
                throw new ArgumentNullException();
            }
            baseParameter[] Parameters = new baseParameter[0];
            var searchPathSingleObject = new searchPathSingleObject() { Value = reportPathString };
            // getParameters may answer before the work is done; the loop then calls wait on the
            // primary request until the status is complete, and no other status ends it.
            asynchReply asynchReply = CognosGlobal.ReportService.getParameters(searchPathSingleObject, new parameterValue[0], new option[0]);

            if (!asynchReply.status.Equals(asynchReplyStatusEnum.complete))
            {
                while (!asynchReply.status.Equals(asynchReplyStatusEnum.complete))
                {
                    asynchReply = CognosGlobal.ReportService.wait(asynchReply.primaryRequest, new parameterValue[0], new option[0]);
                }

            }

            // If several details carry parameters the last one wins; with none, the empty array
            // created above is returned.
            for (int i = 0; i < asynchReply.details.Length; i++)
            {
                asynchDetailParameters asynchDetailParameters = asynchReply.details[i] as asynchDetailParameters;
                if (asynchDetailParameters != null)
                {
                    Parameters = asynchDetailParameters.parameters;
                }
            }

            return Parameters;
        }
        /// <summary>
        /// Gets the UDF search path.
        /// </summary>
        /// <param name="node">The node.</param>
        /// <param name="nodeName">Name of the node.</param>
        /// <param name="defaultNamespace">The default namespace.</param>
        /// <returns></returns>
        public string GetSearchPath(XElement node, string nodeName, string defaultNamespace)
        {
            // Builds a bracketed search path by climbing from a name element: each step moves from
            // the name's owner to the owner's parent and takes that element's en-zw name, until
            // the owner is a namespace element; the stack then reverses the names. Example:
            // namespace |Projects > querySubject |Project > queryItem ProjectCode1 gives
            // [|Projects].[|Project].[ProjectCode1].
            StringBuilder sbSearchPath = new StringBuilder(256);
            Stack<string> stSearchPath = new Stack<string>();
            stSearchPath.Push(nodeName);

            while (string.Compare(node.Parent.Name.LocalName, "namespace", true) != 0)
            {
                // defaultNamespace has the {uri} form, so appending a local name yields a full
                // XName; ElementAt(0) throws when the container has no en-zw name, and a name
                // element without a locale attribute throws NullReferenceException.
                node = node.Parent.Parent.Elements(defaultNamespace + "name").Where(e => e.Attribute("locale").Value == "en-zw").ElementAt(0);
                stSearchPath.Push(node.Value);
            }

            while (stSearchPath.Count > 0)
            {
                // The first segment is bracketed alone and every later one gets a leading dot.
                sbSearchPath.AppendFormat(CultureInfo.InvariantCulture, sbSearchPath.Length > 0 ? ".[{0}]" : "[{0}]", stSearchPath.Pop());
            }

            return sbSearchPath.ToString();
        }

        /// <summary>
        /// Gets the UDF search path.
        /// </summary>
        /// <param name="node">The node.</param>
        /// <param name="nodeName">Name of the node.</param>
        /// <param name="nsmgr">The NSMGR.</param>
        /// <returns></returns>
        public string GetSearchPath(XmlNode node, string nodeName, XmlNamespaceManager nsmgr)
        {
            // Same climb as the XElement overload, done with XPath; nsmgr must map the prefix ns
            // to the model's namespace.
            StringBuilder sbSearchPath = new StringBuilder(256);
            Stack<string> stSearchPath = new Stack<string>();
            stSearchPath.Push(nodeName);

            // Name is the qualified name, so the comparison with namespace only holds when model
            // elements carry no prefix; SelectSingleNode returns null when no en-zw name exists,
            // which fails on the following step.
            while (string.Compare(node.ParentNode.Name, "namespace", true) != 0)
            {
                node = node.ParentNode.ParentNode.SelectSingleNode("ns:name[@locale='en-zw']", nsmgr);
                stSearchPath.Push(node.InnerText);
            }

            while (stSearchPath.Count > 0)
            {
                sbSearchPath.AppendFormat(CultureInfo.InvariantCulture, sbSearchPath.Length > 0 ? ".[{0}]" : "[{0}]", stSearchPath.Pop());
            }

            return sbSearchPath.ToString();
        }

        /// <summary>
        /// Loads the given model revision into the model folder.
        /// </summary>
        /// <param name="revisionId">The revision id.</param>
        /// <returns></returns>
        public bool GetSpecificModelRevision(int revisionId)
        {
            // Returns false when no live row has this id.
            const string sbSql = "SELECT m.Model FROM Cognos_Model m WITH (NOLOCK) WHERE m.Id = @Id AND m.Deleted = 0x0 ";
            ArrayList inputs = new ArrayList { new CPDBParameter("@Id", DbType.Int32, revisionId) };
            return GetModelRevision(sbSql, inputs);
        }

        /// <summary>
        /// Gets the name of the user.
        /// </summary>
        /// <param name="sResourceId">The s resource id.</param>
        /// <returns></returns>
        public string GetUserName(string sResourceId)
        {
            // Returns the resource's Name, or empty for an empty id, an unknown id, a NULL name or
            // any error; a malformed or null id throws inside new Guid and lands in the catch.
            string sUserName = string.Empty;
            try
            {
                if (string.Compare(sResourceId, string.Empty) != 0)
                {
                    using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                    {
                        StringBuilder sbSql = new StringBuilder(2048);

                        ArrayList inputs = new ArrayList
										{
											new CPDBParameter("@ResourceId", DbType.Guid, new Guid(sResourceId))
										};

                        sbSql.Append(" Select Name FROM Resources WITH (NOLOCK) ");
                        sbSql.Append(" WHERE ResourceId = @ResourceId ");

                        using (IDataReader dataReader = dal.ExecuteReader(sbSql.ToString(), inputs, CommandType.Text))
                        {
                            while (dataReader.Read())
                            {
                                sUserName = dataReader.IsDBNull(0) ? string.Empty : dataReader.GetString(0);
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }

            return sUserName;
        }

        /// <summary>
        /// Determines whether a base model revision exists for the current version.
        /// </summary>
        /// <returns></returns>
        public bool HasModelBaseVersion()
        {
            // Base-model check restricted to the current version through the join on
            // Version.CurrentVersion; there is no try/catch, so database errors propagate.
            bool bHasBase = false;
            using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
            {
                using (IDataReader dataReader = dal.ExecuteReader("SELECT m.* FROM Cognos_Model m WITH (NOLOCK) INNER JOIN [Version] v ON m.Version = v.CurrentVersion WHERE m.BaseVersion = 0x01 AND m.Deleted = 0x0 "))
                {
                    while (dataReader.Read())
                    {
                        bHasBase = true;
                        break;
                    }
                }
            }
            return bHasBase;
        }

        /// <summary>
        /// Determines whether [has secondary request] [the specified response].
        /// </summary>
        /// <param name="response">The response.</param>
        /// <param name="secondaryRequest">The secondary request.</param>
        /// <returns>
        /// 	<c>true</c> if [has secondary request] [the specified response]; otherwise, <c>false</c>.
        /// </returns>
        [CLSCompliant(false)]
        public bool hasSecondaryRequest(asynchReply response, string secondaryRequest)
        {
            // Looks for a secondary request by name with culture-sensitive CompareTo;
            // response.secondaryRequests must not be null.
            foreach (asynchSecondaryRequest asr in response.secondaryRequests)
            {
                if (asr.name.CompareTo(secondaryRequest) == 0)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Imports the model clean up.
        /// </summary>
        /// <returns></returns>
        public bool ImportModelCleanUp()
        {
            // Returns false after logging when the batch fails.
            bool bResult;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(256);

                    // Clears the tables before an imported model takes over, in one batch: every
                    // live migrated UDF, every live UDF mapping row and every model revision is
                    // flagged Deleted, and non-UDF mapping rows lose their Modified flag and
                    // revision number.
                    sbSql.Append(" UPDATE cognos_MigratedUDF SET Deleted = 0x01, UpdatedOn = GetDate()  WHERE Deleted = 0x00 ");
                    sbSql.Append(" UPDATE cognos_modelnamemapping SET Deleted = 0x01 WHERE Deleted = 0x00 and UDF = 0x01 ");
                    sbSql.Append(" UPDATE cognos_modelnamemapping SET Modified = 0x00, modifiedinrevision = 0 WHERE Deleted = 0x00 and udf = 0x00 ");
                    sbSql.Append(" UPDATE cognos_Model SET Deleted = 0x01, UpdatedOn = GetDate()  WHERE Deleted = 0x00 ");

                    dal.ExecuteNonQuery(sbSql.ToString(), null, CommandType.Text);

                    bResult = true;
                }
            }
            catch (Exception exp)
            {
                bResult = false;
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
            return bResult;
        }

        /// <summary>
        /// Imports the model revision from an encrypted archive.
        /// </summary>
        /// <param name="filePath">The archive file path.</param>
        /// <returns></returns>
        /// <exception cref="Ionic.Zip.BadPasswordException"></exception>
        public bool ImportModelRevision(string filePath = "")
        {
            bool bImported = false;
            // Only archives that need a password are accepted, so an unencrypted one raises
            // BadPasswordException before any decryption; IsPasswordProtected extracts such an
            // archive into the model folder while testing it, and the default empty filePath makes
            // File.ReadAllBytes throw there.
            if (!IsPasswordProtected(filePath))
                throw new BadPasswordException();

            try
            {
                // The private key is tried first; success marks a base revision.
                DecompressModel(File.ReadAllBytes(filePath), EncryptionKey.Private);
                _baseModelRevision = true;
                bImported = true;
            }
            catch (BadPasswordException)
            {
                // On a wrong password the public key is tried; DecompressModel purges the folder
                // first, so files left by the failed attempt are removed when that purge succeeds,
                // and a second BadPasswordException escapes to the caller. The flags are set once
                // DecompressModel returns, whatever it returns.
                DecompressModel(File.ReadAllBytes(filePath), EncryptionKey.Public);
                _customModelRevision = true;
                bImported = true;
            }
            return bImported;
        }

        /// <summary>
        /// Imports the model set name mapping flag.
        /// </summary>
        /// <returns></returns>
        public bool ImportModelSetNameMappingFlag()
        {
            // Clears Modified on every live mapping row, UDF or not; errors are logged and
            // reported as false.
            bool bResult;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(256);
                    sbSql.Append(" UPDATE cognos_modelnamemapping ");
                    sbSql.Append(" SET    modified = 0x00 ");
                    sbSql.Append(" WHERE Deleted = 0x00 ");

                    dal.ExecuteNonQuery(sbSql.ToString(), null, CommandType.Text);

                    bResult = true;
                }
            }
            catch (Exception exp)
            {
                bResult = false;
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
            return bResult;
        }

        /// <summary>
        /// Initials the add all UDF items.
        /// </summary>
        /// <param name="revisionId">The revision id.</param>
        public void InitialAddAllUDFItems(int revisionId)
        {
            // Copies every UDF in use that belongs to a supported entity into Cognos_MigratedUDF,
            // stamped with the given revision for both AddedInRevision and ModifiedInRevision.
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    List<string> entities = ScriptUtility.GetSupportedUDFEntities();
                    // The ? placeholders bind by position, so this list follows the text:
                    // AddedInRevision, Modified and ModifiedInRevision in the SELECT list, then
                    // LangId and ITD as the function arguments, then one entry per entity; ITD is
                    // "0" when the company profile is ITD and "1" otherwise.
                    ArrayList inputs = new ArrayList
										{
											new CPDBParameter("@AddedInRevision", DbType.Int32, revisionId),
											new CPDBParameter("@Modified", DbType.Boolean, false),
											new CPDBParameter("@ModifiedInRevision", DbType.Int32, revisionId),
                                            new CPDBParameter("@LangId", DbType.String, "E"),
                                            new CPDBParameter("@ITD", DbType.String, CognosSettings.CompanyProfile == "ITD" ? "0" : "1"),
										};
                    for (int i = 0; i < entities.Count; i++)
                        inputs.Add(new CPDBParameter("@Entity" + i, DbType.String, entities[i]));

                    StringBuilder sbSql = new StringBuilder(1024);

                    sbSql.Append(" INSERT INTO Cognos_MigratedUDF (BillingOfficeId, BillingOffice, Entity, ItemName,FieldFormat, Caption, Multiple,EntityBased, UnUsed, UDFProperties,bCustomCaption, PageContentId, AddedInRevision, Modified, ModifiedInRevision, CreatedOn, UpdatedOn, Deleted ) ");
                    // New rows get CreatedOn from GetDate(), UpdatedOn NULL and Deleted 0.
                    sbSql.Append("  (SELECT BillingOfficeId, BillingOffice, Entity, ItemName,FieldFormat, Caption, Multiple,EntityBased, UnUsed, UDFProperties,bCustomCaption, PageContentId, ? , ?, ?, GetDate(), NULL, 0 FROM cognos_ft_getalludfsinUse(?, ?)  ");
                    // One ? per entity, so two entities give WHERE entity in (?,?); with no
                    // entities the text becomes IN (NULL), which matches no rows, so nothing is
                    // inserted.
                    sbSql.Append(string.Format(CultureInfo.InvariantCulture, "  WHERE entity in ({0}) ) ", entities.Count == 0 ? "NULL" : string.Join(",", entities.Select(e => "?"))));
                    
                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
                throw exp;
            }
        }

        /// <summary>
        /// Initializes the model name mapping.
        /// </summary>
        /// <param name="project">The project.</param>
        /// <param name="modelName">Name of the model.</param>
        public void InitializeModelNameMapping(string project, string modelName)
        {
            // Loads the model XML from the path passed as modelName.
            XElement xdoc = XElement.Load(modelName);
            // Doubled braces are literal, so a namespace uri becomes {uri}, the expanded-name
            // prefix LINQ to XML accepts when a local name is appended.
            string defaultNamespace = (string.Format(CultureInfo.InvariantCulture, "{{{0}}}", xdoc.GetDefaultNamespace()));

            // Selects the business layer: top-level namespace elements with a fixed en-zw name,
            // then their child namespaces named |Business Layer; Element(...).Value throws on a
            // namespace without a name element.
            IEnumerable<XElement> xmlModels = xdoc.Elements(defaultNamespace + "namespace")
                .Where(e => e.Element(defaultNamespace + "name").Value == "Albezo" &&
                            e.Element(defaultNamespace + "name").Attribute("locale").Value == "en-zw")
                .Elements(defaultNamespace + "namespace")
                .Where(e => e.Element(defaultNamespace + "name").Value == "|Business Layer" &&
                            e.Element(defaultNamespace + "name").Attribute("locale").Value == "en-zw");

            if (xmlModels != null)
            {
                foreach (XElement xmlNode in xmlModels)
                {
                    TraverseModelNode(xmlNode, defaultNamespace);
                }
            }

            // Runs after the traversal has inserted the non-UDF rows, refreshing the captions of
            // the static UDF rows from the title definitions.
            UpdateModelNameMapping_StaticUDF();
        }

        /// <summary>
        /// Determines whether [is key pressed] [the specified v key].
        /// </summary>
        /// <param name="vKey">The v key.</param>
        /// <returns>
        /// 	<c>true</c> if [is key pressed] [the specified v key]; otherwise, <c>false</c>.
        /// </returns>
        public bool IsKeyPressed(Keys vKey)
        {
            // GetAsyncKeyState sets bit 0x8000 while the key is down, and the second test requires
            // Control to be the only modifier held: Ctrl+F12 gives true, Ctrl+Shift+F12 gives
            // false.
            return (GetAsyncKeyState(vKey) & 0x8000) != 0 && Control.ModifierKeys == Keys.Control;
        }

        /// <summary>
        /// Islockeds the specified lock type.
        /// </summary>
        /// <param name="lockType">Type of the lock.</param>
        /// <param name="RecordId">The record id.</param>
        /// <param name="sUserId">The s user id.</param>
        /// <param name="sResourceName">Name of the s resource.</param>
        /// <returns></returns>
        public bool IsLocked(string lockType, Guid RecordId, string sUserId, ref string sResourceName)
        {
            // True when a RecordLock row exists for the type and record; errors are logged and
            // reported as unlocked.
            bool bLocked = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(256);

                    sbSql.Append("SELECT RL.RecordId, RL.RecordType,RL.Description,RL.CreatedBy,RL.CreatedOn, ISNULL(RL.LockedFrom,'') LockedFrom, ");
                    sbSql.Append("       CB.Name CreatedByName, ");
                    sbSql.Append("       CB.AlternateName CreatedByAlternateName, @lockedFrom as inLockedFrom ");
                    sbSql.Append("FROM   RecordLock RL WITH (NOLOCK) ");
                    sbSql.Append("       LEFT OUTER JOIN Resources CB WITH (NOLOCK) ");
                    sbSql.Append("         ON RL.CreatedBy = CB.ResourceId ");
                    sbSql.Append("WHERE  RL.RecordType = @RecordType ");
                    sbSql.Append("       AND RL.RecordId = @RecordId");

                    ArrayList inputs = new ArrayList
										{
											new CPDBParameter("@RecordType", DbType.String, lockType),
											new CPDBParameter("@RecordId", DbType.Guid, RecordId),
											new CPDBParameter("@LockedFrom", DbType.String, string.Empty)
										};

                    using (IDataReader dataReader = dal.ExecuteReader(sbSql.ToString(), inputs, CommandType.Text))
                    {
                        while (dataReader.Read())
                        {
                            // Column 6 is CreatedByName; a NULL name gives empty, and when no lock
                            // exists sResourceName is left unchanged.
                            sResourceName = dataReader.IsDBNull(6) ? string.Empty : dataReader.GetString(6);
                            bLocked = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                bLocked = false;
                CognosGlobal.RaiseErrorToEventLog(exp);
            }

            return bLocked;
        }

        /// <summary>
        /// Determines whether [is model name mapping initilized].
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if [is model name mapping initilized]; otherwise, <c>false</c>.
        /// </returns>
        public bool IsModelNameMappingInitilized()
        {
            // Any row at all, deleted or not, counts as initialized.
            bool bReturn = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    
                    const string sbSql = "Select * FROM cognos_modelnamemapping WITH (NOLOCK) ";

                    using (IDataReader dataReader = dal.ExecuteReader(sbSql))
                    {
                        while (dataReader.Read())
                        {
                            bReturn = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
            return bReturn;
        }

        /// <summary>
        /// Determines whether the archive file is protected by a password other than the default one.
        /// </summary>
        /// <param name="filePath">The archive file path.</param>
        /// <returns></returns>
        public bool IsPasswordProtected(string filePath = "")
        {
            // Tests encryption by extracting without a password: BadPasswordException means the
            // entries are protected. An unencrypted archive extracts successfully and its entries
            // are written into the model folder; InvalidDataException from the entry path check
            // and IO errors are not caught.
            bool bProtected = false;
            byte[] buffer = File.ReadAllBytes(filePath);
            using (MemoryStream stream = new MemoryStream(buffer))
            {
                using (ZipFile zip = ZipFile.Read(stream))
                {
                    try
                    {
                        zip.Encryption = EncryptionAlgorithm.WinZipAes256;
                        ExtractModelArchive(zip);
                    }
                    catch (BadPasswordException)
                    {
                        bProtected = true;
                    }
                }
            }
            return bProtected;
        }

        /// <summary>
        /// Determines whether [is portal cognos workspace] [the specified cognos dashboards].
        /// </summary>
        /// <param name="cognosDashboards">The cognos dashboards.</param>
        /// <param name="dashboardId">The dashboard id.</param>
        /// <returns>
        /// 	<c>true</c> if [is portal cognos workspace] [the specified cognos dashboards]; otherwise, <c>false</c>.
        /// </returns>
        [CLSCompliant(false)]
        public bool IsPortalCognosWorkspace(baseClass[] cognosDashboards, string dashboardId)
        {
            if (cognosDashboards == null)
                return false;
            // Braces are stripped from dashboardId before a case-insensitive comparison with each
            // converted storeID, so {ABC} matches abc; dashboardId must not be null.
            return cognosDashboards.Any(x => String.Equals(Utility.ConvertCognosToAlbezoId(x.storeID.value.Value), dashboardId.Replace("{", "").Replace("}", ""), StringComparison.InvariantCultureIgnoreCase));
        }

        /// <summary>
        /// Determines whether [is session alive] [the specified s session id].
        /// </summary>
        /// <param name="sSessionId">The s session id.</param>
        /// <returns>
        /// 	<c>true</c> if [is session alive] [the specified s session id]; otherwise, <c>false</c>.
        /// </returns>
        public bool IsSessionAlive(string sSessionId)
        {
            bool bAlive = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    ArrayList inputs = new ArrayList
                                        {
                                            new CPDBParameter("@SessionId", DbType.String, sSessionId)
                                        };

                    // Runs the session procedure through a text EXEC; any returned row means the
                    // session is alive, and errors are logged and reported as not alive.
                    using (IDataReader dataReader = dal.ExecuteReader("EXEC dbo.[Cognos_GetSessionUser] @SessionId ", inputs, CommandType.Text))
                    {
                        while (dataReader.Read())
                        {
                            bAlive = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
            return bAlive;
        }

        /// <summary>
        /// Determines whether this instance is UDF migrated.
        /// </summary>
        /// <returns>
        /// 	<c>true</c> if this instance is UDF migrated; otherwise, <c>false</c>.
        /// </returns>
        public bool IsUDFMigrated()
        {
            // Any row, deleted or not, counts as migrated.
            bool bReturn = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    const string sbSql = @"Select * FROM cognos_MigratedUDF WITH (NOLOCK) ";

                    using (IDataReader dataReader = dal.ExecuteReader(sbSql))
                    {
                        while (dataReader.Read())
                        {
                            bReturn = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }

            return bReturn;
        }

        /// <summary>
        /// Logins the user.
        /// </summary>
        /// <param name="sUserId">The s user id.</param>
        /// <param name="sPassword">The s password.</param>
        /// <param name="sSessionId">The s session id.</param>
        /// <returns></returns>
        public bool LoginUser(string sUserId, string sPassword, ref string sSessionId)
        {
            // Creates a session key; when that succeeds, that session is logged out and a second
            // key is created, so sSessionId ends up holding the second one.
            bool bReturn;
            try
            {
                Session oSession = new Session();
                bReturn = oSession.CreateSessionKey(null, CognosGlobal.ApplicationType, sUserId, "R", ref sSessionId, string.Empty);

                if (bReturn)
                {
                    oSession.LogOut(sSessionId, CognosGlobal.ApplicationType, "R", sUserId);
                    bReturn = oSession.CreateSessionKey(null, CognosGlobal.ApplicationType, sUserId, "R", ref sSessionId, string.Empty);
                }

                // A successful login then takes the application lock (record Guid.Empty) for the
                // user through a new instance; sUserId must parse as a Guid there, otherwise
                // LockRecord logs and returns false.
                using (CognosUtils cognosUtils = new CognosUtils())
                {
                    if (bReturn)
                        bReturn = cognosUtils.LockRecord(CognosGlobal.LockType, Guid.Empty, sUserId, "Albezo-Cognos Sync Utility");
                }
            }
            catch (Exception exp)
            {
                bReturn = false;
                CognosGlobal.RaiseErrorToEventLog(exp);
            }

            return bReturn;
        }

        /// <summary>
        /// Logouts the user.
        /// </summary>
        /// <param name="sSessionId">The s session id.</param>
        /// <param name="sUserId">The s user id.</param>
        /// <returns></returns>
        public bool LogoutUser(string sSessionId, string sUserId)
        {
            // Empty or null ids skip all work and still return true; otherwise the session is
            // logged out and the user's application lock on Guid.Empty is removed, and a malformed
            // user id makes new Guid throw so the result is false.
            bool bLogout = true;
            try
            {
                if (string.Compare(sSessionId, string.Empty, true) != 0 &&
                    string.Compare(sUserId, string.Empty, true) != 0)
                {
                    if (sSessionId != null && sUserId != null)
                    {
                        Session oSession = new Session();
                        oSession.LogOut(sSessionId, CognosGlobal.ApplicationType, "R", sUserId);

                        using (CognosUtils cognosUtils = new CognosUtils())
                        {
                            cognosUtils.UnLockRecord(CognosGlobal.LockType, Guid.Empty, new Guid(sUserId));
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                bLogout = false;
                CognosGlobal.RaiseErrorToEventLog(exp);
            }

            return bLogout;
        }

        /// <summary>
        /// Deletes all files and sub folders of the model folder.
        /// </summary>
        /// <returns></returns>
        public bool PurgeModelArtifacts()
        {
            // Deletes the files directly in the model folder and in each of its immediate
            // subfolders, then those subfolders themselves.
            try
            {
                DirectoryInfo modelDirectory = new DirectoryInfo(ModelPath);
                foreach (DirectoryInfo directory in modelDirectory.GetDirectories())
                {
                    foreach (FileInfo file in directory.GetFiles())
                    {
                        file.Delete();
                    }
                    // Directory.Delete is non-recursive, so a subfolder that still holds folders
                    // throws; that, a missing model folder, or a locked or read-only file stops
                    // the purge midway and returns false.
                    directory.Delete();
                }

                foreach (FileInfo file in modelDirectory.GetFiles())
                {
                    file.Delete();
                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Saves the model folder as a new model revision.
        /// </summary>
        /// <param name="sResourceId">The s resource id.</param>
        /// <param name="baseVersion">if set to <c>true</c> [base version].</param>
        /// <param name="comments">The comments.</param>
        /// <param name="imported"></param>
        /// <returns></returns>
        public bool SaveModelRevision(string sResourceId, bool baseVersion = false, string comments = "", bool imported = false)
        {
            // Packs the current model folder with the private key, which also empties the folder,
            // and stores the bytes as a new revision of the current version; sResourceId must be a
            // Guid string. A failed or empty archive, or any error, returns false without logging.
            bool bSave = false;

            try
            {
                byte[] model = null;
                model = CompressModel(EncryptionKey.Private);

                if (model != null && model.Length != 0)
                {
                    using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                    {
                        ArrayList inputs = new ArrayList
							{
								new CPDBParameter("@model", DbType.Binary, model),
								new CPDBParameter("@baseVersion", DbType.Boolean, baseVersion),
								new CPDBParameter("@comments", DbType.String, comments),
								new CPDBParameter("@publishedby", DbType.Guid, new Guid(sResourceId)),
                                new CPDBParameter("@Imported", DbType.Boolean, imported)
							};

                        dal.ExecuteNonQuery("INSERT INTO Cognos_Model (Model,Version,BaseVersion,Comments, PublishedOn, PublishedBy, Deleted, Imported) VALUES (@model,(SELECT CurrentVersion FROM Version WITH (NOLOCK)),@baseVersion,@comments, GetDate(), @publishedby, 0, @Imported)", inputs, CommandType.Text);

                        bSave = true;
                    }
                }
            }
            catch (Exception)
            {
                return bSave;
            }

            return bSave;
        }

        /// <summary>
        /// Sets the report parameters.
        /// </summary>
        /// <param name="prm">The PRM.</param>
        /// <returns></returns>
        [CLSCompliant(false)]
        public static parameterValue[] setReportParameters(baseParameter[] prm)
        {
            // Gives every parameter a fixed sample value so validation can bind all of them: date
            // parameters get 2001-05-31, dateTime ones 2001-05-31T14:39:25 and all others 1; an
            // empty array or any exception returns null.
            try
            {
                int j = 0;
                if (prm.Length > 0)
                {
                    j = prm.Length;
                    parameterValue[] Parameters = new parameterValue[j];

                    for (int i = 0; i < prm.Length; i++)
                    {
                        string str = "";
                        parameterDataTypeEnum dataType = prm[i].type;

                        if (dataType.Equals(parameterDataTypeEnum.date))
                        {
                            str = "2001-05-31";
                        }
                        else if (dataType.Equals(parameterDataTypeEnum.dateTime))
                        {
                            str = "2001-05-31T14:39:25";
                        }
                        else
                        {
                            str = "1";
                        }

                        simpleParmValueItem simpleParmValueItem = new simpleParmValueItem();
                        simpleParmValueItem.use = str;
                        parmValueItem[] parmValueItems = new parmValueItem[1];
                        parmValueItems[0] = simpleParmValueItem;
                        Parameters[i] = new parameterValue() { name = prm[i].name, value = parmValueItems };
                    }
                    return Parameters;
                }
                return null;
            }
            catch (Exception)
            {

                return null;
            }

        }

        /// <summary>
        /// Stores the CP reports.
        /// </summary>
        /// <param name="resourceId">The resource id.</param>
        /// <param name="isIe">The is ie.</param>
        /// <param name="sessionId">The session id.</param>
        public void StoreCPReports(Guid resourceId, bool isIe, Guid sessionId)
        {
            // Refreshes the cache entry unconditionally, unlike GetCPReports, which fetches only
            // on a miss.
            string cacheKey = CacheKeys.AccesibleReports + Convert.ToString(resourceId);
            MemCacheExtension.CachePut(GetReports(resourceId, isIe, sessionId), cacheKey, CacheRegion.Cognos, null, false, false, CacheSerializer.Xml);
        }

        /// <summary>
        /// Stores the CP reports.
        /// </summary>
        /// <param name="resourceId">The resource id.</param>
        /// <param name="datatable">The datatable.</param>
        public void StoreCPReports(Guid resourceId, DataTable datatable)
        {
            // Stores a caller-supplied table under the same key GetCPReports reads.
            string cacheKey = CacheKeys.AccesibleReports + Convert.ToString(resourceId);
            MemCacheExtension.CachePut(datatable, cacheKey, CacheRegion.Cognos, null, false, false, CacheSerializer.Xml);
        }

        /// <summary>
        /// Updates the comments of a model revision.
        /// </summary>
        /// <param name="id">The revision id.</param>
        /// <param name="comments">The comments.</param>
        public void UpdateModelComments(int id, string comments)
        {
            // Errors are logged and not rethrown.
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    ArrayList inputs = new ArrayList
							{
								new CPDBParameter("@comments", DbType.String, comments),
								new CPDBParameter("@Id", DbType.Int32, id)
							};

                    dal.ExecuteNonQuery("UPDATE Cognos_Model SET Comments = @comments WHERE Id = @Id", inputs, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
        }

        /// <summary>
        /// Updates the model name mapping_ static UDF.
        /// </summary>
        public void UpdateModelNameMapping_StaticUDF()
        {
            // Copies caption, custom-caption flag and page content id from
            // TitleDefinitionDescription onto the fifteen static UDF rows listed below; errors are
            // logged only.
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(1024);
                    sbSql.Append(" UPDATE Cognos_ModelNameMapping ");
                    sbSql.Append(" SET CustomCaption = td.bCustomCaption ,Caption = td.Caption, PagecontentId = td.PagecontentId ");
					sbSql.Append(" FROM Cognos_ModelNameMapping cmm WITH (NOLOCK)  ");
                    // The join strips the | from the mapping name, so the row |ContactCode1 takes
                    // the definition whose Item is ContactCode1.
                    sbSql.Append(" INNER JOIN TitleDefinitionDescription td WITH (NOLOCK) ON td.Item = replace(cmm.Name,'|','') ");
                    sbSql.Append(" WHERE cmm.Name in ( ");
                    sbSql.Append("      '|ContactCode1','|ContactCode2' ,'|ContactCode3', ");
                    sbSql.Append("      '|ContactText1','|ContactText2','|ContactText3',  ");
                    sbSql.Append("      '|PortfolioCode1','|PortfolioCode2' ,'|PortfolioCode3', ");
                    sbSql.Append("      '|PortfolioText1','|PortfolioText2','|PortfolioText3',  ");
                    sbSql.Append("      '|TimeCode1','|TimeCode2' ,'|TimeCode3'   ");
                    sbSql.Append(" )");

                    dal.ExecuteNonQuery(sbSql.ToString(), null, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
        }

        /// <summary>
        /// Updates the model name mapping modified flag.
        /// </summary>
        /// <param name="revision">The revision.</param>
        public void UpdateModelNameMappingModifiedFlag(int revision)
        {
            // Clears Modified on every live flagged row. Call
            // UpdateModelNameMappingModifiedRevision first, because its WHERE Modified = 0x01
            // finds nothing once this has run.
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(128);

                    ArrayList inputs = new ArrayList { new CPDBParameter("@ModifiedInRevision", DbType.Int32, revision) };

                    sbSql.Append(" UPDATE cognos_modelnamemapping SET Modified = 0x00 ");
                    sbSql.Append(" WHERE Modified = 0x01 AND Deleted = 0x00 ");

                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
        }

        /// <summary>
        /// Updates the model name mapping modified revision.
        /// </summary>
        /// <param name="revision">The revision.</param>
        public void UpdateModelNameMappingModifiedRevision(int revision)
        {
            // Stamps the revision number onto every live row still flagged Modified; it must run
            // before the flag is cleared.
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(128);

                    ArrayList inputs = new ArrayList { new CPDBParameter("@ModifiedInRevision", DbType.Int32, revision) };

                    sbSql.Append(" UPDATE cognos_modelnamemapping SET ModifiedInRevision =  @ModifiedInRevision ");
                    sbSql.Append(" WHERE Modified = 0x01 AND Deleted = 0x00 ");

                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
        }

        /// <summary>
        /// Updates the upgraded pagecontent.
        /// </summary>
        /// <param name="revision">The revision.</param>
        /// <returns></returns>
        public bool UpdateUpgradedPagecontent(int revision)
        {
            // Marks mapping rows whose English page content is flagged Upgraded as Modified in the
            // given revision, so bHasDeltaPCIDs reports them.
            bool bReturn = false;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(256);

                    ArrayList inputs = new ArrayList {new CPDBParameter("@ModifiedInRevision", DbType.Int32, revision)};

                    sbSql.Append(" UPDATE cognos_modelnamemapping ");
                    sbSql.Append(" SET    modified = 0x01, ModifiedInRevision = @ModifiedInRevision ");
                    sbSql.Append(" FROM cognos_modelnamemapping cm ");
                    sbSql.Append(" INNER JOIN PageContent p on p.PageContentId = cm.PageContentId ");
                    sbSql.Append(" WHERE p.Upgraded = 0x01 AND cm.Deleted = 0x00 AND p.language = 'E' ");

                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                bReturn = false;
                CognosGlobal.RaiseErrorToEventLog(exp);
            }

            return bReturn;
        }

        /// <summary>
        /// Validates the report.
        /// </summary>
        /// <param name="reportSearchPath">The report search path.</param>
        /// <param name="severityLevel">The severity level.</param>
        public void ValidateReport(string reportSearchPath, char severityLevel)
        {
            // Queries every report under reportSearchPath and validates each report's
            // specification with the chosen severity; any exception inside is swallowed.
            propEnum[] contentManagerProperties = new propEnum[] { propEnum.searchPath, propEnum.specification };
            try
            {
                // One specification holder is reused, its value replaced for each report.
                reportServiceSpecification reportSpecification = new reportServiceReportSpecification();
                validateSeverityEnum severity = validateSeverityEnum.failure;
                option[] options = new option[1];
                validateOptionValidateSeverity vos = new validateOptionValidateSeverity();
                vos.name = validateOptionEnum.validateSeverity;

                switch (severityLevel)
                {
                    case 'E': //EXECUTION - Abort - The validation process was aborted.
                        {
                            severity = validateSeverityEnum.failure;
                            break;
                        }
                    case 'W': // WARNING	- None - Validation failed due to a non-runnable object that will not result in a run-time error. This is the official recommended setting.
                        {
                            severity = validateSeverityEnum.warning;
                            break;
                        }
                    case 'K':// RESTRICTED_EXECUTION - Incomplete - Validation failed due to a non-runnable object.
                        {
                            severity = validateSeverityEnum.restrictedFailure;
                            break;
                        }
                    case 'I': // INFORMATION - Review - Validation failed due to an object that uses a deprecated function.
                        {
                            severity = validateSeverityEnum.informational;
                            break;
                        }
                    default:
                        {
                            severity = validateSeverityEnum.failure;
                            break;
                        }
                }

                vos.value = severity;
                options[0] = vos;

                var searchPathMultipleObject = new searchPathMultipleObject() { Value = reportSearchPath };
                // Cast<report> throws if the search path returns anything other than reports,
                // which ends the whole validation through the outer catch.
                report[] reports = CognosGlobal.ContentManagerService.query(searchPathMultipleObject, contentManagerProperties, new sort[0], new queryOptions()).Cast<report>().ToArray();

                foreach (report report in reports)
                {
                    specification specification = new specification();
                    specification.Value = report.specification.value;
                    reportSpecification.value = specification;

                    string reportPath = report.searchPath.value;
                    asynchReply response;
                    try
                    {
                        baseParameter[] baseParameter = null;
                        try
                        {
                            // A SOAP fault while reading parameters leaves them null, and
                            // validation goes on without parameters.
                            baseParameter = getReportParameters(reportPath);
                        }
                        catch (SoapException exp2)
                        {
                            string faultDetail = exp2.Detail.InnerXml;
                        }

                        
                        // With parameters, setReportParameters supplies a sample value for each
                        // one.
                        if (baseParameter != null && baseParameter.Length > 0)
                        {
                            response = CognosGlobal.ReportService.validateSpecification(reportSpecification, setReportParameters(baseParameter), options);
                        }
                        else
                        {
                            response = CognosGlobal.ReportService.validateSpecification(reportSpecification, new parameterValue[0], options);
                        }
                    }
                    catch (Exception)
                    {
                        string errorMessage = "ERROR - Exception getting parameters - " + report.searchPath.value + "\nErrors.....";
                        continue;
                    }
                    if (!response.status.Equals(asynchReplyStatusEnum.failed))
                    {
                        if (!response.status.Equals(asynchReplyStatusEnum.complete))
                        {
                            // Polls while the reply is neither failed nor complete, but only as
                            // long as the server offers a wait request.
                            while ((!response.status.Equals(asynchReplyStatusEnum.failed)) && (!response.status.Equals(asynchReplyStatusEnum.complete)))
                            {
                                if (hasSecondaryRequest(response, "wait"))
                                {
                                    response = CognosGlobal.ReportService.wait(response.primaryRequest, new parameterValue[0], new option[0]);
                                }
                                else
                                {
                                    // Without a wait request the method returns, so the remaining
                                    // reports are not validated.
                                    return;
                                }
                            }
                        }
                    }


                    for (int i = 0; i < response.details.Length; i++)
                    {
                        asynchDetailReportValidation adrv = response.details[i] as asynchDetailReportValidation;
                        if (adrv != null)
                        {
                            xmlEncodedXML defectDataEncoded = adrv.defects;
                            string defectData = defectDataEncoded.Value;
                            int startIndex = defectData.IndexOf("</defects>");
                        }
                    }
                }
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Validates the report use validate.
        /// </summary>
        /// <param name="reportSearchPath">The report search path.</param>
        /// <param name="severityLevel">The severity level.</param>
        public void ValidateReportUseValidate(string reportSearchPath, char severityLevel)
        {

            // Same flow as ValidateReport, except that each report is validated by its stored
            // search path through validate instead of by passing its specification.
            propEnum[] contentManagerProperties = new propEnum[] { propEnum.searchPath, propEnum.specification };
            try
            {
                reportServiceSpecification reportSpecification = new reportServiceReportSpecification();
                validateSeverityEnum severity = validateSeverityEnum.failure;
                option[] options = new option[1];
                validateOptionValidateSeverity vos = new validateOptionValidateSeverity();
                vos.name = validateOptionEnum.validateSeverity;

                switch (severityLevel)
                {
                    case 'E': //EXECUTION - Abort - The validation process was aborted.
                        {
                            severity = validateSeverityEnum.failure;
                            break;
                        }
                    case 'W': // WARNING	- None - Validation failed due to a non-runnable object that will not result in a run-time error. This is the official recommended setting.
                        {
                            severity = validateSeverityEnum.warning;
                            break;
                        }
                    case 'K':// RESTRICTED_EXECUTION - Incomplete - Validation failed due to a non-runnable object.
                        {
                            severity = validateSeverityEnum.restrictedFailure;
                            break;
                        }
                    case 'I': // INFORMATION - Review - Validation failed due to an object that uses a deprecated function.
                        {
                            severity = validateSeverityEnum.informational;
                            break;
                        }
                    default:
                        {
                            severity = validateSeverityEnum.failure;
                            break;
                        }
                }

                vos.value = severity;
                options[0] = vos;

                var searchPathMultipleObject = new searchPathMultipleObject() { Value = reportSearchPath };
                report[] reports = CognosGlobal.ContentManagerService.query(searchPathMultipleObject, contentManagerProperties, new sort[0], new queryOptions()).Cast<report>().ToArray();

                foreach (report report in reports)
                {
                    specification specification = new specification();
                    specification.Value = report.specification.value;
                    reportSpecification.value = specification;

                    string reportPath = report.searchPath.value;
                    asynchReply response;
                    try
                    {
                        baseParameter[] baseParameter = null;
                        try
                        {
                            baseParameter = getReportParameters(reportPath);
                        }
                        catch (SoapException exp2)
                        {
                            string faultDetail = exp2.Detail.InnerXml;
                        }

                        var searchPathSingleObject = new searchPathSingleObject() { Value = report.searchPath.value };
                        if (baseParameter != null && baseParameter.Length > 0)
                        {
                            response = CognosGlobal.ReportService.validate(searchPathSingleObject, setReportParameters(baseParameter), options);
                        }
                        else
                        {
                            response = CognosGlobal.ReportService.validate(searchPathSingleObject, new parameterValue[0], options);
                        }
                    }
                    catch (Exception)
                    {
                        string errorMessage = "ERROR - Exception getting parameters - " + report.searchPath.value + "\nErrors.....";
                        continue;
                    }
                    if (!response.status.Equals(asynchReplyStatusEnum.failed))
                    {
                        if (!response.status.Equals(asynchReplyStatusEnum.complete))
                        {
                            while ((!response.status.Equals(asynchReplyStatusEnum.failed)) && (!response.status.Equals(asynchReplyStatusEnum.complete)))
                            {
                                if (hasSecondaryRequest(response, "wait"))
                                {
                                    response = CognosGlobal.ReportService.wait(response.primaryRequest, new parameterValue[0], new option[0]);
                                }
                                else
                                {
                                    return;
                                }
                            }
                        }
                    }


                    for (int i = 0; i < response.details.Length; i++)
                    {
                        asynchDetailReportValidation adrv = response.details[i] as asynchDetailReportValidation;
                        if (adrv != null)
                        {
                            xmlEncodedXML defectDataEncoded = adrv.defects;
                            string defectData = defectDataEncoded.Value;
                            int startIndex = defectData.IndexOf("</defects>");
                        }
                    }
                }
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Validates the script player installed.
        /// </summary>
        /// <exception cref="System.IO.FileNotFoundException"></exception>
        public void ValidateScriptPlayerInstalled()
        {
            // Throws FileNotFoundException when the configured script player executable is
            // missing; ExecuteModelAction launches that same path.
            if (!File.Exists(CognosSettings.BmtScriptPlayerPath))
                throw new FileNotFoundException();
        }

        #endregion

        #region Protected

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources
        /// </summary>
        /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected virtual void Dispose(bool disposing)
        {
            // Releases the script utility once; setting the property to null makes a second
            // Dispose a no-op.
            if (disposing)
            {
                if (ScriptUtility != null)
                {
                    ScriptUtility.Dispose();
                    ScriptUtility = null;
                }
            }
        }

        #endregion

        #region Private 

        /// <summary>
        /// Win32 call used by IsKeyPressed; the Keys value is passed as the virtual-key code.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "GetAsyncKeyState")]
        private static extern int GetAsyncKeyState(Keys vKey);

        /// <summary>
        /// Gets the child namespace with the given English name.
        /// </summary>
        /// <param name="rootNamespace">The root namespace.</param>
        /// <param name="prefix">The model's XML namespace.</param>
        /// <param name="nodeName">Name of the node.</param>
        /// <returns></returns>
        private static XElement GetNamespaceHandle(XContainer rootNamespace, XNamespace prefix, string nodeName)
        {
            // Finds the one child namespace with an en-zw name equal to nodeName, ignoring case;
            // names without a locale attribute are skipped, and zero or several matches throw
            // InvalidOperationException.
            return rootNamespace.Elements(prefix + "namespace").Single(x => x.Elements(prefix + "name").Any(y =>
            {
                XAttribute locale = y.Attribute("locale");
                return locale != null && locale.Value.Equals("en-zw") && y.Value.Equals(nodeName, StringComparison.OrdinalIgnoreCase);
            }));
        }

        /// <summary>
        /// Removes the access control relationships, shortcuts and namespace from the database layer.
        /// </summary>
        /// <param name="databaseLayer">The database layer.</param>
        /// <param name="prefix">The model's XML namespace.</param>
        private static void RemoveAclFromDatabaseLayer(XContainer databaseLayer, XNamespace prefix)
        {
            // Removes relationships whose expression refers to [ACL].[ACL..., then shortcuts whose
            // refobj starts with it, then namespaces named ACL; the Remove extension copies the
            // matched elements before detaching them, so removing the query's own results is
            // allowed.
            databaseLayer.Descendants(prefix + "relationship")
                .Where(x => x.Descendants(prefix + "expression").Any(y => y.Value.Contains("[ACL].[ACL")))
                .Remove();

            databaseLayer.Descendants(prefix + "shortcut")
                .Where(x => x.Elements(prefix + "refobj").Any(y => y.Value.StartsWith("[ACL].[ACL", StringComparison.OrdinalIgnoreCase)))
                .Remove();

            databaseLayer.Descendants(prefix + "namespace")
                .Where(x => x.Elements(prefix + "name").Any(y =>
                {
                    XAttribute locale = y.Attribute("locale");
                    return locale != null && locale.Value.Equals("en-zw") && y.Value.Equals("ACL", StringComparison.OrdinalIgnoreCase);
                }))
                .Remove();

            // Matches dbo.FT_ISUDFAvail( up to the last '') on the same line, ignoring case; .
            // does not cross line breaks.
            Regex udfAvailability = new Regex("dbo\\.FT_ISUDFAvail\\(.*\\'\\'\\)", RegexOptions.IgnoreCase | RegexOptions.Multiline | RegexOptions.Compiled | RegexOptions.ECMAScript);

            // Walks Common, then UDF (each must exist exactly once), and collects the SQL of query
            // subjects in UDF's child namespaces that contain CROSS APPLY dbo.FT_IsUDFAvail( with
            // this exact casing.
            IEnumerable<XElement> sqlNodes = databaseLayer.Elements(prefix + "namespace")
                .Single(x => x.Elements(prefix + "name").Any(y =>
                {
                    XAttribute locale = y.Attribute("locale");
                    return locale != null && locale.Value.Equals("en-zw") && y.Value.Equals("Common", StringComparison.OrdinalIgnoreCase);
                }))
                .Elements(prefix + "namespace")
                .Single(x => x.Elements(prefix + "name").Any(y =>
                {
                    XAttribute locale = y.Attribute("locale");
                    return locale != null && locale.Value.Equals("en-zw") && y.Value.Equals("UDF", StringComparison.OrdinalIgnoreCase);
                }))
                .Elements(prefix + "namespace")
                .Elements(prefix + "querySubject")
                .Elements(prefix + "definition")
                .Elements(prefix + "dbQuery")
                .Elements(prefix + "sql")
                .Where(x => x.Value.Contains("CROSS APPLY dbo.FT_IsUDFAvail("));

            foreach (XElement sqlNode in sqlNodes)
            {
                // Replaces the availability call with a constant subquery: CROSS APPLY
                // dbo.FT_IsUDFAvail(@a, '') x becomes CROSS APPLY (SELECT 1 access) x.
                sqlNode.Value = udfAvailability.Replace(sqlNode.Value, "(SELECT 1 access)");
            }
        }

        /// <summary>
        /// Removes the access control filters and references from the business layer's query subjects.
        /// </summary>
        /// <param name="businessLayer">The business layer.</param>
        /// <param name="prefix">The model's XML namespace.</param>
        private static void RemoveAclFromQuerySubjectDefinitions(XContainer businessLayer, XNamespace prefix)
        {
            // Drops filter definitions whose display name is ACL, then rewrites every refobj whose
            // text contains ACL.
            businessLayer.Descendants(prefix + "filterDefinition")
                .Where(x => x.Descendants(prefix + "displayName").Any(y => y.Value.Equals("ACL", StringComparison.OrdinalIgnoreCase)))
                .Remove();

            foreach (XElement refobj in businessLayer.Descendants(prefix + "refobj").Where(x => x.Value.Contains("ACL")))
            {
                if (refobj.Value.StartsWith("[ACL].", StringComparison.Ordinal))
                {
                    // Table references are redirected step by step: [ACL].[ACLProject].[ProjectID]
                    // becomes [Tables].[ACLProject].[ProjectID], then
                    // [Tables].[Project].[ProjectID], then [Tables].[Project].[ProjectId].
                    refobj.Value = refobj.Value.Replace("[ACL]", "[Tables]").Replace(".[ACL", ".[").Replace("ID]", "Id]");
                }

                // Checked separately from the rewrite above, on the value as it stands after it.
                if (refobj.Value.Contains("[ACL_"))
                {
                    // Subjects whose ACL_ part is removed whole; [_Fin_ is a partial prefix that
                    // matches any subject starting with it.
                    List<string> prefixedSubjects = new List<string> { "[_EarnedValue]", "[_Fin_", "[_Materials]", "[_PortfolioItems]", "[_RequestDemand]", "[_ResourceRequests]", "[ProjectTeamRequest]", "[TaskAssignmentRequest]" };

                    if (refobj.Value.Equals("[_ProjectDependencies].[ACL_ProjectDependencies]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[_ProjectDependencies].[ProjectTaskDependencies]", "[Tables].[ProjectTaskDependencies].[ProjectId]");
                    }
                    else if (refobj.Value.Equals("[StandardTaskTimeWorkflow].[ACL_Workgroup]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[StandardTaskTimeWorkflow].[_StandardTaskTime]", "[Tables].[StandardTaskTime].[WorkgroupId]");
                    }
                    else if (refobj.Value.Equals("[ProjectTimeWorkflow].[ACL_Project]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[ProjectTimeWorkflow].[_Time]", "[Tables].[Time].[ProjectId]");
                    }
                    else if (refobj.Value.Equals("[RequestTimeWorkflow].[ACL_Request]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[RequestTimeWorkflow].[_RequestTime]", "[Tables].[RequestTime].[RequestId]");
                    }
                    else if (refobj.Value.Equals("[_Invoice].[ACL_Invoice]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[_Invoice].[_Invoice]", "[Tables].[Invoice].[InvoiceID]");
                    }
                    else if (refobj.Value.Equals("[ProjectBaseline].[ACL_ProjectBaseline]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[ProjectBaseline].[ProjectBaseline]", "[Views].[CognosProjectBaseline].[ProjectId]");
                    }
                    else if (refobj.Value.Equals("[_Resource].[ACL_Resource]", StringComparison.Ordinal) ||
                             refobj.Value.Equals("[_ResourceConfidential].[ACL_ResourceCosts]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[_Resource].[_Resource]", "[Tables].[Resources].[ResourceId]");
                    }
                    else if (refobj.Value.Equals("[_Task].[ACL_Tasks]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[_Task].[_Task]", "[Tables].[Tasks].[TaskId]");
                    }
                    else if (refobj.Value.Equals("[_Time].[ACL_Workgroup]", StringComparison.Ordinal) ||
                             refobj.Value.Equals("[_Time].[ACL_StandardTaskTimeBilling]", StringComparison.Ordinal) ||
                             refobj.Value.Equals("[_Time].[ACL_StandardTaskTimeCost]", StringComparison.Ordinal))
                    {
                        // Time references are split by the enclosing query subject: inside |Time
                        // Combined they point to the combined time view, elsewhere to standard
                        // task time; the refobj must sit inside exactly one querySubject.
                        bool bTimeCombined = refobj.Ancestors(prefix + "querySubject").Single().Elements(prefix + "name").Any(y =>
                        {
                            XAttribute locale = y.Attribute("locale");
                            return locale != null && locale.Value.Equals("en-zw") && y.Value.Equals("|Time Combined", StringComparison.OrdinalIgnoreCase);
                        });

                        if (bTimeCombined)
                            RetargetQueryItem(refobj, "[Combined Time].[TimeCombined]", "[Views].[CognosTimeCombined].[WorkgroupId]");
                        else
                            RetargetQueryItem(refobj, "[_Time].[_StandardTaskTime]", "[Tables].[StandardTaskTime].[WorkgroupId]");
                    }
                    else if (refobj.Value.Equals("[_Time].[ACL_Project]", StringComparison.Ordinal) ||
                             refobj.Value.Equals("[_Time].[ACL_ProjectTimeBilling]", StringComparison.Ordinal) ||
                             refobj.Value.Equals("[_Time].[ACL_ProjectTimeCost]", StringComparison.Ordinal) ||
                             refobj.Value.Equals("[_Time].[ACL_ProjectTimeRevRec]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[_Time].[_ProjectTime]", "[Tables].[Time].[ProjectId]");
                    }
                    else if (refobj.Value.Equals("[_Time].[ACL_Request]", StringComparison.Ordinal) ||
                             refobj.Value.Equals("[_Time].[ACL_RequestTimeBilling]", StringComparison.Ordinal) ||
                             refobj.Value.Equals("[_Time].[ACL_RequestTimeCost]", StringComparison.Ordinal) ||
                             refobj.Value.Equals("[_Time].[ACL_RequestTimeRevRec]", StringComparison.Ordinal))
                    {
                        RetargetQueryItem(refobj, "[_Time].[_RequestTime]", "[Tables].[RequestTime].[RequestId]");
                    }
                    else
                    {
                        // Fallback for unlisted references: [_Materials].[ACL_Materials] becomes
                        // [_Materials].[Materials], while [Project].[ACL_Budget] loses only ACL
                        // and becomes [Project].[_Budget].
                        refobj.Value = refobj.Value.Replace(prefixedSubjects.Any(x => refobj.Value.StartsWith(x, StringComparison.Ordinal)) ? "ACL_" : "ACL", string.Empty);
                    }
                }
            }
        }

        /// <summary>
        /// Points the reference object and the element following it to new items.
        /// </summary>
        /// <param name="refobj">The reference object.</param>
        /// <param name="source">The new reference.</param>
        /// <param name="destination">The new value of the following element.</param>
        private static void RetargetQueryItem(XElement refobj, string source, string destination)
        {
            // Sets the reference and the next sibling's text. The sibling is cast to XElement, so
            // a text or comment node there throws InvalidCastException, and a refobj with no
            // following sibling only has its own value changed. Example: [_Invoice].[ACL_Invoice]
            // becomes [_Invoice].[_Invoice] and the next element becomes
            // [Tables].[Invoice].[InvoiceID].
            refobj.Value = source;
            XElement nextNode = (XElement)refobj.NextNode;
            if (nextNode != null)
            {
                nextNode.Value = destination;
            }
        }

        /// <summary>
        /// Adds the model name mapping.
        /// </summary>
        /// <param name="entity">The entity.</param>
        private void AddModelNameMapping(CognosModelNameMappingEntity entity)
        {
            // Inserts a non-UDF mapping row found by the traversal with page content NULL, custom
            // caption 0, empty caption, Modified 0 and CreatedOn now; the entity's Id and
            // PageContentId are not stored, and errors are logged only, so the traversal continues
            // past a failed insert.
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(1024);
                    sbSql.Append(" INSERT INTO Cognos_ModelNameMapping (Type, Namespace, ");
                    sbSql.Append("  Name, SearchPath, UDF, PageContentId, CustomCaption, Caption, Modified, AddedInRevision, ModifiedInRevision, BillingOfficeId, CreatedOn, UpdatedOn, Deleted, DataType ) ");
                    // Nine parameters fill the ? slots in column order; the other columns are
                    // literals.
                    sbSql.Append("VALUES(?, ?, ?, ?, ?, NULL, 0, '', 0, ?, ?, ?, GetDate(), NULL, 0, ?)");

                    ArrayList inputs = new ArrayList
							{
								new CPDBParameter("@Type", DbType.String, entity.Type),
								new CPDBParameter("@Namespace", DbType.String, entity.Namespace),
								new CPDBParameter("@Name", DbType.String, entity.Name),
								new CPDBParameter("@SearchPath", DbType.String, entity.SearchPath),
								new CPDBParameter("@UDF", DbType.Boolean, entity.UDF),
								new CPDBParameter("@AddedInRevision", DbType.Int32, entity.AddedInRevision),
								new CPDBParameter("@ModifiedInRevision", DbType.Int32, entity.ModifiedInRevision),
								new CPDBParameter("@BillingOfficeId", DbType.Guid, entity.BillingOfficeId),
								new CPDBParameter("@DataType", DbType.String, entity.DataType)
							};

                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                }
            }
            catch (Exception exp)
            {
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
        }

        /// <summary>
        /// Compresses the model folder into an encrypted archive.
        /// </summary>
        /// <param name="encryptionKey">The encryption key.</param>
        /// <returns></returns>
        private byte[] CompressModel(EncryptionKey encryptionKey = EncryptionKey.Private)
        {
            byte[] model = null;
            try
            {
                // Creates the model folder if needed, so a missing folder yields an empty archive
                // rather than an error.
                if (!Directory.Exists(ModelPath))
                    Directory.CreateDirectory(ModelPath);

                using (MemoryStream stream = new MemoryStream())
                {
                    // The archive is saved into the memory stream, with every entry AES-256
                    // encrypted under the password picked by encryptionKey.
                    using (ZipFile zip = new ZipFile(ModelArchiveFile))
                    {
                        zip.Encryption = EncryptionAlgorithm.WinZipAes256;
                        zip.Password = _encryptionKeys[(int)encryptionKey];
                        zip.CompressionLevel = CompressionLevel.BestCompression;
                        // Top-level files, minus the excluded ones, go to the archive root.
                        zip.AddFiles(Directory.GetFiles(ModelPath).Except(ExcludedFiles), false, string.Empty);

                        // Every subfolder at any depth is added under its own leaf name, so
                        // model\a\b\f.xml is stored as b/f.xml and nesting is flattened.
                        foreach (string directory in Directory.GetDirectories(ModelPath, "*", SearchOption.AllDirectories))
                        {
                            DirectoryInfo directoryInfo = new DirectoryInfo(directory);
                            // Exclusions are rebuilt per folder as <folder>\name to match the
                            // paths Directory.GetFiles returns.
                            IEnumerable<string> excludedFiles = _excludedFiles.Select(files => directoryInfo.FullName + "\\" + files);
                            zip.AddFiles(Directory.GetFiles(directory).Except(excludedFiles), false, directoryInfo.Name);
                        }

                        zip.Save(stream);
                        model = stream.ToArray();
                        // The folder is emptied only after the bytes are captured; the caller gets
                        // the archive while the disk copy is gone.
                        PurgeModelArtifacts();
                    }
                }
            }
            catch (Exception exp)
            {
                // On any failure the error is logged and null is returned; the purge step is not
                // reached.
                CognosGlobal.RaiseErrorToEventLog(exp);
                return null;
            }
            return model;
        }

        /// <summary>
        /// Constructs the model name mapping entity.
        /// </summary>
        /// <param name="node">The node.</param>
        /// <param name="defaultNamespace">The default namespace.</param>
        /// <returns></returns>
        private CognosModelNameMappingEntity ConstructModelNameMappingEntity(XElement node, string defaultNamespace)
        {
            // Builds a mapping entity from a model element: its first en-zw name gives Name, the
            // upward climb gives SearchPath and Namespace, and Type is the element's local name
            // (querySubject, folder, namespace or queryItem); any exception returns null.
            try
            {
                XElement nameNode = node.Elements(defaultNamespace + "name").Where(e => e.Attribute("locale").Value == "en-zw").ElementAt(0);
                string sSearchPath = (GetSearchPath(nameNode, nameNode.Value, defaultNamespace));
                string sNamespace = GetNamespace(nameNode, nameNode.Value, defaultNamespace);
                XElement datatypeNode = null;
                // Only query items get a data type, taken from their first datatype child; an item
                // without one stores an empty string.
                if (string.Compare(nameNode.Parent.Name.LocalName, "queryItem", true) == 0)
                {
                    if (node.Elements(defaultNamespace + "datatype").Count() > 0)
                    {
                        datatypeNode = node.Elements(defaultNamespace + "datatype").ElementAt(0);
                    }
                    else
                    {
                        datatypeNode = null;
                    }
                }
                // UDF detection by name and enclosing namespace; TraverseModelNode skips the
                // insert for entities marked as UDF.
                bool bUDF = IsUDF(nameNode.Value, sNamespace);

                // Incremented before use, so Id and PageContentId share the new value.
                iSeq = iSeq + 1;
                return new CognosModelNameMappingEntity()
                           {
                               Id = iSeq,
                               Type = nameNode.Parent.Name.LocalName,
                               Namespace = sNamespace,
                               Name = nameNode.Value,
                               SearchPath = sSearchPath,
                               UDF = bUDF,
                               PageContentId = iSeq.ToString(),
                               AddedInRevision = 0,
                               ModifiedInRevision = 0,
                               BillingOfficeId = Guid.Empty,
                               DataType = datatypeNode == null ? string.Empty : datatypeNode.Value
                           };
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Constructs the model name mapping entity.
        /// </summary>
        /// <param name="node">The node.</param>
        /// <param name="nsmgr">The NSMGR.</param>
        /// <returns></returns>
        private CognosModelNameMappingEntity ConstructModelNameMappingEntity(XmlNode node, XmlNamespaceManager nsmgr)
        {
            // XmlNode variant of the builder with no data type and no try/catch, so a missing
            // en-zw name throws.
            XmlNode nameNode = node.SelectSingleNode("ns:name[@locale='en-zw']", nsmgr);
            string sSearchPath = (GetSearchPath(nameNode, nameNode.InnerText, nsmgr));
            string sNamespace = GetNamespace(nameNode, nameNode.InnerText, nsmgr);
            bool bUDF = IsUDF(nameNode.InnerText, sNamespace);

            iSeq = iSeq + 1;
            return new CognosModelNameMappingEntity()
                       {
                           Id = iSeq,
                           Type = nameNode.ParentNode.Name,
                           Namespace = sNamespace,
                           Name = nameNode.InnerText,
                           SearchPath = sSearchPath,
                           UDF = bUDF,
                           PageContentId = iSeq.ToString(),
                           AddedInRevision = 0,
                           ModifiedInRevision = 0,
                           BillingOfficeId = Guid.Empty
                       };
        }

        /// <summary>
        /// Constructs the search path.
        /// </summary>
        /// <param name="udfEntity">The udf entity.</param>
        /// <returns></returns>
        private string ConstructSearchPath(UDFEntity udfEntity)
        {
            //Engagement is treated as special case, because UDFs have different structure than other entities. e.g. [QuerySubject].[_billing_office_id_ItemName] 
            return string.Compare(udfEntity.Entity, "Engagement", true) == 0 ?
                   string.Format(CultureInfo.InvariantCulture,"[{0}].[|{1}].[{2}_{3}]",
                                 ScriptUtility.GetBZLayerNamespace(udfEntity.Entity), udfEntity.Entity, udfEntity.BillingOfficeId.ToString(),
                                 udfEntity.ItemName) :
                    string.Format(CultureInfo.InvariantCulture,"[{0}].[|{1}].[{2}]",
                                 ScriptUtility.GetBZLayerNamespace(udfEntity.Entity), GetBusinessLayerQuerySubjectName(udfEntity.Entity),
                                 udfEntity.ItemName);
        }

        /// <summary>
        /// Constructs the search path.
        /// </summary>
        /// <param name="udfEntity">The udf entity.</param>
        /// <param name="extraName">Name of the extra.</param>
        /// <returns></returns>
        private string ConstructSearchPath(UDFEntity udfEntity, string extraName)
        {
            //Engagement is treated as special case, because UDFs have different structure than other entities. e.g. [QuerySubject].[_billing_office_id_ItemName] 
            return string.Compare(udfEntity.Entity, "Engagement", true) == 0 ?
                    string.Format(CultureInfo.InvariantCulture, "[{0}].[|{1}].[{2}_{3}{4}]",
                                 ScriptUtility.GetBZLayerNamespace(udfEntity.Entity), udfEntity.Entity, udfEntity.BillingOfficeId.ToString(),
                                 udfEntity.ItemName, extraName) :
                     string.Format(CultureInfo.InvariantCulture, "[{0}].[|{1}].[{2}{3}]",
                                 ScriptUtility.GetBZLayerNamespace(udfEntity.Entity), GetBusinessLayerQuerySubjectName(udfEntity.Entity),
                                 udfEntity.ItemName, extraName);
        }

        /// <summary>
        /// Extracts an encrypted model archive into the model folder.
        /// </summary>
        /// <param name="buffer">The archive.</param>
        /// <param name="encryptionKey">The encryption key.</param>
        /// <returns></returns>
        private bool DecompressModel(byte[] buffer, EncryptionKey encryptionKey = EncryptionKey.Private)
        {
            bool bDecompressed = false;

            // Creates the folder if needed, then purges it; if the purge fails nothing is
            // extracted and false is returned.
            if (!Directory.Exists(ModelPath))
                Directory.CreateDirectory(ModelPath);

            if (PurgeModelArtifacts())
            {
                using (MemoryStream stream = new MemoryStream(buffer))
                {
                    using (ZipFile zip = ZipFile.Read(stream))
                    {
                        zip.Encryption = EncryptionAlgorithm.WinZipAes256;
                        // A wrong password surfaces as BadPasswordException from extraction, which
                        // ImportModelRevision relies on to try the other key.
                        zip.Password = _encryptionKeys[(int)encryptionKey];
                        ExtractModelArchive(zip);
                    }
                }
                bDecompressed = true;
            }

            return bDecompressed;
        }

        /// <summary>
        /// Extracts all entries of the archive into the model folder, rejecting entries that resolve outside of it.
        /// </summary>
        /// <param name="zip">The archive.</param>
        private void ExtractModelArchive(ZipFile zip)
        {
            // Two passes. First every entry's resolved path is checked against the model folder
            // with a trailing separator, so an entry such as ..\x.txt, or one landing in a sibling
            // folder whose name only starts like the model folder's, throws InvalidDataException
            // before any file is written; then all entries are extracted, overwriting existing
            // files.
            string basePath = Path.GetFullPath(ModelPath);
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal))
                basePath += Path.DirectorySeparatorChar;

            foreach (ZipEntry entry in zip.Entries)
            {
                string targetPath = Path.GetFullPath(Path.Combine(basePath, entry.FileName));
                if (!targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
                    throw new InvalidDataException();
            }

            foreach (ZipEntry entry in zip.Entries)
            {
                entry.Extract(ModelPath, ExtractExistingFileAction.OverwriteSilently);
            }
        }

        /// <summary>
        /// Gets the name of the business layer query subject.
        /// </summary>
        /// <param name="entity">The entity.</param>
        /// <returns></returns>
        private string GetBusinessLayerQuerySubjectName(string entity)
        {
            // Budget entities map to plural query subject names, for example BudgetExpense gives
            // BudgetExpenses; any other entity is returned with its case kept, so Project stays
            // Project.
            string name;
            switch (entity.ToLower(CultureInfo.InvariantCulture))
            {
                case ("budget"):
                    name = "BudgetDetails";
                    break;
                case ("budgetexpense"):
                    name = "BudgetExpenses";
                    break;
                case ("budgetfixedfee"):
                    name = "BudgetFixedFees";
                    break;
                case ("budgetproduct"):
                    name = "BudgetProducts";
                    break;
                case ("budgetservice"):
                    name = "BudgetServices";
                    break;
                default:
                    name = entity;
                    break;
            }

            return name;
        }

        /// <summary>
        /// Gets the entities.
        /// </summary>
        /// <returns></returns>
        private string GetEntities()
        {
            // Quotes the supported entities for an IN list: Project and Task give
            // 'Project','Task', and an empty list gives ''.
            return string.Format(CultureInfo.InvariantCulture, "'{0}'", string.Join("','", ScriptUtility.GetSupportedUDFEntities()));
        }

        /// <summary>
        /// Gets the name of the model name mapping item.
        /// </summary>
        /// <param name="entity">The entity.</param>
        /// <returns></returns>
        private string GetModelNameMappingItemName(UDFEntity entity)
        {
            // Engagement items are prefixed with the billing office id and an underscore; every
            // other entity uses ItemName alone.
            return string.Compare(entity.Entity, "Engagement", true) != 0 ? entity.ItemName : string.Format(CultureInfo.InvariantCulture,"{0}_{1}", entity.BillingOfficeId.ToString(), entity.ItemName);
        }

        /// <summary>
        /// Loads the model revision selected by the query into the model folder.
        /// </summary>
        /// <param name="sql">The query returning the model.</param>
        /// <param name="inputs">The query parameters.</param>
        /// <returns></returns>
        private bool GetModelRevision(string sql, ArrayList inputs = null)
        {
            // Runs a query returning the model blob; no row, NULL or a non-binary value returns
            // false.
            byte[] model = null;
            using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
            {
                model = dal.ExecuteScalar(sql, inputs, CommandType.Text) as byte[];
            }
            if (model == null)
                return false;
            // Stored revisions are decrypted with the private key, matching the key
            // SaveModelRevision compresses with.
            return DecompressModel(model, EncryptionKey.Private);
        }

        /// <summary>
        /// Gets the namespace.
        /// </summary>
        /// <param name="node">The node.</param>
        /// <param name="nodeName">Name of the node.</param>
        /// <param name="defaultNamespace">The default namespace.</param>
        /// <returns></returns>
        private string GetNamespace(XElement node, string nodeName, string defaultNamespace)
        {
            // Same climb as GetSearchPath but keeps only the last name reached, the nearest
            // enclosing namespace's name; for a namespace's own name the loop does not run and
            // nodeName is returned. Example: queryItem ProjectCode1 in querySubject |Project in
            // namespace |Projects gives |Projects.
            string sParentNamespace = nodeName;
            while (string.Compare(node.Parent.Name.LocalName, "namespace", true) != 0)
            {
                node = node.Parent.Parent.Elements(defaultNamespace + "name").Where(e => e.Attribute("locale").Value == "en-zw").ElementAt(0);
                sParentNamespace = node.Value;
            }

            return sParentNamespace;
        }

        /// <summary>
        /// Gets the namespace.
        /// </summary>
        /// <param name="node">The node.</param>
        /// <param name="nodeName">Name of the node.</param>
        /// <param name="nsmgr">The NSMGR.</param>
        /// <returns></returns>
        private string GetNamespace(XmlNode node, string nodeName, XmlNamespaceManager nsmgr)
        {
            // XmlNode variant with the same prefix and null-result rules as the XmlNode
            // GetSearchPath.
            string sParentNamespace = nodeName;
            while (string.Compare(node.ParentNode.Name, "namespace", true) != 0)
            {
                node = node.ParentNode.ParentNode.SelectSingleNode("ns:name[@locale='en-zw']", nsmgr);
                sParentNamespace = node.InnerText;
            }

            return sParentNamespace;
        }

        /// <summary>
        /// Builds the report table for a user. The server report list is fetched outside the try,
        /// so its exceptions reach the caller; the stored procedure runs on the parameterless
        /// DBAccess connection, and any database error or an empty result returns null.
        /// </summary>
        private DataTable GetReports(Guid resourceId, bool isIe, Guid sessionId)
        {
            string reportList = ImportCognosReports(sessionId, resourceId, false);
            try
            {
                bool hideCognosRoster = !CognosSettings.CompanyProfile.ToUpper(CultureInfo.InvariantCulture).Equals("PSO");

                using (DBAccess dal = new DBAccess())
                {
                    ArrayList inputs = new ArrayList
							{
								new CPDBParameter("@UserId", DbType.Guid, resourceId),
								new CPDBParameter("@IEFlag", DbType.Boolean, isIe),
								new CPDBParameter("@CognosReportList", DbType.String, reportList)
							};

                    using (DataSet ds = dal.ExecuteDataSet("GetCPReports", inputs, CommandType.StoredProcedure))
                    {
                        if (ds.Tables.Count > 0)
                        {
                            return ds.Tables[0].Copy();
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Determines whether the specified NAME is UDF.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="sNamespace">The s namespace.</param>
        /// <returns>
        /// 	<c>true</c> if the specified NAME is UDF; otherwise, <c>false</c>.
        /// </returns>
        private bool IsUDF(string name, string sNamespace)
        {
            bool bUDF;
            // The namespace loses its first and last character, so |Projects yields Project; a
            // namespace shorter than two characters throws.
            string sEntity = sNamespace.Substring(1, sNamespace.Length - 2);

            // Static UDF names never count as UDFs. Engagement names carry a billing office
            // prefix, so _EngagementText or _EngagementCode may appear anywhere in them; other
            // entities must start with |<Entity>Text or |<Entity>Code, as |ProjectCode1 does in
            // |Projects.
            if (UDFEntity.IsStaticUDF(name))
                bUDF = false;
            else if (string.Compare(sEntity, "Engagement", true) == 0)
                bUDF = name.Contains(string.Format(CultureInfo.InvariantCulture,"_{0}Text", sEntity)) || name.Contains(string.Format(CultureInfo.InvariantCulture,"_{0}Code", sEntity));
            else
                bUDF = name.StartsWith(string.Format(CultureInfo.InvariantCulture,"|{0}Text", sEntity)) || name.StartsWith(string.Format(CultureInfo.InvariantCulture,"|{0}Code", sEntity));

            return bUDF;
        }

        /// <summary>
        /// Locks the record.
        /// </summary>
        /// <param name="lockType">Type of the lock.</param>
        /// <param name="RecordId">The record id.</param>
        /// <param name="sUserId">The s user id.</param>
        /// <param name="description">The description.</param>
        /// <returns></returns>
        private bool LockRecord(string lockType, Guid RecordId, string sUserId, string description)
        {
            // Takes a lock through the LockRecord procedure; true only means the call raised no
            // error, and sUserId is parsed as a Guid inside the try.
            bool bLock;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    ArrayList inputs = new ArrayList
							{
								new CPDBParameter("@RecordType", DbType.String, lockType),
								new CPDBParameter("@RecordId", DbType.Guid, RecordId),
								new CPDBParameter("@Description", DbType.String, description),
								new CPDBParameter("@CreatedBy", DbType.Guid, new Guid(sUserId)),
								new CPDBParameter("@LockedFrom", DbType.String, string.Empty)
							};

                    dal.ExecuteNonQuery("LockRecord", inputs, CommandType.StoredProcedure);
                    bLock = true;
                }
            }
            catch (Exception exp)
            {
                bLock = false;
                CognosGlobal.RaiseErrorToEventLog(exp);
            }
            return bLock;
        }

        /// <summary>
        /// Traverses the model node.
        /// </summary>
        /// <param name="root">The root.</param>
        /// <param name="nsmgr">The NSMGR.</param>
        private void TraverseModelNode(XmlNode root, XmlNamespaceManager nsmgr)
        {
            // Pre-order walk over the XmlNode model: the node's entity is built and, when not a
            // UDF, inserted before its children; the XPath union returns children in document
            // order.
            if (root != null)
            {
                CognosModelNameMappingEntity entity = ConstructModelNameMappingEntity(root, nsmgr);
                if (!entity.UDF)
                {
                    AddModelNameMapping(entity);
                }

                XmlNodeList children = root.SelectNodes("ns:querySubject | ns:folder | ns:namespace | ns:queryItem", nsmgr);

                foreach (XmlNode child in children)
                {
                    TraverseModelNode(child, nsmgr);
                }
            }
        }

        /// <summary>
        /// Traverses the model node.
        /// </summary>
        /// <param name="root">The root.</param>
        /// <param name="defaultNamespace">The default namespace.</param>
        private void TraverseModelNode(XElement root, string defaultNamespace)
        {
            // XElement walk with the same pre-order insert, but Union concatenates the four child
            // kinds, so all query subjects are visited before folders, then namespaces, then query
            // items, and iSeq values follow that order.
            if (root != null)
            {
                CognosModelNameMappingEntity entity = ConstructModelNameMappingEntity(root, defaultNamespace);
                if (!entity.UDF)
                {
                    AddModelNameMapping(entity);
                }

                IEnumerable<XElement> children = root.Elements(defaultNamespace + "querySubject").Union(root.Elements(defaultNamespace + "folder")).Union(root.Elements(defaultNamespace + "namespace")).Union(root.Elements(defaultNamespace + "queryItem"));

                foreach (XElement child in children)
                {
                    TraverseModelNode(child, defaultNamespace);
                }
            }
        }

        /// <summary>
        /// Uns the lock record.
        /// </summary>
        /// <param name="lockType">Type of the lock.</param>
        /// <param name="RecordId">The record id.</param>
        /// <param name="userId">The user id.</param>
        /// <returns></returns>
        private bool UnLockRecord(string lockType, Guid RecordId, Guid userId)
        {
            // Deletes only the locks this user created without a LockedFrom value; true means no
            // error, even when no row matched.
            bool bUnlock;
            try
            {
                using (DBAccess dal = new DBAccess(CognosSettings.ConnectionString))
                {
                    StringBuilder sbSql = new StringBuilder(256);

                    sbSql.Append("DELETE RecordLock ");
                    sbSql.Append("WHERE  RecordType = @RecordType ");
                    sbSql.Append("       AND RecordId = @RecordId ");
                    sbSql.Append("       AND CreatedBy = @CreatedBy AND ISNULL(LockedFrom,'')='' ");

                    ArrayList inputs = new ArrayList
							{
								new CPDBParameter("@RecordType", DbType.String, lockType),
								new CPDBParameter("@RecordId", DbType.Guid, RecordId),
								new CPDBParameter("@CreatedBy", DbType.Guid, userId)
							};

                    dal.ExecuteNonQuery(sbSql.ToString(), inputs, CommandType.Text);
                    bUnlock = true;
                }
            }
            catch (Exception exp)
            {
                bUnlock = false;
                CognosGlobal.RaiseErrorToEventLog(exp);
            }

            return bUnlock;
        }

        #endregion

        #endregion

        /// <summary>
        /// Index into _encryptionKeys: Private is used for revisions stored in the database and for
        /// base exports, Public for custom exports.
        /// </summary>
        public enum EncryptionKey
        {
            Private = 0,
            Public = 1,
        }
    }
}
