/*
 * Wraps a list of project resources. The constructor creates the list and the private setter keeps
 * it from being replaced, so callers fill the existing list.
 */
using System.Collections.Generic;

namespace Albezo.WebApi.Models.ProjectResources
{
  public class ProjectResourcesModel : BaseModel
  {

    #region -> Constructors <-

    public ProjectResourcesModel()
    {
      Resources = new List<ProjectResourceModel>();
    }

    #endregion

    #region -> Properties <-

    public IList<ProjectResourceModel> Resources { get; private set; }

    #endregion
  }
}
