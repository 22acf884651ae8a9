/*
 * Holds one material row of a project as a read-only object with its project, product, date,
 * computed amount, currency and creator. GetMaterialInfo sends the data reader through the CSLA
 * child data portal to Child_Fetch, which hands it to Fetch to copy the current row into the
 * registered properties. MaterialInfoList calls it once per row after advancing the reader, so the
 * reader must already sit on a row.
 */
using System;
using System.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Project
{	

	[Serializable()]
	public class MaterialInfo : CPReadOnlyBase<MaterialInfo>
	{
	
		#region "Business Rules"

		#endregion

		#region "Properties"
		
		/// <summary>
		/// Each PropertyInfo registers its property through the lambda so CSLA knows its name. The
		/// getters read through GetProperty, and Fetch writes through LoadProperty, which sets a
		/// value without running business rules.
		/// </summary>
		public static readonly PropertyInfo<Guid> MaterialIdProperty = RegisterProperty<Guid>(p => p.MaterialId);
		public Guid MaterialId
		{
			get
			{
				return this.GetProperty(MaterialIdProperty);
			}
		}
		
		public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(p => p.ProjectId);
		public Guid ProjectId
		{
			get
			{
				return this.GetProperty(ProjectIdProperty);
			}
		}
		
		public static readonly PropertyInfo<string> ProjectNameProperty = RegisterProperty<string>(p => p.ProjectName);
		public string ProjectName
		{
			get
			{
				return this.GetProperty(ProjectNameProperty);
			}
		}
		
		public static readonly PropertyInfo<SmartDate> MaterialDateProperty = RegisterProperty<SmartDate>(p => p.MaterialDate);
		
		public SmartDate MaterialDate
		{
			get
			{
				return this.GetProperty(MaterialDateProperty);
			}
		}
		
		/// <summary>
		/// This is nullable because the query computes it as Quantity times NegotiatedCost, and SQL
		/// gives NULL if either one is NULL. With Quantity 4 and NegotiatedCost 2.50 it is 10.00.
		/// </summary>
		public static readonly PropertyInfo<decimal?> AmountProperty = RegisterProperty<decimal?>(p => p.Amount);
		public decimal? Amount
		{
			get
			{
				return this.GetProperty(AmountProperty);
			}
		}
		
		public static readonly PropertyInfo<string> NegotiatedCurProperty = RegisterProperty<string>(p => p.NegotiatedCur);
		public string NegotiatedCur
		{
			get
			{
				return this.GetProperty(NegotiatedCurProperty);
			}
		}

		public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(p => p.ProductId);
		public Guid ProductId
		{
			get
			{
				return this.GetProperty(ProductIdProperty);
			}
		}

		public static readonly PropertyInfo<string> ProductNameProperty = RegisterProperty<string>(p => p.ProductName);
		public string ProductName
		{
			get
			{
				return this.GetProperty(ProductNameProperty);
			}
		}

		/// <summary>
		/// Pairs the creator's id with a display name, which Fetch reads from the CreatedBy and
		/// CreatedByName columns.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
		public IdentityField<Guid> CreatedBy 
		{
			get
			{
				return this.GetProperty(CreatedByProperty);
			}
		}
	
		protected void InitializeReferenceTypeProperties()
		{
		}
		#endregion

		#region "Private Methods and Factory Methods"

		internal static MaterialInfo GetMaterialInfo(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<MaterialInfo>(reader);
		}

		protected void Child_Fetch(CPSafeDataReader reader)
		{
			this.Fetch(reader);	
		}

		/// <summary>
		/// Column names must match the aliases in MaterialInfoList's query, so renaming one there
		/// without changing it here breaks the load. Only the current row is read, and the reader
		/// is never advanced.
		/// </summary>
		private void Fetch(CPSafeDataReader reader)
		{
			this.LoadProperty(MaterialIdProperty, reader.GetGuid("MaterialId"));
			this.LoadProperty(ProjectIdProperty, reader.GetGuid("ProjectId"));
			this.LoadProperty(ProjectNameProperty, reader.GetString("ProjectName"));
			this.LoadProperty(MaterialDateProperty, reader.GetSmartDate("MaterialDate"));
			this.LoadProperty(AmountProperty, reader.GetNullableDecimal("Amount"));
			this.LoadProperty(NegotiatedCurProperty, reader.GetString("NegotiatedCur"));
			this.LoadProperty(ProductIdProperty, reader.GetGuid("ProductId"));
			this.LoadProperty(ProductNameProperty, reader.GetString("ProductName"));
			// The name comes from a left outer join, so it can be NULL for a creator with no
			// Resources row.
			this.LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName"));
		}
	#endregion
	}
}
