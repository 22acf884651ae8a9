/*
 * Loads business rules for request pages through the shared loader base, then adds five display
 * captions: opportunity type, customer, engagement, invoice and product. Callers use the static
 * Execute, which checks permission, sets the metadata entity and page content ids, and runs
 * DataPortal_Execute in the same process. Each caption is the Description returned by
 * GetDescriptionCommand.GetCaptionDescription for a fixed pair of strings, so the values reflect
 * configuration at the time of the call.
 */
using System;
using System.Security;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;

namespace Albezo.BusinessServices.Request
{
    [Serializable]
    public class RequestBusinessRulesLoaderCommand : BusinessRulesLoaderCommandBase<RequestBusinessRulesLoaderCommand>
    {
        /// <summary>
        /// Used to get the Configured OpportunityType Caption
        /// </summary>
        public static readonly PropertyInfo<String> OpportunityTypeCaptionProperty = RegisterProperty<String>(new PropertyInfo<String>("OpportunityTypeCaption"));
        /// <summary>
        /// The Configured OpprotunityType Caption
        /// </summary>
        public string OpportunityTypeCaption
        {
            // ReadProperty and LoadProperty skip CSLA's authorization and rule checks, so the
            // captions can be read and set freely; every caption property below uses the same
            // pattern.
            get { return ReadProperty(OpportunityTypeCaptionProperty); }
            set { LoadProperty(OpportunityTypeCaptionProperty, value); }
        }

        /// <summary>
        /// Used to get Configured Customer Caption
        /// </summary>
        public static readonly PropertyInfo<String> CustomerCaptionProperty = RegisterProperty<String>(new PropertyInfo<String>("CustomerCaption"));
        /// <summary>
        /// Configured Customer Caption
        /// </summary>
        public string CustomerCaption
        {
            get { return ReadProperty(CustomerCaptionProperty); }
            set { LoadProperty(CustomerCaptionProperty, value); }
        }

        /// <summary>
        /// Used to get Configured Engagement Caption
        /// </summary>
        public static readonly PropertyInfo<String> EngagementCaptionProperty = RegisterProperty<String>(new PropertyInfo<String>("EngagementCaption"));
        /// <summary>
        /// Configured Engagement Caption
        /// </summary>
        public string EngagementCaption
        {
            get { return ReadProperty(EngagementCaptionProperty); }
            set { LoadProperty(EngagementCaptionProperty, value); }
        }

        /// <summary>
        /// Used to get Configured Invoice Caption
        /// </summary>
        public static readonly PropertyInfo<String> InvoiceCaptionProperty = RegisterProperty<String>(new PropertyInfo<String>("InvoiceCaption"));
        /// <summary>
        /// Configured Invoice Caption
        /// </summary>
        public string InvoiceCaption
        {
            get { return ReadProperty(InvoiceCaptionProperty); }
            set { LoadProperty(InvoiceCaptionProperty, value); }
        }


        /// <summary>
        /// Used to get Configured Product Caption
        /// </summary>
        public static readonly PropertyInfo<String> ProductCaptionProperty = RegisterProperty<String>(new PropertyInfo<String>("ProductCaption"));
        /// <summary>
        /// Configured Product Caption
        /// </summary>
        public string ProductCaption
        {
            get { return ReadProperty(ProductCaptionProperty); }
            set { LoadProperty(ProductCaptionProperty, value); }
        }


        /// <summary>
        /// Hides the base Execute with new, so this version returns this command type with its
        /// captions filled; a call made through the base type runs the base method instead.
        /// </summary>
        public static new RequestBusinessRulesLoaderCommand Execute(MobileList<string> pageContentIds, string metaDataEntity)
        {
            // Throws SecurityException before anything is created when CanExecuteCommand denies
            // the caller.
            if (!CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }
            // MetaDataEntity and PageContentIds are set in the initializer, so they are in place
            // before execution starts.
            var rulesLoader = new RequestBusinessRulesLoaderCommand() { MetaDataEntity=metaDataEntity,PageContentIds= pageContentIds };
            // Called directly rather than through the data portal, so the work runs locally and
            // the object returned is the one that was populated.
            rulesLoader.DataPortal_Execute();
            return rulesLoader;
        }
        protected override void DataPortal_Execute()
        {
            // The base execution runs first, and the caption lookups follow it; they take only
            // fixed string arguments.
            base.DataPortal_Execute();
            // Opportunity uses the pair Opportunity and OpportunityType, while the other four
            // captions share SingularTitle and differ only in the second argument.
            OpportunityTypeCaption = GetDescriptionCommand
                                         .GetCaptionDescription("Opportunity",
                                                                "OpportunityType").Description;
            CustomerCaption = GetDescriptionCommand
                                         .GetCaptionDescription("SingularTitle",
                                                                "Customer").Description;
            EngagementCaption = GetDescriptionCommand
                                         .GetCaptionDescription("SingularTitle",
                                                                "Engagement").Description;
            InvoiceCaption = GetDescriptionCommand
                                         .GetCaptionDescription("SingularTitle",
                                                                "Invoice").Description;
            ProductCaption = GetDescriptionCommand
                                         .GetCaptionDescription("SingularTitle",
                                                                "Product").Description;

        }
    }
}
