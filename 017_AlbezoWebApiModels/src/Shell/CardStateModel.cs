/*
 * Saved view state of one card: expanded or minimized, its container and the active primary
 * filter.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class CardStateModel : BaseModel
    {
        public bool Expanded { get; set; }

        public bool Minimized { get; set; }

        public string Name { get; set; }

        public Container Container { get; set; }

        public string PrimaryFilter { get; set; }
    }
}
