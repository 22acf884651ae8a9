/*
 * Pairs a field name with Hidden and ReadOnly flags, both false by default.
 */
namespace Albezo.WebApi.Models.ResourceRequest
{
    public class ResourceRequestFieldAccessModel : BaseModel
    {
        public string Field { get; set; }

        public bool Hidden { get; set; }

        public bool ReadOnly { get; set; }
    }
}
