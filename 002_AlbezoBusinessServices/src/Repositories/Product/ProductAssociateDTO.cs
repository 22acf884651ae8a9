using System;

namespace Albezo.BusinessServices.Repositories.Product
{
	/// <summary>
	/// DTO for GetAssociateProductList stored procedure
	/// </summary>
	public class ProductAssociateDTO
	{
		/// <summary>
		/// Entity Id.
		/// </summary>
		public Guid EntityId { get; set; }
		/// <summary>
		/// Entity Name.
		/// </summary>
		public string EntityName { get; set; }
		/// <summary>
		/// Parent Product Category Id.
		/// </summary>
		public Guid ParentProductCategoryId { get; set; }
		/// <summary>
		/// Is he entity his primary product item.
		/// </summary>
		public bool PrimaryItem { get; set; }
		/// <summary>
		/// Product Category Id.
		/// </summary>
		public Guid ProductCategoryId { get; set; }
		/// <summary>
		/// Product Category Name.
		/// </summary>
		public string ProductCategoryName { get; set; }
		/// <summary>
		/// Product Id.
		/// </summary>
		public Guid ProductId { get; set; }
		/// <summary>
		/// Product Name.
		/// </summary>
		public string ProductName { get; set; }
	}
}
