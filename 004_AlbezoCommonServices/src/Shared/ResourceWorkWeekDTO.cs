/*
 * Row type for the work-week result set. The repository copies these flags into
 * ResourceInformationDTO.WorkWeek, Monday first and Sunday last.
 */
namespace Albezo.CommonServices.Shared
{
    public class ResourceWorkWeekDTO
    {
        public bool Friday { get; set; }

        public bool Monday { get; set; }

        public bool Saturday { get; set; }

        public bool Sunday { get; set; }

        public bool Thursday { get; set; }

        public bool Tuesday { get; set; }

        public bool Wednesday { get; set; }
    }
}
