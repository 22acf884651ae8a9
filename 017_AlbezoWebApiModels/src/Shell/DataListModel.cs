using System.Linq;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Data list whose Shape names the fields to request.
    /// </summary>
    [DataContract]
    public class DataListModel : DataTableBaseModel
    {
        /// <summary>
        /// Not serialized; only feeds Shape.
        /// </summary>
        public string[] AdditionalFields { get; set; }

        [DataMember]
        public string EntityField { get; set; }

        [DataMember]
        public DataListHeaderModel[] Headers { get; set; }

        [DataMember]
        public string Shape
        {
            get
            {
                // Takes every non-empty header value, then adds EntityField and any
                // AdditionalFields. Example: headers "Name","Code","Status", EntityField "id"
                // gives "name,code,status,id". Headers must not be null.
                return string.Join(",", Headers.Where(x => !string.IsNullOrEmpty(x.Value)).Select(x => x.Value).Append(EntityField).Concat(AdditionalFields != null ? AdditionalFields.Select(x => x) : Enumerable.Empty<string>()));
            }
        }
    }
}
