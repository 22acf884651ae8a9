/*
 * Holds three plain records with no logic. TblFilterDTO and TblViewDTO each pair an id and name
 * with an AlbezoEntity value. TblViewColumnDTO describes one column of a view: title, type,
 * control type, group, position, width, frozen flag, sort settings and search settings.
 */
using System;
using Albezo.CommonServices;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.WebEntities.Tbl
{
    public class TblFilterDTO
    {
        public Guid FilterId { get; set; }
        public string FilterName { get; set; }
        public AlbezoEntity Entity { get; set; }
    }

    public class TblViewDTO
    {
        public Guid ViewId { get; set; }
        public string ViewName { get; set; }
        public AlbezoEntity Entity { get; set; }
    }

    public class TblViewColumnDTO
    {
        public string ColumnTitle { get; set; }
        public string ColumnType { get; set; }
        public string ColumnName { get; set; }
        /// <summary>
        /// ControlType is an int, while ColumnType is a string.
        /// </summary>
        public int ControlType { get; set; }
        public string GroupName { get; set; }
        public int ColumnOrder { get; set; }
        public string MetadataField { get; set; }
        public bool Frozen { get; set; }
        /// <summary>
        /// SortColumnOrder is kept apart from ColumnOrder.
        /// </summary>
        public int SortColumnOrder { get; set; }
        public string SortOrder { get; set; }
        public int ColumnWidth { get; set; }
        public string SearchField { get; set; }
        public string SearchType { get; set; }
        public bool IsConfigurableField { get; set; }
    }
}
