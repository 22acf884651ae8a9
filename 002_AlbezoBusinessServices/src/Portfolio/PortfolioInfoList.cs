/*
 * Builds a read-only list of PortfolioInfo by reading every remaining row of a data reader, one
 * child per row.
 */
using Csla;
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable]
    public class PortfolioInfoList : CPReadOnlyListBase<PortfolioInfoList, PortfolioInfo>
    {
        internal static PortfolioInfoList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<PortfolioInfoList>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // The list is unlocked and change notifications muted only while loading, then
            // restored, so callers get a finished, read-only list.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            while (reader.Read())
            {
                Add(PortfolioInfo.GetItem(reader));
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
    }

}
