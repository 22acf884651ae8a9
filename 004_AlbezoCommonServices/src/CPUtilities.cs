/*
 * Static helpers for the service layer: reflection-based member access, database and command
 * creation with a configured timeout, CRC integrity checks, packing an error code into a message
 * string, and small validators. The command timeout and the API error code table are each loaded
 * once and cached in static fields. ValidateCRC reads the current HTTP request. When enforcement
 * is on, it compares the "crc" query value with GetCRC over the request body plus the "sno"
 * session GUID, and a mismatch ends the response with status 500.
 */
namespace Albezo.CommonServices
{
    using System;
    using System.Collections.Generic;
    using System.Configuration;
    using System.Data.Common;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Text;
    using System.Web;
    using System.Web.Configuration;
    using Csla;
    using Csla.Serialization.Mobile;
    using global::Ionic.Crc;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

    public static class CPUtilities
    {
        /// <summary>
        /// Seed passed to Crypto.GenerateKey in CreateDatabase; it produces the key that decrypts
        /// the SQLSettings value.
        /// </summary>
        internal const String CPSEED = "{CRYPTO-SEED-PLACEHOLDER}";
        private static int? _commandTimeOut;

        /// <summary>
        /// AppendCodeToMessage writes this separator between a message and its code, and
        /// ExtractCodeFromMessage splits on it, so both must use the same text.
        /// </summary>
        private const string Delimiter = "||!|!|";

        /// <summary>
        /// Lazy defers reading the embedded resource until ApiErrorCodes is first used, then reuses
        /// the table. Its default mode makes that first load thread-safe.
        /// </summary>
        private static readonly Lazy<Dictionary<int, string>> _apiErrorCodes =
            new Lazy<Dictionary<int, string>>(LoadErrorCodesFromEmbeddedResource);

        public static Dictionary<int, string> ApiErrorCodes => _apiErrorCodes.Value;

        private static int CommandTimeOut
        {
            get
            {
                // Reads the CommandTimeOut app setting once and caches it. A missing or
                // non-numeric value falls back to 30 seconds, and that fallback is cached too, so
                // later configuration changes are not picked up.
                return _commandTimeOut ??
                       (_commandTimeOut =
                           int.TryParse(ConfigurationManager.AppSettings["CommandTimeOut"], out int commandTimeOut)
                               ? commandTimeOut
                               : 30).Value;
            }
        }

        public static string AppendCodeToMessage(string message, int code)
        {
            if (!string.IsNullOrEmpty(message))
            {
                // For example, message "Not found" with code 404 gives "Not found||!|!|404". A
                // null or empty message is returned as is and the code is dropped.
                return $"{message}{Delimiter}{code.ToString()}";
            }

            return message;
        }

        internal static int GetCRC(string value, Guid sessionId)
        {
            var crc32 = new CRC32();
            // A null value skips hashing and returns this fixed number.
            var hashNumber = -739108616;
            if (value != null)
            {
                // The session GUID's default string form is appended before hashing, so the same
                // text gives different checksums in different sessions.
                value += sessionId.ToString();
                using (var ms = new MemoryStream(Encoding.UTF8.GetBytes(value)))
                {
                    hashNumber = crc32.GetCrc32(ms);
                }
            }

            return hashNumber;
        }

        internal static int GetCRC(Stream stream, Guid sessionId)
        {
            string value = null;
            // An empty stream leaves value null, so the fixed no-value number is returned.
            // Otherwise the whole stream is read from the start as UTF-8 and then rewound, so
            // later readers see the full body.
            if (stream.Length > 0)
            {
                if (stream.Position != 0)
                {
                    stream.Seek(0, SeekOrigin.Begin);
                }

                // The reader is not disposed, because disposing a StreamReader would close the
                // caller's stream.
                var sr = new StreamReader(stream, Encoding.UTF8);
                value = sr.ReadToEnd();
                stream.Seek(0, SeekOrigin.Begin);
            }

            return GetCRC(value, sessionId);
        }

