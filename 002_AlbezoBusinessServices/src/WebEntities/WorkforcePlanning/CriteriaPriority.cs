/*
 * Holds one criteria priority entry returned by GetPriority: its code, default order and
 * description.
 */
namespace Albezo.BusinessServices.WebEntities.WorkforcePlanning
{
    public class CriteriaPriority
    {
        public string Code { get; set; }

        public int DefaultOrder { get; set; }

        public string Description { get; set; }
    }
}
