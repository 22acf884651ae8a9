/*
 * A data-table header reports whether it marks the primary column.
 */
namespace Albezo.WebApi.Models.Shell
{
    public interface IDataTableHeader
    {
        bool PrimaryColumn { get; set; }
    }
}
