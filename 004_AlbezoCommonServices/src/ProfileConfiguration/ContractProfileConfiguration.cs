/*
 * Declares slots for the contract profile's card layouts (a summary card plus standard cards), a
 * fixed parent container and the caller's execution context. The constructor sets only the
 * context, which it requires to be non-null, and leaves every card field at its default.
 */
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.Shell;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Albezo.CommonServices.ProfileConfiguration
{
    public partial class ContractProfileConfiguration : BaseProfileConfiguration, IProfileConfiguration
    {
        /// <summary>
        /// As a compile-time constant, every instance shares the Contract container, and it cannot
        /// change at run time.
        /// </summary>
        private const Container ParentContainer = Container.Contract;
        /// <summary>
        /// Readonly fields can only be set here or in a constructor, so any card without an
        /// initializer that no constructor sets stays null.
        /// </summary>
        private readonly StandardCardConfigModel _billingInfoCard;
        private readonly StandardCardConfigModel _billingRolesAndRatesCard;
        private readonly StandardCardConfigModel _contractLimitsCard;
        private readonly IExecutionContext _executionContext;
        private readonly StandardCardConfigModel _fixedFeesCard;
        private readonly StandardCardConfigModel _generalCard;
        private readonly StandardCardConfigModel _productsCard;
        private readonly StandardCardConfigModel _recordHistoryInformationCard;
        private readonly StandardCardConfigModel _relatedProjectsUdf;
        private readonly StandardCardConfigModel _requestProcessingRulesCard;
        private readonly StandardCardConfigModel _requestSlaCard;
        private readonly StandardCardConfigModel _revenueRecognitionCard;
        private readonly StandardCardConfigModel _splitBillingCard;
        private readonly SummaryCardConfigModel _summaryCard;
        private readonly StandardCardConfigModel _timeExpenseCard;
        private readonly StandardCardConfigModel _workLocationAndWorkCodesCard;

        /// <summary>
        /// Keeps the caller's context for the planning-unit labels. The layouts of the contract's
        /// own cards are not part of this source, so those fields stay empty and Get() leaves
        /// them out.
        /// </summary>
        public ContractProfileConfiguration(IExecutionContext executionContext)
        {
            // If the context is null, this throws ArgumentNullException naming the parameter, so
            // no instance is created.
            _executionContext = executionContext ?? throw new System.ArgumentNullException(nameof(executionContext));
        }
    }
}
