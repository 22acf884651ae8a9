using System;
using System.Text;
using Albezo.CommonServices.BO.Globalization;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// Utility functions used by the Albezo.BusinessServices.Opportunity project.
    /// </summary>
    public static class OpportunityUtility
    {
        #region Helper Functions
        /// <summary>
        /// History traces separate lines with Delimiter1 and words within a line with Delimiter2;
        /// Delimiter3 and Delimiter4 are not used in this file.
        /// </summary>
        private const string Delimiter1 = "|1||";
        private const string Delimiter2 = "|2||";
        private const string Delimiter3 = "|3||";
        private const string Delimiter4 = "|4||";

        /// <summary>
        /// Formats the History and Comments from a list into a format that can be displayed.
        /// Trace delimiters are turned into spaces and line breaks.
        /// </summary>
        /// <param name="list">List of OpportunityCustomerHistoryEntity</param>
        /// <returns>A formatted string rendering of the OpportunityCustomerHistoryEntities.</returns>
        public static string FormatList(this OpportunityCustomerHistoryEntityList list)
        {
            // The 512 is only an initial capacity; the builder grows as needed.
            var tempBuilder = new StringBuilder(512);
            
            // The text for key "70269" is the label printed before each non-empty comment, and it
            // is looked up even when the list is null.
            var pageContent = PageContentNameValueList.GetStrings(new[] { "70269" });
            var comments = pageContent.GetPageContentValue("70269");

            // A null list yields an empty string, not an exception.
            if (list != null)
            {
                foreach (var entity in list)
                {
                    tempBuilder.Append(entity.CreatedOn.Date.ToString());
                    tempBuilder.Append("\r\n");

                    // Delimiter2 becomes a space before splitting, so "a|2||b|1||c" prints as the
                    // lines "a b" and "c".
                    var trace = entity.Trace.Replace(Delimiter2, " ");
                    // StringSplitOptions.None keeps empty pieces, so neighbouring delimiters or
                    // one at either end print blank lines.
                    var tracearray = trace.Split(new string[]{Delimiter1}, StringSplitOptions.None);
                    foreach (var traceLine in tracearray)
                    {
                        tempBuilder.Append(traceLine);
                        tempBuilder.Append("\r\n");
                    }

                    // Comments must not be null, because its Length is read directly; an empty
                    // comment prints no label line.
                    if (entity.Comments.Length > 0)
                    {
                        tempBuilder.Append(comments);
                        tempBuilder.Append(" ");
                        tempBuilder.Append(entity.Comments);
                        tempBuilder.Append("\r\n");
                    }

                    // A blank line separates one entity's block from the next.
                    tempBuilder.Append("\r\n");
                }
            }

            return tempBuilder.ToString();
        }

        /// <summary>
        /// Formats a list of error messages to display on the client
        /// </summary>
        /// <param name="entityRef">Opportunity whose broken rules are rendered</param>
        /// <returns>The broken rules converted to formatted string rendering</returns>
        public static string RenderBrokenRulesMessages(this OpportunityEntity entityRef)
        {
            if (entityRef != null)
            {
                var errorListCollection = entityRef.GetAllBrokenRules();
                if (errorListCollection.Count > 0)
                {
                    // The capacity allows about 50 characters per message, for example 150 for
                    // three broken rules.
                    var tempBuilder = new StringBuilder(50 * errorListCollection.Count);
                    foreach (var error in errorListCollection)
                    {
                        if (string.IsNullOrEmpty(error.Description))
                        {
                            // When a rule has no description, its rule name is shown so the
                            // message line is never blank.
                            tempBuilder.AppendFormat("{0}\\n", error.RuleName);
                        }
                        else
                        {
                            // The escaped "\\n" writes a backslash and an n, not a newline, so the
                            // client must interpret that sequence.
                            tempBuilder.AppendFormat("{0}\\n", error.Description);
                        }
                    }
                    return tempBuilder.ToString();
                }
            }
            // A null entity or one with no broken rules gives an empty string.
            return String.Empty;
        }
        #endregion
    }
}
