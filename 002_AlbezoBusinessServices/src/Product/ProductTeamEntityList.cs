/*
 * Holds the editable team entries of one product as a child list. NewProductTeamItem creates an
 * entry from the parent ProductEntity and appends it. Child_Fetch loads one entry for each
 * remaining reader row.
 */
using System;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;

namespace Albezo.BusinessServices.Product
{
    [Serializable()]
    public class ProductTeamEntityList : CPBusinessListBase<ProductTeamEntityList, ProductTeamEntity>
    {
        #region Factory Methods

        public ProductTeamEntityList()
        {
            MarkAsChild();
        }

        public ProductTeamEntity NewProductTeamItem()
        {
            // If the parent is not a ProductEntity, the cast yields null and Child_Create throws
            // when it dereferences the criteria value.
            ProductTeamEntity item = DataPortal.CreateChild<ProductTeamEntity>(new SingleCriteria<ProductTeamEntity, ProductEntity>(Parent as ProductEntity));
            Add(item);
            return item;
        }

        internal static ProductTeamEntityList NewProductTeamList()
        {
            return new ProductTeamEntityList();
        }

        /// <summary>
        /// Scans the entries in order, comparing each one's resource id, and returns the first
        /// match or null.
        /// </summary>
        public ProductTeamEntity FindItemByResourceId(Guid id)
        {
            foreach (ProductTeamEntity p in this)
            {
                if (p.ResourceId.Id.Equals(id)) return p;
            }
            return null;
        }

        internal static ProductTeamEntityList GetProductTeamEntityList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductTeamEntityList>(reader);
        }

        #endregion

        #region Child Data Access
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                // Uses Add rather than Items.Add, unlike the read-only lists, so each entry goes
                // through the list's normal insert path.
                Add(ProductTeamEntity.GetProductTeamEntity(reader));
            }
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
