/*
 * Stores one link between a project and a resource in dbo.ProjectExpenseResources as a CSLA child
 * object. Fetched items take the resource from the reader row and the other three ids from the
 * owning ProjectEntity. New items come from either Child_Create overload, and only the XML one
 * fills all four values. When the parent saves, the data portal calls Child_Insert, Child_Update
 * or Child_DeleteSelf with the parent's transaction, and every statement identifies the row by
 * ProjectId plus ResourceId.
 */
using System;
using System.Linq;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Text;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
namespace Albezo.BusinessServices.Project
{
	[Serializable()]
	public class ProjectExpenseResourceEntity : CPBusinessBase<ProjectExpenseResourceEntity>
	{
		/// <summary>
		/// Filled from the owning project on fetch and create, never from a row; with ResourceId it
		/// forms the key used by update and delete.
		/// </summary>
		public Guid ProjectId { get => GetProperty(ProjectIdProperty); set => SetProperty(ProjectIdProperty, value); }
		public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(p => p.ProjectId);
		public IdentityField<Guid> ResourceId { get => GetProperty(ResourceIdProperty); set => SetProperty(ResourceIdProperty, value); }
		public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
		public Guid CustomerId { get => GetProperty(CustomerIdProperty); set => SetProperty(CustomerIdProperty, value); }
		public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);
		public Guid EngagementId { get => GetProperty(EngagementIdProperty); set => SetProperty(EngagementIdProperty, value); }
		public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(p => p.EngagementId);
		#region Construction and reference type property initialization
		/// <summary>
		/// Initialize reference type properties
		/// </summary>
		protected void InitializeReferenceTypeProperties()
		{
			// Runs on both create paths before any value is loaded; the fetch path skips it and
			// loads ResourceId straight from the reader.
			InitializeIdentityFields();
		}
		public ProjectExpenseResourceEntity()
		{
			// As a child, the object is saved only through its parent list, never on its own.
			MarkAsChild();
			DisableIEditableObject = true;
		}
		
		internal static ProjectExpenseResourceEntity GetProjectExpenseResourceEntity(CPSafeDataReader reader, ProjectEntity project)
		{
			return DataPortal.FetchChild<ProjectExpenseResourceEntity>(reader, project);
		}
		protected void Child_Fetch(CPSafeDataReader reader, ProjectEntity project)
		{
			Fetch(reader, project);
		}
		
	 	private void Fetch(CPSafeDataReader reader, ProjectEntity project)
		{
			// Only ResourceId and its names come from the row; project, customer and engagement
			// ids are copied from the owning project, so every item fetched for one project shares
			// them.
			LoadProperty(ProjectIdProperty, project.ProjectId);
			LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName"));
			LoadProperty(CustomerIdProperty, project.CustomerId.Id);
			LoadProperty(EngagementIdProperty, project.EngagementId.Id);
		}
		
		protected void Child_Create(SingleCriteria<ProjectExpenseResourceEntity, ProjectEntity> criteria)
		{
			InitializeReferenceTypeProperties();
			// Only the project id is loaded here; resource, customer and engagement are not set by
			// this overload.
			LoadProperty(ProjectIdProperty, criteria.Value.ProjectId);
		}
		
		/// <summary>
		/// Carries the owning project and a resource id from the list's XML-driven add into the
		/// Child_Create overload below.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaCreateByXML : CPCriteriaBase<CriteriaCreateByXML>
		{
		 	internal ProjectEntity Project { get => ReadProperty(ProjectProperty); set => LoadProperty(ProjectProperty, value); } 
			public static readonly PropertyInfo<ProjectEntity> ProjectProperty = RegisterProperty<ProjectEntity>(c => c.Project);
			internal Guid ResourceId { get => ReadProperty(ResourceIdProperty); set => LoadProperty(ResourceIdProperty, value); } 
			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

		 	internal CriteriaCreateByXML() { }

		 	internal CriteriaCreateByXML(ProjectEntity project, Guid resourceId)
		 	{
			 	this.Project = project; 
			 	this.ResourceId = resourceId; 
		 	}
		}
		
		protected void Child_Create(CriteriaCreateByXML criteria)
		{
			InitializeReferenceTypeProperties();
			LoadProperty(ProjectIdProperty, criteria.Project.ProjectId);
			// Wraps the raw Guid from the XML id attribute; no name columns are loaded, unlike the
			// fetch path.
			LoadProperty(ResourceIdProperty, new IdentityField<Guid>(criteria.ResourceId));
			LoadProperty(CustomerIdProperty, criteria.Project.CustomerId.Id);
			LoadProperty(EngagementIdProperty, criteria.Project.EngagementId.Id);
		}
		#endregion
		protected void Child_Insert(DbTransaction tx)
		{
			var db = CPUtilities.CreateDatabase();
			var sb = new StringBuilder();
			
			sb.Append("INSERT INTO   dbo.ProjectExpenseResources (");
			sb.Append("             ProjectId ");
			sb.Append("            ,ResourceId ");
			sb.Append("            ,CustomerId ");
			sb.Append("            ,EngagementId ");
			sb.Append(") VALUES (");
			sb.Append("             @ProjectId ");
			sb.Append("            ,@ResourceId ");
			sb.Append("            ,@CustomerId ");
			sb.Append("            ,@EngagementId ");
			sb.Append(")");
			using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				// Binding the command to the transaction's connection and the transaction itself
				// puts the insert inside the parent's save, so a later failure rolls it back.
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;
				db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
				db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
				cmd.ExecuteNonQuery();
			}
			// Passes the same transaction on to any child objects held in this object's field
			// manager.
			FieldManager.UpdateChildren(tx);
		}
		
		protected void Child_Update(DbTransaction tx)
		{
			var db = CPUtilities.CreateDatabase();
			var sb = new StringBuilder();
			
			sb.Append("UPDATE   dbo.ProjectExpenseResources ");
			// Only customer and engagement are rewritten; project and resource form the row key,
			// so changing either on an existing item would target a different row. The
			// affected-row count is ignored, so a missing row raises no error here.
			sb.Append("SET     CustomerId = @CustomerId ");
			sb.Append("       ,EngagementId = @EngagementId ");
			sb.Append("WHERE   ProjectId = @ProjectId ");
			sb.Append("AND     ResourceId = @ResourceId ");
			using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;
				db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
				db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
				cmd.ExecuteNonQuery();
			}
			FieldManager.UpdateChildren(tx);
		}
		
		protected void Child_DeleteSelf(DbTransaction tx)
		{
			var db = CPUtilities.CreateDatabase();
			var sb = new StringBuilder();
			
			// Deletes by the same two-column key as the update; unlike insert and update, no
			// children are saved afterwards.
			sb.Append("DELETE   dbo.ProjectExpenseResources ");
			sb.Append("WHERE   ProjectId = @ProjectId ");
			sb.Append("AND     ResourceId = @ResourceId ");
			using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;
				db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
				cmd.ExecuteNonQuery();
			}
		}
	}
}
