namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Primary filter of a data list; its name in lower case is the filter key (ListViewStateModel
    /// starts on "recent").
    /// </summary>
    public enum DataListActionFilterTypeEnum
    {
        Recent
    }
}
