/*
 * Data table configuration: header and footer column arrays, a separate data source for footer
 * rows, and resolver and filter resolver strings.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class DataTableModel : DataTableBaseModel
    {
        [DataMember]
        public string FilterResolver { get; set; }

        [DataMember]
        public string FooterDataSource { get; set; }

        [DataMember]
        public DataTableFooterModel[] Footers { get; set; }

        [DataMember]
        public DataTableHeaderModel[] Headers { get; set; }

        [DataMember]
        public string Resolver { get; set; }
    }
}
