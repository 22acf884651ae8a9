using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Csla.Rules;
using System;
using System.Security.Principal;

namespace Albezo.CommonServices.BO.Rules
{
    /// <summary>
    /// Concrete loader; its Execute hides the base one so callers get the derived type back.
    /// </summary>
    [Serializable()]
    public class BusinessRulesLoaderCommand : BusinessRulesLoaderCommandBase<BusinessRulesLoaderCommand>
    {
        #region Factory Methods

        public static new BusinessRulesLoaderCommand Execute(MobileList<string> pageContentIds, string metaDataEntity)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var cmd = new BusinessRulesLoaderCommand();
            cmd.MetaDataEntity = metaDataEntity;
            cmd.PageContentIds = pageContentIds;
            // Runs locally in the calling process, as the base Execute does.
            cmd.DataPortal_Execute();
            return cmd;
        }
        #endregion

    }
}
