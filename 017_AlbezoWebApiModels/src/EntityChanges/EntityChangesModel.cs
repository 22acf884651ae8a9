using System;

namespace Albezo.WebApi.Models.EntityChanges
{
	/// <summary>
	/// Represents a list of entities that a user may have changed.
	/// </summary>
	public class EntityChangesModel
	{
		/// <summary>
		/// Gets the unique identifier of the entity.
		/// </summary>
		public Guid EntityId { get; set; }

		/// <summary>
		/// Gets the type name of the entity if known.
		/// </summary>
		public string EntityType { get; set; }

		/// <summary>
		/// Gets the type of connections the target user has with the changed entity.
		/// </summary>
		public string ListenerGroup { get; set; }

		/// <summary>
		///   Gets the resource account unique identifier of the target user.
		/// </summary>
		public Guid ResourceId { get; set; }
	}
}
