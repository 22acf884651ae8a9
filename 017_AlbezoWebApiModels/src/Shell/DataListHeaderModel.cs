/*
 * Column header for a data list, adding header actions, per-cell actions and their resolver, color
 * and filter fields, and legends. ListViewCardConfigModel collects Actions, Legends and
 * CellActions when it builds its labels.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class DataListHeaderModel : DataTableHeaderBaseModel
    {
        [DataMember]
        public ActionConfigModel[] Actions { get; set; }

        [DataMember]
        public string CellActionResolver { get; set; }

        [DataMember]
        public ActionConfigModel[] CellActions { get; set; }

        [DataMember]
        public string ColorField { get; set; }

        [DataMember]
        public string ColorOutlineField { get; set; }

        [DataMember]
        public string FilterField { get; set; }

        [DataMember]
        public string FilterResolver { get; set; }

        [DataMember]
        public LegendModel[] Legends { get; set; }
    }
}
