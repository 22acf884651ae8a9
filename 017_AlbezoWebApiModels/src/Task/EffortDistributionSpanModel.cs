/*
 * Holds one effort amount spread over a range of integer offsets, from OffsetStart to OffsetEnd.
 */
namespace Albezo.WebApi.Models.Task
{
    public class EffortDistributionSpanModel : BaseModel
    {
        public decimal Effort { get; set; }
        public int OffsetEnd { get; set; }
        public int OffsetStart { get; set; }
    }
}
