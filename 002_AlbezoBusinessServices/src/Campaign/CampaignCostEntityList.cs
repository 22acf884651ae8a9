using System;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.BusinessServices.Campaign;

namespace Albezo.BusinessServices.Campaign
{
	/// <summary>
	/// This is a collection of <see cref="CampaignCostEntity"/> business objects.
	/// This class is a strongly-typed collection.
	/// </summary>
	[Serializable]
  public class CampaignCostEntityList : CPBusinessListBase<CampaignCostEntityList, CampaignCostEntity>
	{

    #region Public Methods
    /// <summary>
    /// Method to create a new CampaignCostEntity as a child of CampaignCostEntityList
    /// </summary>
    /// <returns>The new <see cref="CampaignCostEntity"/> object.</returns>
    public CampaignCostEntity NewItem()
    {
      // Parent is CampaignEntity
      var child = DataPortal.CreateChild<CampaignCostEntity>(new SingleCriteria<CampaignCostEntity, CampaignEntity>((CampaignEntity)Parent));
      // The new child is created from the parent campaign, so the list must be owned by a
      // CampaignEntity or the cast throws.
      Add(child);
      return child;
    }

    /// <summary>
    /// Linear search by key; returns null when no line has that id, and the first match if ids
    /// repeat.
    /// </summary>
    public CampaignCostEntity FindItem(Guid CampaignCostId)
    {
      foreach (CampaignCostEntity campaignCostEntity in this)
      {
        if (campaignCostEntity.CampaignCostId.Equals(CampaignCostId))
        {
          return campaignCostEntity;
        }
      }
      return null;
    }
    #endregion

    #region Constructor

    public CampaignCostEntityList()
    {
    }

    #endregion

    #region Factory Methods

    internal static CampaignCostEntityList NewList()
    {
      return new CampaignCostEntityList();
    }

    internal static CampaignCostEntityList GetList(CPSafeDataReader reader)
    {
      return DataPortal.FetchChild<CampaignCostEntityList>(reader);
    }

    #endregion

    #region Data Access

    protected void Child_Fetch(CPSafeDataReader reader)
    {
      // List change events are turned off while loading so each Add does not notify listeners;
      // they are switched back on at the end.
      RaiseListChangedEvents = false;
      while (reader.Read())
      {
        // Each row of the reader becomes one line; the reader stays positioned by this loop, and
        // an empty reader gives an empty list.
        Add(CampaignCostEntity.GetItem(reader));
      }
      RaiseListChangedEvents = true;
    }

    #endregion
  }
}
