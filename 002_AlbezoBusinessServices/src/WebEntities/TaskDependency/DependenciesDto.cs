/*
 * Describes one dependency between a task and its predecessor, each identified both by Guid and by
 * integer identity, with a type, an integer lag and predecessors text. The filter selects by
 * project, resource and association.
 */
using System;

namespace Albezo.BusinessServices.WebEntities.TaskDependency
{
    public class DependenciesDto
    {
        public Guid PredecessorId { get; set; }

        public int PredecessorIdentity { get; set; }

        public Guid TaskId { get; set; }

        public int TaskIdentity { get; set; }

        public string Type { get; set; }

        public int Lag { get; set; }

        public string Predecessors { get; set; }
    }

    public class DependenciesFilterDto
    {
        public Guid ProjectId { get; set; }
        public Guid ResourceId { get; set; }
        public DependenciesAssociation DependenciesAssociation { get; set; }
    }
}
