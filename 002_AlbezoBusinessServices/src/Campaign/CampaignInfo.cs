/*
 * Turns one data-reader row into a read-only campaign record held in CSLA registered properties. A
 * caller passes GetItem a reader already positioned on a row. DataPortal.FetchChild creates the
 * object and runs Child_Fetch, which hands off to Fetch to copy each column by name with
 * LoadProperty. The public properties have getters only, so once fetched the values cannot be
 * changed from outside.
 */
using System;
using System.Linq;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Campaign
{
  [Serializable]
  public class CampaignInfo : CPReadOnlyBase<CampaignInfo>
  {
    #region Constructors
    /// <summary>
    /// FetchChild creates the object through this parameterless constructor before it calls
    /// Child_Fetch.
    /// </summary>
    public CampaignInfo() {
    }
    #endregion

    #region Business Methods

    /// <summary>
    /// Each PropertyInfo field registers a property with CSLA through a lambda naming the matching
    /// property; the getter reads the value back through that registration, and Fetch writes to it.
    /// </summary>
    public static readonly PropertyInfo<Guid> CampaignCategoryIdProperty = RegisterProperty<Guid>(p => p.CampaignCategoryId);
    public Guid CampaignCategoryId
    {
      get { return GetProperty(CampaignCategoryIdProperty); }
    }

    public static readonly PropertyInfo<Guid> CampaignIdProperty = RegisterProperty<Guid>(p => p.CampaignId);
    public Guid CampaignId
    {
      get { return GetProperty(CampaignIdProperty); }
    }

    public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
    public string Name
    {
      get { return GetProperty(NameProperty); }
    }

    public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
    public string Description
    {
      get { return GetProperty(DescriptionProperty); }
    }

    /// <summary>
    /// CreatedOn and UpdatedOn use CSLA SmartDate, which can hold an empty date as well as a real
    /// one.
    /// </summary>
    public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
    public SmartDate CreatedOn
    {
      get { return GetProperty(CreatedOnProperty); }
    }


    public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(p => p.CreatedBy);
    public Guid CreatedBy
    {
      get { return GetProperty(CreatedByProperty); }
    }

    /// <summary>
    /// The creator and updater names travel beside their Guid ids, so the query must supply them as
    /// columns; nothing here looks them up.
    /// </summary>
    public static readonly PropertyInfo<string> CreatedByNameProperty = RegisterProperty<string>(p => p.CreatedByName);
    public string CreatedByName
    {
      get { return GetProperty(CreatedByNameProperty); }
    }

    public static readonly PropertyInfo<string> CreatedByAlternateNameProperty = RegisterProperty<string>(p => p.CreatedByAlternateName);
    public string CreatedByAlternateName
    {
      get { return GetProperty(CreatedByAlternateNameProperty); }
    }

    public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
    public SmartDate UpdatedOn
    {
      get { return GetProperty(UpdatedOnProperty); }
    }

    public static readonly PropertyInfo<Guid> UpdatedByProperty = RegisterProperty<Guid>(p => p.UpdatedBy);
    public Guid UpdatedBy
    {
      get { return GetProperty(UpdatedByProperty); }
    }

    public static readonly PropertyInfo<string> UpdatedByNameProperty = RegisterProperty<string>(p => p.UpdatedByName);
    public string UpdatedByName
    {
      get { return GetProperty(UpdatedByNameProperty); }
    }

    public static readonly PropertyInfo<string> UpdatedByAlternateNameProperty = RegisterProperty<string>(p => p.UpdatedByAlternateName);
    public string UpdatedByAlternateName
    {
      get { return GetProperty(UpdatedByAlternateNameProperty); }
    }
    #endregion

    #region Factory Methods

    /// <summary>
    /// This does not advance the reader and wraps only the current row, so the caller must call
    /// Read first, as CampaignInfoList.Child_Fetch does.
    /// </summary>
    internal static CampaignInfo GetItem(CPSafeDataReader reader)
    {
      return DataPortal.FetchChild<CampaignInfo>(reader);
    }

    #endregion

    #region Data Access

    /// <summary>
    /// The data portal calls this for FetchChild with the same reader argument; it only forwards to
    /// Fetch.
    /// </summary>
    protected void Child_Fetch(CPSafeDataReader reader)
    {
      Fetch(reader);
    }

    /// <summary>
    /// Loads a <see cref="CampaignInfo"/> object from the passed reader.
    /// </summary>
    /// <param name="reader">An open <see cref="CPSafeDataReader"/>.</param>
    protected void Fetch(CPSafeDataReader reader)
    {
      // Columns are read by name, so the result set must contain all twelve of these columns.
      // LoadProperty sets each value directly without running authorization or rules, and it is
      // the only way values get in, because the properties have no setters.
      LoadProperty(CampaignCategoryIdProperty, reader.GetGuid("CampaignCategoryId"));
      LoadProperty(CampaignIdProperty, reader.GetGuid("CampaignId"));
      LoadProperty(NameProperty, reader.GetString("Name"));
      LoadProperty(DescriptionProperty, reader.GetString("Description"));
      LoadProperty(CreatedByProperty, reader.GetGuid("CreatedBy"));
      LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
      LoadProperty(UpdatedByProperty, reader.GetGuid("UpdatedBy"));
      LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
      LoadProperty(CreatedByNameProperty, reader.GetString("CreatedByName"));
      LoadProperty(CreatedByAlternateNameProperty, reader.GetString("CreatedByAlternateName"));
      LoadProperty(UpdatedByNameProperty, reader.GetString("UpdatedByName"));
      LoadProperty(UpdatedByAlternateNameProperty, reader.GetString("UpdatedByAlternateName"));
    }

    #endregion // Data Access
  }
}
