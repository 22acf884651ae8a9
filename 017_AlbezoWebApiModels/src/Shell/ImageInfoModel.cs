/*
 * Describes an image by path and text color, with an IsMdIcon flag.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class ImageInfoModel
    {
        public bool IsMdIcon { get; set; }

        public string Path { get; set; }

        public string TextColor { get; set; }
    }
}
