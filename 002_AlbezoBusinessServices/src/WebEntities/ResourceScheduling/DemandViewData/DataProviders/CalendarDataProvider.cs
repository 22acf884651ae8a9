using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataSubProviders;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData.DataProviders
{
    /// <summary>
    /// Provider for Calendar DemandView data.
    /// </summary>
    public class CalendarDataProvider : BaseDataProvider
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CalendarDataProvider" /> class.
        /// </summary>
        /// <param name="demandViewSubProviderFactory">The sub-provider factory.</param>
        public CalendarDataProvider(IDemandViewSubProviderFactory demandViewSubProviderFactory)
            : base(DemandType.CalendarEntry)
        {
            demandViewSubProviderFactory.ArgumentIsNotNull(nameof(demandViewSubProviderFactory));

            this.SubProviderFactory = demandViewSubProviderFactory;
            // This provider handles only calendar-entry columns. With no UDFEntities set, it never
            // builds custom-field sub-providers.
            this.EntityTypes = new[] { AlbezoEntity.ResourceCalendarEntry };
        }
    }
}
