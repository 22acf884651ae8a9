/*
 * Abstract root of data tables and lists, holding only the data source string.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public abstract class DataTableBaseModel
    {
        [DataMember]
        public string DataSource { get; set; }
    }
}
