/*
 * Content strings keyed by integer id for one language and terminology mode. The dictionary starts
 * empty, and callers outside the class cannot replace it.
 */
namespace Albezo.WebApi.Models.ContentStrings
{
    public class ContentStringsModel : BaseModel
    {
        public ContentStringsModel()
        {
            ContentStrings = new Dictionary<int, string>();
        }

        public IDictionary<int, string> ContentStrings { get; private set; }

        public string Language { get; set; }

        public string TerminologyMode { get; set; }
    }
}
