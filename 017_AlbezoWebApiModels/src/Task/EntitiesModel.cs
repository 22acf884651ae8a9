/*
 * Wraps a list of EntityModel items; the constructor creates the list, so it starts empty rather
 * than null.
 */
using System.Collections.Generic;

namespace Albezo.WebApi.Models.Task
{
    public class EntitiesModel : BaseModel
    {
        public EntitiesModel()
        {
            Entities = new List<EntityModel>();
        }
        public IList<EntityModel> Entities { get; set; }
    }
}
