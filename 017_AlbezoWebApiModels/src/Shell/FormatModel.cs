/*
 * A label variant with a Pcid and nested labels used as substitutions.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class FormatModel : LabelModel
    {
        public int Pcid { get; set; }

        public LabelModel[] Substitutions { get; set; }
    }
}
