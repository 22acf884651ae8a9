/*
 * Carries optional fiscal-period search criteria. Nullable members let a caller leave a criterion
 * unset instead of sending a default Guid or date.
 */
using System;

namespace Albezo.BusinessServices.WebEntities.FiscalPeriods
{

    public class FiscalPeriodFilterDTO
    {
        public DateTime? EndDate { get; set; }

        public Guid? FiscalPeriodId { get; set; }

        public Guid? FiscalYearId { get; set; }

        public string FiscalYearName { get; set; }

        public Guid? FPBillingOfficeId { get; set; }

        public string FPBillingOfficeName { get; set; }

        public string Period { get; set; }

        public DateTime? StartDate { get; set; }

    }
}
