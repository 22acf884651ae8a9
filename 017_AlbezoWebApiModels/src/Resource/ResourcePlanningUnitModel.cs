/*
 * Pairs a decimal day-conversion factor with a whole-number count of working days.
 */
namespace Albezo.WebApi.Models.Resource
{    
    public class ResourcePlanningUnitModel : BaseModel
    {
        public decimal ConversionDay { get; set; }
        public long WorkingDays { get; set; }
    }
}
