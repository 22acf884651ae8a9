using System;

namespace Albezo.WebApi.Models.EntityAccess
{
	/// <summary>
	/// Represents the access check results.
	/// </summary>
	public class EntityAccessModel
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
		/// Gets the action on the entity.
		/// </summary>
		public AccessActions Action { get; set; }

		/// <summary>
		/// Gets value indicating whether the target user may access the entity.
		/// </summary>
		public bool IsAllowed { get; set; }
	}
}
