using System;

using Csla;
using Csla.Data;

using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Resource
{
	#region WorkgroupAccessEntityList collection
	/// <summary>
	/// Summary description for WorkgroupAccessEntityList.
	/// </summary>
	[Serializable()]
	public class WorkgroupAccessEntityList : Albezo.CommonServices.BO.CPBusinessListBase<WorkgroupAccessEntityList, WorkgroupAccessEntity>
	{
        #region Public Methods
		/// <summary>
		/// Add a new <see cref="WorkgroupAccessEntity"/> item to the collection.
		/// </summary>
		public WorkgroupAccessEntity NewItem()
		{
			// The owning ResourceEntity is passed as criteria so the new record is stamped with
			// that resource's id.
			WorkgroupAccessEntity child = DataPortal.CreateChild<WorkgroupAccessEntity>(new SingleCriteria<WorkgroupAccessEntity, ResourceEntity>((ResourceEntity)Parent));
			this.Add(child);
			return child;
		}

        internal static WorkgroupAccessEntityList NewList()
        {
            return new WorkgroupAccessEntityList();
        }

        /// <summary>
        /// Create a new <see cref="WorkgroupAccessEntityList"/> from a reader.
        /// </summary>
        /// <param name="reader">
        /// <see cref="CPSafeDataReader"/> reader of objects
        /// </param>
        internal static WorkgroupAccessEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WorkgroupAccessEntityList>(reader);
        }
        #endregion
        #region Mobile Factory Methods

        /// <summary>
        /// Fetch a list of <see cref="WorkgroupAccessEntity"/> items.
        /// </summary>
        /// <param name="reader">
        /// <see cref="CPSafeDataReader"/> reader of objects
        /// </param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Events are suppressed during the bulk load so each added row does not trigger a
            // list-changed notification.
            RaiseListChangedEvents = false;
            // Each row becomes one child; an empty reader gives an empty list.
            while (reader.Read())
                this.Add(WorkgroupAccessEntity.GetItem(reader));
            RaiseListChangedEvents = true;
        }
		/// <summary>
		/// Create a new instance of a <see cref="WorkgroupAccessEntityList"/> collection.
		/// </summary>
		public WorkgroupAccessEntityList()
		{ }
		#endregion
	}
	#endregion WorkgroupAccessEntityList collection
}
