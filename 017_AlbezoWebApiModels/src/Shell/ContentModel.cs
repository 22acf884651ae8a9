/*
 * A label variant that adds a numeric Pcid to LabelModel.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class ContentModel : LabelModel
    {
        public int Pcid { get; set; }
    }
}
