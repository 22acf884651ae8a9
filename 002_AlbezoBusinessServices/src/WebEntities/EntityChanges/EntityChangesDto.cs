/*
 * Carries one entity change as its id, a type given as text and a listener group name.
 */
using Albezo.CommonServices;
using System;

namespace Albezo.BusinessServices.WebEntities.EntityChanges
{
    public class EntityChangesDTO
    {
        public Guid EntityId { get; set; }
        public string EntityType { get; set; }
        public string ListenerGroup { get; set; }
    }
}