        /// <summary>
        /// Members are looked up by name on the target's runtime type among public members. An
        /// unknown name gives a null PropertyInfo or MethodInfo and the next call throws, and an
        /// overloaded method name makes GetMethod throw AmbiguousMatchException.
        /// </summary>
        public static object CallByName(object target, string methodName, CallType callType, params object[] args)
        {
            switch (callType)
            {
                case CallType.Get:
                    PropertyInfo propertyGet = target.GetType().GetProperty(methodName);
                    // args are passed as index arguments, so for an ordinary property they must be
                    // empty.
                    var getValue = propertyGet.GetValue(target, args);
                    if (getValue == null)
                    {
                        return getValue;
                    }
                    else if (getValue.GetType().Equals(typeof(BO.DataTypes.IdentityField<string>)))
                    {
                        getValue = ((BO.DataTypes.IdentityField<string>)getValue).Id;
                    }
                    else if (getValue.GetType().Equals(typeof(BO.DataTypes.IdentityField<Guid>)))
                    {
                        getValue = ((BO.DataTypes.IdentityField<Guid>)getValue).Id;
                    }
                    else if (getValue.GetType().Equals(typeof(BO.DataTypes.IdentityField<Guid?>)))
                    {
                        getValue = ((BO.DataTypes.IdentityField<Guid?>)getValue).Id;
                    }
                    else if (getValue.GetType().Equals(typeof(BO.DataTypes.IdentityField<int>)))
                    {
                        getValue = ((BO.DataTypes.IdentityField<int>)getValue).Id;
                    }
                    else if (getValue.GetType().Equals(typeof(BO.DataTypes.IdentityField<int?>)))
                    {
                        getValue = ((BO.DataTypes.IdentityField<int?>)getValue).Id;
                    }

                    return getValue;
                case CallType.Let:
                case CallType.Set:
                    PropertyInfo propertySet = target.GetType().GetProperty(methodName);
                    // Let and Set behave the same: only args[0] is used as the new value, so at
                    // least one argument is required.
                    propertySet.SetValue(target, args[0], null);
                    return null; 
                case CallType.Method:
                    MethodInfo method = target.GetType().GetMethod(methodName);
                    // Returns the method's result, or null for a void method. An exception thrown
                    // inside the method arrives wrapped in TargetInvocationException.
                    return method.Invoke(target, args);
                default:
                    return null;     
            }
        }

        public static SqlDatabase CreateDatabase()
        {
            // The SQLSettings app setting is decrypted with a key generated from CPSEED, and the
            // result becomes the SqlDatabase connection string. The Crypto instance is disposed
            // once the database object has been built.
            using (var crypto = new Crypto())
            {
                var sqlSettings = ConfigurationManager.AppSettings["SQLSettings"];

                crypto.GenerateKey(CPSEED);
                sqlSettings = crypto.Decrypt(sqlSettings);
                return new SqlDatabase(sqlSettings);               
            }
        }

