/*
 * Runs the inherited business-rules loader for the given page-content ids and metadata entity
 * name, then adds the caption values fetched for the "address" key. Execute checks authorization,
 * calls DataPortal_Execute directly in the calling process instead of through the data portal, and
 * returns the filled command.
 */
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using System;
using Albezo.CommonServices.Shared.NameValueLists;
using System.Security;

namespace Albezo.BusinessServices.Customer
{
    [Serializable]
    public class CustomerBusinessRulesLoaderCommand : BusinessRulesLoaderCommandBase<CustomerBusinessRulesLoaderCommand>
    {

        public static readonly PropertyInfo<CaptionsNameValueList> CaptionsProperty = RegisterProperty(new PropertyInfo<CaptionsNameValueList>("Captions"));
       
        public CaptionsNameValueList Captions
        {
            get { return ReadProperty(CaptionsProperty); }
            // LoadProperty stores the list without running rules or marking the command changed.
            set { LoadProperty(CaptionsProperty, value); }
        }



        public static CustomerBusinessRulesLoaderCommand Execute(Csla.Core.MobileList<string> pageContentIds, string metaDataEntity)
        {
            // Throws SecurityException before any loading when CanExecuteCommand returns false.
            if (!CanExecuteCommand())
                throw new SecurityException("Not authorized to execute command");

            var cmd = new CustomerBusinessRulesLoaderCommand { MetaDataEntity = metaDataEntity, PageContentIds = pageContentIds };
            cmd.DataPortal_Execute();
            return cmd;
        }


        protected override void DataPortal_Execute()
        {
            // The base loader runs first, so its state is in place before Captions is filled.
            base.DataPortal_Execute();
            Captions = CaptionsNameValueList.GetCaptionsValues("address");
        }
    }

}
