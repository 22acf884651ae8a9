/*
 * Turns every remaining row of a data reader into a CampaignInfo and returns them as a read-only
 * list, which is empty if no rows remain.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Campaign
{
  [Serializable]
  public class CampaignInfoList : CPReadOnlyListBase<CampaignInfoList, CampaignInfo>
  {
    #region Factory Methods

    internal static CampaignInfoList GetList(CPSafeDataReader reader)
    {
      return DataPortal.FetchChild<CampaignInfoList>(reader);
    }
    #endregion

    #region Data Access

    protected void Child_Fetch(CPSafeDataReader reader)
    {
      // Add is refused while the list is read-only, so the lock is lifted for the load with change
      // events muted, and both are restored afterwards.
      RaiseListChangedEvents = false;
      IsReadOnly = false;
      while (reader.Read())
        this.Add(CampaignInfo.GetItem(reader));

      IsReadOnly = true;
      RaiseListChangedEvents = true;
    }
    #endregion // Data Access
  }
}
