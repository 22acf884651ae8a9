using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.EntityAccess
{
    /// <summary>
    /// Resource list who has Editor or Viewer access to the <see cref="CPEntity"/> and Id
    /// </summary>
    public class EntityAccess
    {
        /// <summary>
        /// The list of editors with retrieving properties: <see cref="EntityAccessResourceDTO.Id"/> and <see cref="EntityAccessResourceDTO.Name"/>
        /// </summary>
        public IList<EntityAccessResourceDTO> Editors { get; internal set; } = new List<EntityAccessResourceDTO>();

        /// <summary>
        /// The list of viewers with retrieving properties: <see cref="EntityAccessResourceDTO.Id"/> and <see cref="EntityAccessResourceDTO.Name"/>
        /// </summary>
        public IList<EntityAccessResourceDTO> Viewers { get; internal set; } = new List<EntityAccessResourceDTO>();
    }
}
