/*
 * Footer column of a data table; PrimaryColumn defaults to true instead of false.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class DataTableFooterModel : DataTableColumnBaseModel, IDataTableHeader, IFeature
    {
        [DataMember]
        public bool PrimaryColumn { get; set; } = true;
    }
}
