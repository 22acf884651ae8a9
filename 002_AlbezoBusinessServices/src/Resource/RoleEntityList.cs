using System;

using Csla;
using Csla.Data;

using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Resource
{
	#region RoleEntityList collection
	/// <summary>
	/// Summary description for RoleEntityList.
	/// </summary>
	[Serializable()]
	public class RoleEntityList : Albezo.CommonServices.BO.CPBusinessListBase<RoleEntityList, RoleEntity>
	{
        #region Public Methods
		/// <summary>
		/// Add a new <see cref="RoleEntity"/> item to the collection.
		/// </summary>
		public RoleEntity NewItem()
		{
			// The list's parent is cast to ResourceEntity and passed as criteria so the child can
			// copy the resource id; calling NewItem on a list without that parent fails.
			RoleEntity child = DataPortal.CreateChild<RoleEntity>(new SingleCriteria<RoleEntity, ResourceEntity>((ResourceEntity)Parent));
			this.Add(child);
			return child;
		}

        internal static RoleEntityList NewList()
        {
            return new RoleEntityList();
        }

        /// <summary>
        /// Create a new <see cref="RoleEntityList"/> from a reader.
        /// </summary>
        /// <param name="reader">
        /// <see cref="CPSafeDataReader"/> reader of objects
        /// </param>
        internal static RoleEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<RoleEntityList>(reader);
        }
        #endregion
        #region Mobile Factory Methods

        /// <summary>
        /// Fetch a list of <see cref="RoleEntity"/> items.
        /// </summary>
        /// <param name="reader">
        /// <see cref="CPSafeDataReader"/> reader of objects
        /// </param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed events are suppressed while bulk loading so bound views are not
            // refreshed once per row, then switched back on. An exception mid-read leaves them
            // off.
            RaiseListChangedEvents = false;
            // An empty reader yields an empty list, not an error.
            while (reader.Read())
                this.Add(RoleEntity.GetItem(reader));
            RaiseListChangedEvents = true;
        }
		/// <summary>
		/// Create a new instance of a <see cref="RoleEntityList"/> collection.
		/// </summary>
		public RoleEntityList()
		{ }
		#endregion
	}
	#endregion RoleEntityList collection
}
