using System;
using System.Linq;
using System.Xml.Linq;
using cognosdotnet_10_2;

namespace Albezo.CommonServices.Cognos
{
    public partial class CognosUtils
    {
        /// <summary>
        /// Lists the reports the resource may open on the report server, as the
        /// &lt;reports&gt;&lt;report id=".." name=".." path=".."/&gt;&lt;/reports&gt; document that
        /// GetCPReports passes to the database (ids in the application's form). The content
        /// manager is signed on as the session sno, so it returns only what that user may see; an
        /// administrator's list is taken from the whole content store, a user's also from their
        /// own folders. Without the report server enabled the list is empty.
        /// </summary>
        private string ImportCognosReports(Guid sno, Guid resourceId, bool forAdmin)
        {
            var reports = new XElement("reports");
            if (CognosSettings.CognosEnabled)
            {
                using (var contentManagerService = GetContentManagerService1(sno))
                {
                    var searchPath = new searchPathMultipleObject { Value = forAdmin ? "/content//report" : "/content//report|~/folder[@name='My Folders']//report" };
                    var properties = new[] { propEnum.storeID, propEnum.defaultName, propEnum.searchPath };
                    var found = contentManagerService.query(searchPath, properties, new sort[0], new queryOptions()) ?? new baseClass[0];
                    reports.Add(found.Select(report => new XElement("report",
                        new XAttribute("id", Utility.ConvertCognosToAlbezoId(report.storeID.value.Value)),
                        new XAttribute("name", report.defaultName?.value ?? string.Empty),
                        new XAttribute("path", report.searchPath?.value ?? string.Empty))));
                    contentManagerService.logoff();
                }
            }

            return reports.ToString(SaveOptions.DisableFormatting);
        }
    }
}
