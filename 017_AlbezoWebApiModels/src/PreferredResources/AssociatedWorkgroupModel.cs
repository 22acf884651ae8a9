namespace Albezo.WebApi.Models.PreferredResources
{
  using System;

  /// <summary>
  /// A workgroup within a personal group, with a pending refresh or remove action.
  /// </summary>
  public class AssociatedWorkgroupModel : BaseModel
  {
    #region Private Fields

    private bool _refresh;

    private bool _remove;

    #endregion Private Fields

    #region Public Properties

    public Guid Id { get; set; }

    /// <summary>
    /// Setting true also clears Remove.
    /// </summary>
    public bool Refresh
    {
      get { return _refresh; }
      set
      {
        // Setting false is ignored, so the flag cannot be reset through this setter; only the
        // opposite flag clears it.
        if (!value)
        {
          return;
        }

        _remove = false;
        _refresh = true;
      }
    }

    /// <summary>
    /// Remove this workgroup and all the related resources from the user's personal group.
    /// When this property is set to true, it would set the <see cref="Refresh" /> to false at the same time, and vice versa.
    /// </summary>
    public bool Remove
    {
      get { return _remove; }
      // When both flags are assigned true, for example during deserialization, the last one
      // written wins.
      set
      {
        if (!value)
        {
          return;
        }

        _refresh = false;
        _remove = true;
      }
    }

    public bool IncludeChildren { get; set; }
    #endregion Public Properties
  }
}