        public static string ExtractApiErrorCodeFromRuleName(string ruleName)
        {
            if (string.IsNullOrEmpty(ruleName) ||
                ruleName.IndexOf("ApiErrorCode", StringComparison.OrdinalIgnoreCase) == -1)
            {
                return string.Empty;
            }

            try
            {
                var queryParams = HttpUtility.ParseQueryString(new Uri(ruleName).Query);
                return queryParams["ApiErrorCode"] ?? string.Empty;
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        public static void ExtractCodeFromMessage(string message, out string outputMessage, out int code)
        {
            if (string.IsNullOrEmpty(message))
            {
                outputMessage = message;
                code = 0;
                return;
            }

            // Splitting "Not found||!|!|404" gives "Not found" and "404", so the code is 404. Any
            // text after a second separator is ignored. A non-numeric code part gives 0 but keeps
            // the part before the separator, and a message with no separator comes back whole with
            // code 0.
            string[] parts = message.Split(new[] { Delimiter }, StringSplitOptions.None);
            if (parts.Length > 1)
            {
                outputMessage = parts[0];
                if (!int.TryParse(parts[1], out code))
                {
                    code = 0;
                    return;
                }
            }
            else
            {
                outputMessage = message;
                code = 0;
            }
        }

        public static DayOfWeek GetPreviousWeekDay(string currentWeekDay)
        {
            // Parsing ignores case and also accepts numeric text, so "monday" and "1" both mean
            // Monday. Null or unparsable input is treated as Sunday, which then yields Saturday.
            if (!Enum.TryParse(currentWeekDay, true, out DayOfWeek today))
            {
                today = DayOfWeek.Sunday;
            }

            // Steps back one day and wraps Sunday (0) to Saturday (6); for example, Wednesday (3)
            // gives Tuesday (2).
            var iPreviousDay = (int)today - 1;
            if (iPreviousDay < 0)
            {
                iPreviousDay = 6;
            }

            return (DayOfWeek)iPreviousDay;
        }

        public static DbCommand GetSqlStringCommand(Database db, string query)
        {
            DbCommand command = db.GetSqlStringCommand(query);
            // Uses the cached configured timeout in seconds. The overloads that take
            // commandTimeOut use the caller's value instead.
            command.CommandTimeout = CommandTimeOut;
            return command;
        }

        public static DbCommand GetSqlStringCommand(Database db, string query, int commandTimeOut)
        {
            DbCommand command = db.GetSqlStringCommand(query);
            command.CommandTimeout = commandTimeOut;
            return command;
        }

        public static DbCommand GetStoredProcCommand(Database db, string storedProcedureName)
        {
            DbCommand command = db.GetStoredProcCommand(storedProcedureName);
            command.CommandTimeout = CommandTimeOut;
            return command;
        }

        public static DbCommand GetStoredProcCommand(Database db, string storedProcedureName, int commandTimeOut)
        {
            DbCommand command = db.GetStoredProcCommand(storedProcedureName);
            command.CommandTimeout = commandTimeOut;
            return command;
        }


        public static void RefreshValidationSettings()
        {
            try
            {
                // Runs only when the federation metadata setting is present. It passes that
                // location and the Web.config path under the application base directory to
                // ValidatingIssuerNameRegistry.WriteToConfig.
                if (!string.IsNullOrEmpty(WebConfigurationManager.AppSettings["ida:FederationMetadataLocation"]))
                {
                    string federationMetadataLocation = WebConfigurationManager.AppSettings["ida:FederationMetadataLocation"];
                    string path = AppDomain.CurrentDomain.BaseDirectory + "\\Web.config";
                    System.IdentityModel.Tokens.ValidatingIssuerNameRegistry.WriteToConfig(federationMetadataLocation, path);
                }
            }
            catch (Exception ex)
            {
                // Failures are first handed to the "SSO Policy" exception policy and then rethrown
                // with their original stack.
                ExceptionPolicy.HandleException(ex, "SSO Policy");
                throw;
            }
        }

        public static bool ValidateChar(string charValue)
        {
            if (string.IsNullOrEmpty(charValue))
            {
                return true; // empty string is valid
            }
            else if (charValue.Length > 1)
            {
                return false; // more than one char is not valid
            }

            // A single letter or digit passes, and since Char.IsLetterOrDigit follows Unicode
            // categories, non-Latin letters pass too. Symbols, spaces and punctuation fail.
            return Char.IsLetterOrDigit(charValue, 0);
        }

        public static void ValidateCRC()
        {
            var context = HttpContext.Current;
            if (context != null)
            {
                // A request with no crc value and no body passes before the setting is read. With
                // a body but no crc, and enforcement on, the missing crc counts as a mismatch.
                if (context.Request.QueryString["crc"] == null)
                {
                    if (context.Request.InputStream == null || context.Request.InputStream.Length == 0)
                    {
                        return;
                    }
                }

                // Only validate if this flag is set to true.
                if (bool.TryParse(ConfigurationManager.AppSettings["EnforceCRC"], out bool enforceCRC) && enforceCRC)
                {
                    var crc = 0;
                    // Short-circuiting puts the checksum comparison last. So sno is parsed only
                    // when crc is present and numeric, and Guid.Parse then throws if sno is
                    // missing or not a GUID.
                    if (context.Request.QueryString["crc"] == null ||
                        !int.TryParse(context.Request.QueryString["crc"], out crc)
                        || crc != GetCRC(context.Request.InputStream, Guid.Parse(context.Request.QueryString["sno"])))
                    {
                        Utility.RaiseMessageToEventLog(Albezo.CommonServices.Utility.CPEventSource.None,
                            EventLogEntryType.Error,
                            string.Format("{0}\nStackTrace:{1}", "ERROR - Data appears to have been tampered with as it fails to pass integrity check.",
                                Environment.StackTrace));
                        context.Response.StatusCode = 500;
                        context.Response.StatusDescription = "ERROR - Data appears to have been tampered with as it fails to pass integrity check.";
                        // Ends the request after logging. In ASP.NET, Response.End does this by
                        // throwing ThreadAbortException.
                        context.Response.End();
                    }
                }
            }
        }

        /// <summary>
        /// Unlike GetCRC, no session GUID is appended: the checksum covers only the UTF-8 bytes of
        /// value. A null value matches only the fixed no-value number.
        /// </summary>
        public static bool ValidateCRC(string value, int inCrc)
        {
            var crc32 = new CRC32();
            var hashNumber = -739108616;
            if (value != null)
            {
                using (var ms = new MemoryStream(Encoding.UTF8.GetBytes(value)))
                {
                    hashNumber = crc32.GetCrc32(ms);
                }
            }

            return hashNumber == inCrc;
        }

        public static bool ValidateGuid(string guid)
        {
            return Guid.TryParse(guid, out Guid g);
        }

        public static bool ValidateGuidList(string guidList)
        {
            // Empty entries are skipped, so a trailing comma or doubled commas are allowed. A
            // single invalid entry fails the whole list.
            var guids = guidList.Split(',');
            foreach (string guid in guids)
            {
                if (!string.IsNullOrEmpty(guid))
                {
                    if (!ValidateGuid(guid))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        public static bool ValidateStringList(string listValues, List<string> permittedValues, char separator)
        {
            // Blank input is valid before permitted values are even checked, while a non-blank
            // list with no permitted values is invalid. Each item must equal a permitted value
            // ignoring case, with no trimming, so "a, b" fails on " b".
            if (string.IsNullOrWhiteSpace(listValues))
            {
                return true;
            }

            if (permittedValues == null || permittedValues.Count == 0)
            {
                return false;
            }

            var values = listValues.Split(separator);
            foreach (var v in values)
            {
                if (!permittedValues.Contains(v, StringComparer.InvariantCultureIgnoreCase))
                {
                    return false;
                }
            }

            return true;
        }

        private static Dictionary<int, string> LoadErrorCodesFromEmbeddedResource()
        {
            var errorCodes = new Dictionary<int, string>();
            var assembly = Assembly.GetExecutingAssembly();
            using (Stream stream = assembly.GetManifestResourceStream("Albezo.CommonServices.cpExceptions.txt"))
            {
                if(stream==null)
                {
                    return errorCodes;
                }
                using (var reader = new StreamReader(stream))
                {
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        var trimmedLine = line.Trim();
                        // Only lines beginning with '-' after trimming are read, in the form
                        // "-1001: text". The number before the first colon, sign included, becomes
                        // the key, and the text after it becomes the value. A missing resource
                        // gives an empty table, while a duplicate code or a dash line without a
                        // colon throws. Lazy then caches that exception and rethrows it on every
                        // later access.
                        if (trimmedLine.StartsWith("-"))
                        {
                            int separatorIndex = trimmedLine.IndexOf(":", StringComparison.Ordinal);
                            errorCodes.Add(int.Parse(trimmedLine.Substring(0, separatorIndex)),
                                trimmedLine.Substring(separatorIndex + 1).TrimStart());
                        }
                    }
                }
            }

            return errorCodes;
        }
    }
}
