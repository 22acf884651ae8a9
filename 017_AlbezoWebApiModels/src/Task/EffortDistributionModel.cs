/*
 * Holds one effort amount tied to an integer date offset; tasks, assignments and entities hold
 * lists of these.
 */
namespace Albezo.WebApi.Models.Task
{
    public class EffortDistributionModel : BaseModel
    {
        public decimal Effort { get; set; }
        public int OffsetDate { get; set; }
    }
}
