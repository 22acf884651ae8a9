namespace Albezo.BusinessServices.Portfolio
{
    using System;
    using System.Linq;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Csla;
    using Csla.Rules.CommonRules;

    /// <summary>
    /// PortfolioAccessEntities container.
    /// </summary>
    [Serializable]
    public class PortfolioAccessEntityList : CPBusinessListBase<PortfolioAccessEntityList, PortfolioAccessEntity>
    {
        #region Properties

        #endregion

        #region Methods

        /// <summary>
        /// Creates a new PortfolioAccessEntity and adds to the collection.
        /// </summary>
        /// <returns>New PortfolioAccessEntity object.</returns>
        public PortfolioAccessEntity NewItem()
        {
            // The parent must be a PortfolioEntity, or the cast throws; the new item takes its
            // PortfolioId from it.
            var newItem = DataPortal.CreateChild<PortfolioAccessEntity>(new SingleCriteria<PortfolioAccessEntity, PortfolioEntity>((PortfolioEntity)this.Parent));
            this.Add(newItem);
            return newItem;
        }

        public PortfolioAccessEntity FindItem(Guid userAccessId, string userAccessType, string userAccessLevel)
        {
            // The grantee is matched on the Guid inside UserAccessId, and type and level ignore
            // case. Only the first match comes back, so duplicate entries are hidden, and null is
            // returned when nothing matches. Any item with a null type or level throws during the
            // search.
            return this.FirstOrDefault(item => item.UserAccessId.Id.Equals(userAccessId)
                            && item.PortfolioAccessType.Equals(userAccessType, StringComparison.OrdinalIgnoreCase)
                            && item.AccessLevel.Equals(userAccessLevel, StringComparison.OrdinalIgnoreCase)
                    );
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// Initializes a new instance of the <see cref="PortfolioAccessEntityList"/> class.
        /// This should only be used by factory methods.
        /// </summary>
        internal static PortfolioAccessEntityList NewList()
        {
            return new PortfolioAccessEntityList();
        }

        /// <summary>
        /// Gets a PortfolioAccessEntityList list from the datareader.
        /// </summary>
        /// <param name="reader">Datareader with data.</param>
        /// <returns>PortfolioAccessEntityList model object.</returns>
        internal static PortfolioAccessEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<PortfolioAccessEntityList>(reader);
        }

        #endregion

        #region Child Data Access

        /// <summary>
        /// Fetches all PortfolioAccessEntityList from the safe data reader.
        /// </summary>
        /// <param name="reader">Input data reader</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed events are paused while rows load so listeners do not get one event per
            // row; an exception while reading leaves them off.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(PortfolioAccessEntity.GetItem(reader));
            }

            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
}
