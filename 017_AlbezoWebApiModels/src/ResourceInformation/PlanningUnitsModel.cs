/*
 * Holds seven string properties, one per planning area such as budget, project or time. It is a
 * plain data model derived from BaseModel, and nothing here parses or checks the values.
 */
namespace Albezo.WebApi.Models.ResourceInformation
{
    public class PlanningUnitsModel : BaseModel
    {
        public string Budget { get; set; }

        public string Opportunity { get; set; }

        public string Project { get; set; }

        public string ProjectedResources { get; set; }

        public string RequestDemand { get; set; }

        public string ResourcePlanner { get; set; }

        public string Time { get; set; }
    }
}
