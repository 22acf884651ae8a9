/*
 * Looks up localized API error messages by numeric code from text files embedded in the assembly.
 * The first GetMessage call triggers a one-time, thread-safe load through the static Lazy field,
 * which builds one code-to-message dictionary per language. Later calls only read that cached map.
 * The requested language, or the current thread culture when none is given, falls back to English
 * when it is not in the supported list. A language or code with no entry yields an empty string.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;

namespace Albezo.CommonServices
{
    public class ApiErrorCodes : IApiErrorCodes
    {
        private const string USERERROR_PREFIX = "Albezo.CommonServices.cpExceptions";

        private static readonly Lazy<Dictionary<string, Dictionary<int, string>>> GlobalizedApiErrorCodes =
                new Lazy<Dictionary<string, Dictionary<int, string>>>(LoadErrorCodesFromEmbeddedResource);
        
        private static readonly List<string> SupportedLanguages = new List<string> { "de", "en", "es", "fr", "it", "nl", "pt" };

        public string GetMessage(int errorCode, string twoLetterISOLanguageName = null)
        {
            var language = twoLetterISOLanguageName ?? Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName;
            if (!SupportedLanguages.Contains(language))
            {
                language = "en";
            }

            Dictionary<int, string> messages;
            if (!GlobalizedApiErrorCodes.Value.TryGetValue(language, out messages))
            {
                return string.Empty;
            }

            string message;
            if (!messages.TryGetValue(errorCode, out message))
            {
                return string.Empty;
            }

            return message;
        }

        private static Dictionary<string, Dictionary<int, string>> LoadErrorCodesFromEmbeddedResource()
        {
            var thisAssembly = Assembly.GetExecutingAssembly();

            var globalizedApiErrorCodes = new Dictionary<string, Dictionary<int, string>>();
            // Matches names like the prefix followed by "-fr.txt". The pattern is not anchored, so
            // it can match inside a longer resource name, and a name with no match is filed under
            // English.
            var expression = new Regex(USERERROR_PREFIX + @"-(?<TwoLetterISOLanguageName>[a-z]{2})\.txt");
            
            foreach (var resourceName in thisAssembly.GetManifestResourceNames().Where(x => x.Contains(USERERROR_PREFIX)))
            {
                var messages = new Dictionary<int, string>();
                using (var resource = thisAssembly.GetManifestResourceStream(resourceName))
                {
                    if (resource == null)
                    {
                        continue;
                    }

                    using (var reader = new StreamReader(resource))
                    {
                        string line;
                        while ((line = reader.ReadLine()) != null)
                        {
                            var trimmedLine = line.Trim();
                            // Only lines starting with a dash are entries, and the dash stays part
                            // of the number, so "-101: Not found" is stored under key -101 with
                            // the text "Not found".
                            if (!trimmedLine.StartsWith("-"))
                            {
                                continue;
                            }

                            var delimiterIndex = trimmedLine.IndexOf(":", StringComparison.Ordinal);
                            // A dash line without a colon, with a non-integer before the colon, or
                            // with a repeated code throws. The exception escapes the Lazy and is
                            // rethrown on later GetMessage calls.
                            messages.Add(int.Parse(trimmedLine.Substring(0, delimiterIndex)), trimmedLine.Substring(delimiterIndex + 1).TrimStart());
                        }
                    }
                }

                var match = expression.Match(resourceName);
                var language = match.Success ? match.Groups["TwoLetterISOLanguageName"].Value : "en";
                // Two resources that resolve to the same language make Add throw.
                globalizedApiErrorCodes.Add(language, messages);
            }

            return globalizedApiErrorCodes;
        }
    }
}
