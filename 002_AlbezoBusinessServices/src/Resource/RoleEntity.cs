using System;
using System.Text;

using Csla;
using Csla.Data;

using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Resource
{
	#region RoleEntity concrete Class
	/// <summary>
	/// Summary description for RoleEntity.
	/// </summary>
	[Serializable()]
	public class RoleEntity : Albezo.CommonServices.BO.CPBusinessBase<RoleEntity>
	{
		#region Business Methods

		#region Attributes

		public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(p => p.ResourceId);
		public System.Guid ResourceId
		{
			get { return GetProperty<System.Guid>(ResourceIdProperty); }
			set { SetProperty<System.Guid>(ResourceIdProperty, value); }
		}

		public static readonly PropertyInfo<System.Guid> RoleIdProperty = RegisterProperty<System.Guid>(p => p.RoleId);
		public System.Guid RoleId
		{
			get { return GetProperty<System.Guid>(RoleIdProperty); }
			set { SetProperty<System.Guid>(RoleIdProperty, value); }
		}

		public static readonly PropertyInfo<string> SignatureProperty = RegisterProperty<string>(p => p.Signature);
		public string Signature
		{
			get { return GetProperty<string>(SignatureProperty); }
			set { SetProperty<string>(SignatureProperty, value); }
		}

		public static readonly PropertyInfo<string> RoleNameProperty = RegisterProperty<string>(p => p.RoleName);
		public string RoleName
		{
			get { return GetProperty<string>(RoleNameProperty); }
			set { SetProperty<string>(RoleNameProperty, value); }
		}

		#endregion Attributes

		#region Mobile Child Methods

		/// <summary>
		/// Initialize entity lists
		/// </summary>
		protected void InitializeLists()
		{
		}
		/// <summary>
		/// Create a new instance of a <see cref="RoleEntity"/>.
		/// </summary>
		public RoleEntity()
		{ DisableIEditableObject = true; }

        /// <summary>
		/// Construct and fetch a <see cref="RoleEntity"/>.
		/// </summary>
		/// <param name="reader">
		/// <see cref="CPSafeDataReader"/> reader that holds the fetched values
		/// </param>
		internal static RoleEntity GetItem(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<RoleEntity>(reader);
		}

		/// <summary>
		/// Load <see cref="RoleEntity"/> object default values.
		/// </summary>
		[Csla.RunLocal]
		protected void Child_Create(SingleCriteria<RoleEntity, ResourceEntity> criteria)
		{
			InitializeIdentityFields();
			InitializeLists();

			// The new role takes its resource id from the owning resource passed as criteria, so
			// the list must already have a ResourceEntity parent when NewItem is called.
			LoadProperty<System.Guid>(ResourceIdProperty, criteria.Value.ResourceId);

			BusinessRules.CheckRules();
		}
		/// <summary>
		/// Load a <see cref="RoleEntity"/>.
		/// </summary>
		/// <param name="reader">
		/// <see cref="CPSafeDataReader"/> reader that holds the fetched values
		/// </param>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			InitializeIdentityFields();
			InitializeLists();

			Fetch(reader);

			BusinessRules.CheckRules();
		}
        private void Fetch(CPSafeDataReader reader)
        {

			// Column names must match the query that produced the reader; a missing column fails
			// the whole list fetch.
			LoadProperty<System.Guid>(ResourceIdProperty, reader.GetGuid("ResourceId"));
			LoadProperty<System.Guid>(RoleIdProperty, reader.GetGuid("RoleId"));
			LoadProperty<string>(SignatureProperty, reader.GetString("Signature"));
			LoadProperty<string>(RoleNameProperty, reader.GetString("RoleName"));
        }
		/// <summary>
		/// Insert the new <see cref="RoleEntity"/>.
		/// </summary>
		/// <param name="tx">
		/// Sql Transaction to use
		/// </param>
		protected void Child_Insert(System.Data.Common.DbTransaction tx)
		{
			// The grandparent cast assumes this entity always lives in a RoleEntityList owned by a
			// ResourceEntity; a role saved any other way fails with an InvalidCastException or
			// NullReferenceException here.
			ResourceEntity resParent = (ResourceEntity)((RoleEntityList)Parent).Parent;

			// Adding a role goes through the shared feature command so licensed features tied to
			// the role are added in the same transaction; features it adds are accumulated into
			// the parent's addedFeaturesLicenced by ref, so several role inserts in one save build
			// up one list.
			Albezo.BusinessServices.Shared.FeaturesRolesCommand.AddRole(
							this.ResourceId.ToString(),				// resourceId
							resParent.HistoryId,					// historyId
							resParent.securityTracking,				// securityTracking
							RoleId.ToString(),						// roleId
							resParent.CountLicense,					// countLicense
							ref resParent.addedFeaturesLicenced,	// addedFeaturesLicenced
							true,									// loadData
							tx										// transaction
				);
		}
		/// <summary>
		/// Update the new <see cref="RoleEntity"/>.
		/// </summary>
		/// <param name="tx">
		/// Sql Transaction to use
		/// </param>
		protected void Child_Update(System.Data.Common.DbTransaction tx)
		{
			// Roles are only ever inserted or deleted; changing a role means removing the entry
			// and adding a new one.
			throw new NotSupportedException("The Child_Update operation is not valid for this object");
		}
        /// <summary>
        /// Delete the <see cref="RoleEntity"/>.
        /// </summary>
        /// <param name="tx">
        /// Sql Transaction to use
        /// </param>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
			// Same parent chain as the insert path, so deletion also requires the list and its
			// owning resource to be attached.
			ResourceEntity resParent = (ResourceEntity)((RoleEntityList)Parent).Parent;

            // Deleting a role also removes its licensed features within the transaction; removed
            // features are accumulated into the parent's deletedFeaturesLicenced. Unlike the
            // insert, loadData is passed as false here.
            Albezo.BusinessServices.Shared.FeaturesRolesCommand.DeleteRole(
                        this.ResourceId.ToString(),				// ResourceId
                        resParent.HistoryId,					// historyId
                        resParent.securityTracking,				// securityTracking
                        RoleId.ToString(),						// roleID
                        resParent.CountLicense,					// countLicense
                        ref resParent.deletedFeaturesLicenced,	// deletedFeaturesLicenced
                        false,									// loadData
                        tx										// Transaction
                );

        }
        #endregion Mobile Child Methods

        #region Data Access
        #endregion Data Access

        #region Cascade Delete Child

        #endregion Cascade Delete Child

        #region Exists

        #endregion Exists

        #region Validation Rules

        #endregion Validation Rules

        #region Authorization Rules

        #endregion

        #endregion Business Methods

    }

    #endregion RoleEntity concrete Class
}
