using System;
using System.Threading.Tasks;

namespace Albezo.BusinessServices.Repositories.TitleDefinition
{
	/// <summary>
	///		Represents Title Definition
	/// </summary>
	public class TitleDefinitionDTO
	{
		/// <summary>
		///		The label used when displaying the titles
		/// </summary>
		public string Caption { get; set; }

		/// <summary>
		///		The title value (e.g. AA, PRJ, TASK)
		/// </summary>
		public string Item { get; set; }

		/// <summary>
		///		Id of the title definition
		/// </summary>
		public Guid TitleDefinitionDescriptionId { get; set; }

		/// <summary>
		///		Title definition type (e.g. EntityType, Project, Task, etc)
		/// </summary>
		public string TitleDefinitionType { get; set; }

		/// <summary>
		///		Indicates if a custom caption is used for display
		/// </summary>
		public bool UseCustomCaption { get; set; }
	}
}
