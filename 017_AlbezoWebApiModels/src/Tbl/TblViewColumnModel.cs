/*
 * Describes one grid column: its title, type, name, metadata field, control type and group. It
 * also holds the display order, frozen state, width, sort position and direction, and search field
 * and type.
 */
namespace Albezo.WebApi.Models.Tbl
{
    public class TblViewColumnModel : BaseModel
    {
        public string ColumnTitle { get; set; }
        public string ColumnType { get; set; }
        public string ColumnName { get; set; }
        public string MetadataField { get; set; }
        public int ControlType { get; set; }
        public string GroupName { get; set; }
        public int ColumnOrder { get; set; }
        public bool Frozen { get; set; }
        public int SortColumnOrder { get; set; }
        public string SortOrder { get; set; }
        public int ColumnWidth { get; set; }
        public string SearchField { get; set; }
        public string SearchType { get; set; }
    }

}
