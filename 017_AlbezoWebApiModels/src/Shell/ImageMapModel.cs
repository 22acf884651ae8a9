/*
 * Holds one image for the True case and one for the False case.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class ImageMapModel
    {
        public ImageInfoModel False { get; set; }

        public ImageInfoModel True { get; set; }
    }
}
