/*
 * Maps a column name to a metadata field for one entity type.
 */
using Albezo.CommonServices;
namespace Albezo.WebApi.Models.Tbl
{
    public class TblPNDColumnMappingModel
    {
        public AlbezoEntity Entity { get; set; }
        public string ColumnName { get; set; }
        public string MetadataField { get; set; }
    }
}
