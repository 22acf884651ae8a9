/*
 * Wraps a list view card configuration with its own label and tooltip; the card's Labels does not
 * include this wrapper.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
	public class ListViewConfigurationModel : BaseModel, ILabel
	{
		[DataMember]
		public ListViewCardConfigModel Card { get; set; }

        #region ILabel

        [DataMember]
        public string Label { get; set; }

        public LabelModel LabelConfig { get; set; }

        [DataMember]
        public string Tooltip { get; set; }

        public LabelModel TooltipConfig { get; set; }

        #endregion ILabel
    }
}
