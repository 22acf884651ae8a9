using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;


namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// EngagementAuditEntityList (editable child list)<br/>
    /// This is a generated <see cref="EngagementAuditEntityList"/> business object.
    /// This class is a child collection.
    /// </summary>
    /// <remarks>
    /// The items of the collection are <see cref="EngagementAuditEntity"/> objects.
    /// </remarks>
    [Serializable]
    public class EngagementAuditEntityList : CPBusinessListBase<EngagementAuditEntityList, EngagementAuditEntity>
    {
        #region Factory Methods
        public EngagementAuditEntity NewItem()
        {
            // The new item takes its EngagementId from the parent, so this list must be attached
            // to an EngagementEntity.
            var newItem = DataPortal.CreateChild<EngagementAuditEntity>(new Csla.SingleCriteria<EngagementAuditEntity, EngagementEntity>((EngagementEntity)Parent));
            Add(newItem);

            return newItem;
        }

        internal static EngagementAuditEntityList NewList()
        {
            return new EngagementAuditEntityList();
        }

        internal static EngagementAuditEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<EngagementAuditEntityList>(reader);
        }

        /// <summary>
		/// Used by child object to load all child objects children.
		/// </summary>
		/// <param name="reader">DataReader to use for loading data.</param>
		protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed events stay off while rows load and are turned back on after the last
            // row.
            RaiseListChangedEvents = false;

            while (reader.Read())
            {
                Add(EngagementAuditEntity.GetItem(reader));
            }

            RaiseListChangedEvents = true;
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Default ctor.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic", Justification = "Required for this business object")]
        public EngagementAuditEntityList()
        { }
        #endregion

    }
}
