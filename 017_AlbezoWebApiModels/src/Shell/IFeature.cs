/*
 * Lets an item state the features it needs, as one string.
 */
namespace Albezo.WebApi.Models.Shell
{
    public interface IFeature
    {
        string RequiredFeatures { get; set; }
    }
}
