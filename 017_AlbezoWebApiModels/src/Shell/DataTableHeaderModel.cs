/*
 * Data table column header with an optional action; PrimaryColumn defaults to true, as in the
 * footer.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class DataTableHeaderModel : DataTableHeaderBaseModel, IDataTableHeader
    {
        [DataMember]
        public ActionConfigModel Action { get; set; }

        [DataMember]
        public bool PrimaryColumn { get; set; } = true;
    }
}
