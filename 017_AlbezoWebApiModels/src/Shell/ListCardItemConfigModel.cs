/*
 * Row template for a list card: primary and alternate actions and a jagged array of cell rows.
 */
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class ListCardItemConfigModel : BaseModel
	{
		[DataMember]
		public ActionConfigModel Action { get; set; }

		[DataMember]
		public ActionConfigModel AlternateAction { get; set; }

        [DataMember]
        public ListCardCellConfigModel[][] Cells { get; set; }
	}
}
