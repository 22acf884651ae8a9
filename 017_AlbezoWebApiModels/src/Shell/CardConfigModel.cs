/*
 * Abstract base for card configurations; each subclass supplies its card type and the labels it
 * collects.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
	public abstract class CardConfigModel : BaseModel, ICard, IFeature
	{
		[DataMember]
		public abstract CardType CardType { get; }

		[DataMember]
		public Container Container { get; set; }

		[DataMember]
		public string MetadataField
		{
			// Prefixes "Card" to the name and treats null as empty: name "Tasks" gives
			// "CardTasks", and a null name gives "Card".
			get { return "Card" + (Name ?? string.Empty); }
		}

		[DataMember]
		public string Name { get; set; }

		[DataMember]
		public bool Reactive { get; set; }

		public string RequiredFeatures { get; set; }

        #region ICard

        public abstract IEnumerable<ILabel> Labels { get; }

        #endregion ICard
    }
}
