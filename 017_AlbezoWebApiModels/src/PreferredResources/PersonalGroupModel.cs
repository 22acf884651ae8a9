/*
 * Holds a named group with a description and a list of resource entries. The constructor gives
 * each new instance a fresh random identifier, an empty description and an empty list.
 */
namespace Albezo.WebApi.Models.PreferredResources
{
  using System.Collections.Generic;
  using System;

  public class PersonalGroupModel : WebApi.Models.BaseModel
  {
    #region Public Constructors

    public PersonalGroupModel()
    {
      Resources = new List<PreferredResourceModel>();

      Id = Guid.NewGuid();

      Description = string.Empty;
    }

    #endregion Public Constructors

    #region Public Properties

    public string Description { get; set; }

    public Guid Id { get; set; }

    public string Name { get; set; }

    /// <summary>
    /// The setter is private, so callers add or remove entries on the list made in the constructor
    /// instead of replacing it.
    /// </summary>
    public IList<PreferredResourceModel> Resources { get; private set; }

    #endregion Public Properties
  }
}
