/*
 * Maps one column name to a metadata field for an AlbezoEntity value, with no logic of its own.
 */
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.WebEntities.Tbl
{
    public class TblPNDColumnMappingDTO
    {
        public AlbezoEntity Entity { get; set; }
        public string ColumnName { get; set; }
        public string MetadataField { get; set; }
    }
}
