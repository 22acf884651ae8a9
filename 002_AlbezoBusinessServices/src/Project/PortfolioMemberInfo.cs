/*
 * Holds one portfolio that contains a project as a read-only object: the portfolio, its category,
 * creator, manager and the project. GetPortfolioMemberInfo sends the reader through the CSLA child
 * data portal to Child_Fetch, which lets Fetch copy the current row into the registered
 * properties. PortfolioMemberInfoList calls it once for each row it reads.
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
	public class PortfolioMemberInfo : CPReadOnlyBase<PortfolioMemberInfo>
	{
	
		#region "Business Rules"

		#endregion

		#region "Properties"
		
		/// <summary>
		/// Values are only written through LoadProperty in Fetch, so the getters return what the
		/// loaded row held, and nothing here lets a caller change them.
		/// </summary>
		public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(p => p.PortfolioId);
		public Guid PortfolioId
		{
			get
			{
				return this.GetProperty(PortfolioIdProperty);
			}
		}

		public static readonly PropertyInfo<Guid> PortfolioCategoryIdProperty = RegisterProperty<Guid>(p => p.PortfolioCategoryId);
		public Guid PortfolioCategoryId
		{
			get
			{
				return this.GetProperty(PortfolioCategoryIdProperty);
			}
		}

		public static readonly PropertyInfo<string> PortfolioCategoryNameProperty = RegisterProperty<string>(p => p.PortfolioCategoryName);
		public string PortfolioCategoryName
		{
			get
			{
				return this.GetProperty(PortfolioCategoryNameProperty);
			}
		}

		public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
		public string Name
		{
			get
			{
				return this.GetProperty(NameProperty);
			}
		}
		
		public static readonly PropertyInfo<string> DescriptionProperty =  RegisterProperty<string>(p => p.Description);
		public string Description
		{
			get
			{
				return this.GetProperty(DescriptionProperty);
			}
		}
		
		/// <summary>
		/// Read from the CreatedById column rather than a column named CreatedBy, so the property
		/// name and the column name differ.
		/// </summary>
		public static readonly PropertyInfo<Guid> CreatedByProperty =  RegisterProperty<Guid>(p => p.CreatedBy);
		public Guid CreatedBy
		{
			get
			{
				return this.GetProperty(CreatedByProperty);
			}
		}

		public static readonly PropertyInfo<string> CreatedByNameProperty = RegisterProperty<string>(p => p.CreatedByName);
		public string CreatedByName
		{
			get
			{
				return this.GetProperty(CreatedByNameProperty);
			}
		}

		/// <summary>
		/// PortfolioMemberInfoList's query fills ManagerId and ManagerName from the same resources
		/// row as CreatedById and CreatedByName. For rows from that query, these hold the same id
		/// and name as the creator fields.
		/// </summary>
		public static readonly PropertyInfo<Guid> ManagerIdProperty =  RegisterProperty<Guid>(p => p.ManagerId);
		public Guid ManagerId
		{
			get
			{
				return this.GetProperty(ManagerIdProperty);
			}
		}

		/// <summary>
		/// Loaded from the ManagerName column.
		/// </summary>
		public static readonly PropertyInfo<string> ManagerProperty =  RegisterProperty<string>(p => p.Manager);
		public string Manager
		{
			get
			{
				return this.GetProperty(ManagerProperty);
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
		protected void InitializeReferenceTypeProperties()
		{
		}
		#endregion

		#region "Private Methods and Factory Methods"

		internal static PortfolioMemberInfo GetPortfolioMemberInfo(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<PortfolioMemberInfo>(reader);
		}

		protected void Child_Fetch(CPSafeDataReader reader)
		{
			this.Fetch(reader);	
		}

		/// <summary>
		/// Each string names a column alias in the list's query, and renaming it on one side
		/// without the other breaks the load. Only the current row is read, and moving the reader
		/// is left to the caller's loop. ProjectId here equals the portfolio item id because the
		/// query joins Project on that id.
		/// </summary>
		private void Fetch(CPSafeDataReader reader)
		{
			this.LoadProperty(PortfolioIdProperty, reader.GetGuid("PortfolioId"));
			this.LoadProperty(PortfolioCategoryIdProperty, reader.GetGuid("PortfolioCategoryId"));
			this.LoadProperty(PortfolioCategoryNameProperty, reader.GetString("PortfolioCategoryName"));
			this.LoadProperty(NameProperty, reader.GetString("Name"));
			this.LoadProperty(DescriptionProperty, reader.GetString("Description"));
			this.LoadProperty(CreatedByProperty, reader.GetGuid("CreatedById"));
			this.LoadProperty(CreatedByNameProperty, reader.GetString("CreatedByName"));
			this.LoadProperty(ManagerIdProperty, reader.GetGuid("ManagerId"));
			this.LoadProperty(ManagerProperty, reader.GetString("ManagerName"));
			this.LoadProperty(ProjectIdProperty, reader.GetGuid("ProjectId"));
			this.LoadProperty(ProjectNameProperty, reader.GetString("ProjectName"));
		}
	#endregion
	}

}
