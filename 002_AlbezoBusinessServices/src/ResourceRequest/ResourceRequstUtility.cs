/*
 * Turns a resource request's history list into multi-line display text and flattens a request's
 * broken rules into one message string. FormatList renders every entry and FormatMostRecentHistory
 * renders only the first, both with the same block layout: a date line, then either a requested-by
 * block or a modified-by block, then the entry's details and a blank line. Labels come from
 * page-content lookups, caption descriptions and the Globalization object passed in, while detail
 * keys are translated through ResourceRequestCommand.GetStringLookup. The delimiter constants
 * define how a Details string is split.
 */
using System;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.ResourceRequest
{
    /// <summary>
    /// Extension methods on the history list and on ResourceRequestEntity, used to build display
    /// strings.
    /// </summary>
    public static class ResourceRequstUtility
    {
        /// <summary>
        /// Since Serialization information regarding draft changes is stored as a string variable, delimiters are used to specify different items
        /// 1st delimiter is for key-value pairs
        /// 2nd is for key and value pairs
        /// </summary>
        #region Serialization and Deserialization
        const string Delimiter1 = "|1|";
        /// <summary>
        /// Separates a detail key from its value inside one Delimiter1 item.
        /// </summary>
        const string Delimiter2 = "|2|";
        /// <summary>
        /// Marks where the structured part of Details begins. Only the text between the first and
        /// second occurrence is parsed, and anything after a second occurrence is ignored.
        /// </summary>
        const string Delimiter3 = "|3||";
        const string Delimiter4 = "|4||";
        #endregion

        /// <summary>
        /// Builds one text block per entry, in list order, with lines ended by "\r\n". A null list
        /// gives an empty string.
        /// </summary>
        public static string FormatList(this ResourceRequestHistoryEntityList list, Globalization oGlobal)
        {
            StringBuilder sbFormattedList = new StringBuilder(2048);
            int iCounter = 0;
            // All labels are fetched in one call up front and reused for every entry.
            var pcNames = PageContentNameValueList.GetStrings(new string[] {"70269", "75272", "99493", "90898", "75273", "92874",
                                                                                 "92871", "97756", "95617", "95618", "91421"});
            pcNames.GetPageContentValue("70269");
            // The singular captions for resource and workgroup are passed as the {0} argument of
            // the localized format strings below.
            string resourceDesc = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description;
            string workgroupDesc = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Workgroup").Description;
            if (list != null)
            {
                foreach (var entity in list)
                {
                    iCounter++;
                    // The date part is written with DateTime.ToString, so its format follows the
                    // current culture.
                    sbFormattedList.Append(entity.CreatedOn.Date.ToString());
                    sbFormattedList.Append("\r\n");
                    // Only the last entry in list order gets the requested-by block. For example,
                    // with 3 entries, entries 1 and 2 get the modified-by block and entry 3 gets
                    // the requested-by block.
                    if (iCounter == list.Count)
                    {
                        sbFormattedList.Append(pcNames.GetPageContentValue("75272")); //Requested By
                        sbFormattedList.Append(" ");
                        // Unlike the modified-by block, this line is written even when CreatedBy
                        // is empty.
                        sbFormattedList.Append(entity.CreatedBy.Name);
                        sbFormattedList.Append("\r\n");
                        if (!entity.HistoryRequestedResourceId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "99493", new string[] { resourceDesc })); //Requested {0}
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRequestedResourceId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryRMWorkgroupId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "90898", new string[] { workgroupDesc })); //Assigned {0} Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRMWorkgroupId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                    }
                    else
                    {
                        // Each field line is written only when that identity is non-empty, so an
                        // entry that changed only its status shows just the modified-by and status
                        // lines.
                        if (!entity.CreatedBy.IsEmpty)
                        {
                            sbFormattedList.Append(pcNames.GetPageContentValue("75273")); //Modified By
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.CreatedBy.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.Status.IsEmpty)
                        {
                            sbFormattedList.Append(pcNames.GetPageContentValue("92874")); //New Status
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.Status.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryResourceId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "92871", new string[] { resourceDesc })); //New {0} Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryResourceId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryRMResourceId.IsEmpty)
                        {
                            sbFormattedList.Append(pcNames.GetPageContentValue("97756")); //New RM Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRMResourceId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryRequestedResourceId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "95617", new string[] { resourceDesc })); //Requested {0} Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRequestedResourceId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryRMWorkgroupId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "95618", new string[] { workgroupDesc })); //New {0} Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRMWorkgroupId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                    }
                    // Worked example: Details "x|3||A|2|5|1|B" gives the segment "A|2|5|1|B",
                    // which is split into "A|2|5" and "B". The output is then A's lookup text
                    // followed by " 5" on one line and B's lookup text alone on the next.
                    if (entity.Details.Contains(Delimiter3))
                    {
                        // Index [1] is the text after the first Delimiter3, up to the next
                        // Delimiter3 if one exists.
                        string[] details = entity.Details.Split(new string[] { Delimiter3 }, StringSplitOptions.None)[1].Split(new string[] { Delimiter1 }, StringSplitOptions.None);
                        foreach (string dtl in details)
                        {
                            // Skips the empty items left by leading, trailing or doubled
                            // Delimiter1 separators.
                            if (string.Compare(dtl, string.Empty) != 0)
                            {
                                string[] splitDetails = dtl.Split(new string[] { Delimiter2 }, StringSplitOptions.None);

                                // An item without a Delimiter2 contributes only its translated
                                // key, with no value.
                                if (splitDetails.Length > 1)
                                {
                                    // The last argument is true only when the CompanyProfile
                                    // context entry, in upper case, equals "ITD". The value part
                                    // is appended as stored, without translation.
                                    sbFormattedList.Append(ResourceRequestCommand.GetStringLookup(oGlobal.LangId, splitDetails[0], Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper() == "ITD").sRet);
                                    sbFormattedList.Append(" ");
                                    sbFormattedList.Append(splitDetails[1]);
                                }
                                else
                                {
                                    sbFormattedList.Append(ResourceRequestCommand.GetStringLookup(oGlobal.LangId, splitDetails[0], Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper() == "ITD").sRet);
                                }

                                sbFormattedList.Append("\r\n");
                            }
                        }
                    }
                    else if (entity.Details.Length > 0)
                    {
                        // Details without Delimiter3 are shown whole as a note. Empty Details add
                        // no line.
                        sbFormattedList.Append(pcNames.GetPageContentValue("91421")); //Note
                        sbFormattedList.Append(" ");
                        sbFormattedList.Append(entity.Details);
                        sbFormattedList.Append("\r\n");
                    }
                    // The extra line break leaves a blank line between entries.
                    sbFormattedList.Append("\r\n");

                }
            }
            return sbFormattedList.ToString();
        }

        /// <summary>
        /// Renders only the first entry, using the same layout as FormatList. A null or empty list
        /// gives an empty string.
        /// </summary>
        public static string FormatMostRecentHistory(this ResourceRequestHistoryEntityList list, Globalization oGlobal)
        {
            StringBuilder sbFormattedList = new StringBuilder(2048);
            int iCounter = 0;
            var pcNames = PageContentNameValueList.GetStrings(new string[] {"70269", "75272", "99493", "90898", "75273", "92874",
                                                                                 "92871", "97756", "95617", "95618", "91421"});
            pcNames.GetPageContentValue("70269");
            string resourceDesc = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description;
            string workgroupDesc = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Workgroup").Description;
            if (list != null)
            {
                // The first entry in list order is taken as the most recent.
                ResourceRequestHistoryEntity entity = list.FirstOrDefault();
                if (entity != null)
                {
                    iCounter++;
                    sbFormattedList.Append(entity.CreatedOn.Date.ToString());
                    sbFormattedList.Append("\r\n");
                    // iCounter is always 1 here, so the requested-by block is used only when the
                    // list holds exactly one entry. With 4 entries, the first is rendered as a
                    // modification.
                    if (iCounter == list.Count)
                    {
                        sbFormattedList.Append(pcNames.GetPageContentValue("75272")); //Requested By
                        sbFormattedList.Append(" ");
                        sbFormattedList.Append(entity.CreatedBy.Name);
                        sbFormattedList.Append("\r\n");
                        if (!entity.HistoryRequestedResourceId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "99493", new string[] { resourceDesc })); //Requested {0}
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRequestedResourceId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryRMWorkgroupId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "90898", new string[] { workgroupDesc })); //Assigned {0} Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRMWorkgroupId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                    }
                    else
                    {
                        if (!entity.CreatedBy.IsEmpty)
                        {
                            sbFormattedList.Append(pcNames.GetPageContentValue("75273")); //Modified By
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.CreatedBy.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.Status.IsEmpty)
                        {
                            sbFormattedList.Append(pcNames.GetPageContentValue("92874")); //New Status
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.Status.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryResourceId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "92871", new string[] { resourceDesc })); //New {0} Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryResourceId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryRMResourceId.IsEmpty)
                        {
                            sbFormattedList.Append(pcNames.GetPageContentValue("97756")); //New RM Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRMResourceId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryRequestedResourceId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "95617", new string[] { resourceDesc })); //Requested {0} Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRequestedResourceId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                        if (!entity.HistoryRMWorkgroupId.IsEmpty)
                        {
                            sbFormattedList.Append(oGlobal.GetDString(oGlobal.LangId, oGlobal.CodeId, "95618", new string[] { workgroupDesc })); //New {0} Name
                            sbFormattedList.Append(" ");
                            sbFormattedList.Append(entity.HistoryRMWorkgroupId.Name);
                            sbFormattedList.Append("\r\n");
                        }
                    }
                    if (entity.Details.Contains(Delimiter3))
                    {
                        // Same parsing as in FormatList: the segment after the first Delimiter3 is
                        // split on Delimiter1, then each item is split on Delimiter2.
                        string[] details = entity.Details.Split(new string[] { Delimiter3 }, StringSplitOptions.None)[1].Split(new string[] { Delimiter1 }, StringSplitOptions.None);
                        foreach (string dtl in details)
                        {
                            if (string.Compare(dtl, string.Empty) != 0)
                            {
                                string[] splitDetails = dtl.Split(new string[] { Delimiter2 }, StringSplitOptions.None);

                                if (splitDetails.Length > 1)
                                {
                                    sbFormattedList.Append(ResourceRequestCommand.GetStringLookup(oGlobal.LangId, splitDetails[0], Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper() == "ITD").sRet);
                                    sbFormattedList.Append(" ");
                                    sbFormattedList.Append(splitDetails[1]);
                                }
                                else
                                {
                                    sbFormattedList.Append(ResourceRequestCommand.GetStringLookup(oGlobal.LangId, splitDetails[0], Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper() == "ITD").sRet);
                                }

                                sbFormattedList.Append("\r\n");
                            }
                        }
                    }
                    else if (entity.Details.Length > 0)
                    {
                        sbFormattedList.Append(pcNames.GetPageContentValue("91421")); //Note
                        sbFormattedList.Append(" ");
                        sbFormattedList.Append(entity.Details);
                        sbFormattedList.Append("\r\n");
                    }
                    // Ends the block with a blank line, as FormatList does for each entry.
                    sbFormattedList.Append("\r\n");
                }
            }
            return sbFormattedList.ToString();
        }

        /// <summary>
        /// Fetches a one-item page-content list and returns the value for that id.
        /// </summary>
        private static string GetPageContent(string sPagecontentId)
        {
            return PageContentNameValueList.GetStrings(new string[] { sPagecontentId }).GetPageContentValue(sPagecontentId);
        }
        /// <summary>
        /// For Formatting broken rule messages.
        /// </summary>
        /// <param name="entityRef"></param>
        /// <returns></returns>
        public static string RenderBrokenRulesMessages(this ResourceRequestEntity entityRef)
        {
            // A null entity or one with no broken rules gives an empty string.
            if (entityRef != null)
            {
                Csla.Rules.BrokenRulesCollection br = entityRef.GetAllBrokenRules();

                if (br.Count > 0)
                {
                    // The capacity of 50 characters per rule is only an initial size, and the
                    // builder grows as needed.
                    StringBuilder sb = new StringBuilder(50 * br.Count);

                    foreach (Csla.Rules.BrokenRule brk in br)
                    {
                        // Each rule becomes one "\n"-terminated line, using its Description, or
                        // RuleName when the description is null or empty.
                        if (string.IsNullOrEmpty(brk.Description))
                        {
                            sb.AppendFormat("{0}\n", brk.RuleName);
                        }
                        else
                        {
                            sb.AppendFormat("{0}\n", brk.Description);
                        }
                    }
                    return sb.ToString();
                }
            }
            return string.Empty;
        }
    }
}
