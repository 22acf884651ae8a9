/*
 * Lists the three targets a non-working day association can name.
 */
namespace Albezo.BusinessServices.WebEntities.NonWorkingDay
{
    public enum NonWorkingDayAssociation
    {
        Project,
        DemandCriteria,
        ServiceScheduler
    }
}
