/*
 * Array of filter items for a list view card; when it is null, no filter labels are collected.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class ListViewCardFilterConfigModel : BaseModel
    {
        public ListViewCardFilterItemConfigModel[] Items { get; set; }
    }
}
