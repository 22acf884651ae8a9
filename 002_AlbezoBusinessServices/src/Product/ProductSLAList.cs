/*
 * Loads the service-level rows for a product into a read-only list of ProductSLAInfo. It can be
 * filled from a reader supplied by a parent fetch. Alternatively, given a product id, it runs the
 * GetProductsProfileCP stored procedure for the logged-in user and reads the result. Both paths
 * add one item per row, with notifications off and the list unlocked only while loading.
 */
using System;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using Csla;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Product
{
    [Serializable()]
    public class ProductSLAList : CPReadOnlyListBase<ProductSLAList, ProductSLAInfo>
    {

        #region Factory Methods

        /// <summary>
        /// Wraps the id in a SingleCriteria so the data portal picks the criteria overload of
        /// Child_Fetch instead of the reader overload.
        /// </summary>
        internal static ProductSLAList GetProductSLAList(Guid id)
        {
            return DataPortal.FetchChild<ProductSLAList>(new SingleCriteria<ProductSLAList, Guid>(id));
        }
        internal static ProductSLAList GetProductSLAList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProductSLAList>(reader);
        }
        #endregion

        #region Child Data Access
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            while (reader.Read())
            {
                Items.Add(ProductSLAInfo.GetProductSLAInfo(reader));
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
        protected void Child_Fetch(SingleCriteria<ProductSLAList, Guid> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "GetProductsProfileCP"))
            {
                // The user id is read from the global context and parsed as a Guid. A missing
                // entry or a non-Guid string throws before the query runs. The same value is sent
                // as both @ResOrCusId and @UserId.
                db.AddInParameter(command, "@ResOrCusId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(command, "@ProductId", DbType.Guid, criteria.Value);
                db.AddInParameter(command, "@ProductCatId", DbType.Guid, null);
                db.AddInParameter(command, "@bCheckVisible", DbType.Boolean, false);
                db.AddInParameter(command, "@Type", DbType.String, "");
                // Requests only the SLA category, with no product category filter and the
                // visibility check flag set to false.
                db.AddInParameter(command, "@Category", DbType.String, "SLA");
                db.AddInParameter(command, "@bOpenReq", DbType.Boolean, true);
                db.AddInParameter(command, "@UserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddOutParameter(command, "@IsVisible", DbType.String, 20);
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    RaiseListChangedEvents = false;
                    IsReadOnly = false;
                    while (reader.Read())
                    {
                        Items.Add(ProductSLAInfo.GetProductSLAInfo(reader));
                    }
                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }

        }
    }
}
