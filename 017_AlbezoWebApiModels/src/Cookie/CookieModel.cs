using System;

namespace Albezo.WebApi.Models.Cookie
{
	/// <summary>
	/// User defined cookie model.
	/// </summary>
	public class CookieModel
	{
		/// <summary>
		/// Gets or sets the resource identifier.
		/// </summary>
		public System.Guid ResourceId { get; set; }

		/// <summary>
		/// Gets or sets the object identifier.
		/// </summary>
		public string ObjId { get; set; }

		/// <summary>
		/// Gets or sets the object identifier 2.
		/// </summary>
		public string ObjId2 { get; set; }

		/// <summary>
		/// Gets or sets the object in XML 
		/// </summary>
		public string XmlStr { get; set; }

		/// <summary>
		/// Gets the date/time the item last updated.
		/// </summary>
		public DateTime UpdatedOn { get; set; }
	}
}
