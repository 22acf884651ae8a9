/*
 * Which set of records a list view shows. All is 0 and Custom is 4.
 */
namespace Albezo.WebApi.Models.Shell
{
    public enum ListViewType
    {
        All,
        Recent,
        Favorite,
        MyEntities,
        Custom
    }
}
