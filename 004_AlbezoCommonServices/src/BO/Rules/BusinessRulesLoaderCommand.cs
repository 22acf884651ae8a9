/*
 * Fetches the page content texts for a set of ids and, when an entity name is given, that entity's
 * metadata, then returns the filled command. Both Execute overloads end in one that builds a
 * command, sets its two inputs and calls DataPortal_Execute directly in the calling process.
 */
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Csla.Rules;
using System;
using System.Security.Principal;

namespace Albezo.CommonServices.BO.Rules
{
    [Serializable()]
    public class BusinessRulesLoaderCommand : BusinessRulesLoaderCommandBase<BusinessRulesLoaderCommand>
    {
        /// <summary>
        /// Page content keys, by name, of the job costing help and edit texts.
        /// </summary>
        public const string PageContent_JobCostingEditPageContentName_PlainText = "JobCostingEditPageContentName_PlainText";
        public const string PageContent_JobCostingHelpPageContentName_PlainText = "JobCostingHelpPageContentName_PlainText";

        #region Factory Methods

        /// <summary>
        /// Hides the generic base Execute so that callers get a result typed as this class.
        /// </summary>
        public static new BusinessRulesLoaderCommand Execute(MobileList<string> pageContentIds, string metaDataEntity = null)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            // The inputs must be set before DataPortal_Execute runs, because that method reads
            // them.
            var cmd = new BusinessRulesLoaderCommand();
            cmd.MetaDataEntity = metaDataEntity;
            cmd.PageContentIds = pageContentIds;
            // This is a direct call, so the load runs here, and the results are on cmd when it
            // returns.
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// The ids as a plain list.
        /// </summary>
        public static BusinessRulesLoaderCommand Execute(System.Collections.Generic.List<string> pageContentIds, string metaDataEntity = null)
        {
            // Copies the plain list into a MobileList and forwards it to the overload above.
            return Execute(new MobileList<string>(pageContentIds), metaDataEntity);
        }
        #endregion

    }
}
