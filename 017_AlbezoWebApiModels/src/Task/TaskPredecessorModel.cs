/*
 * Describes a task's predecessor link: the predecessor task, the dependency scope and type, a lag,
 * and flags for how the affected task may start or move.
 */
using Albezo.BusinessServices.Task;
namespace Albezo.WebApi.Models.Task
{
    public class TaskPredecessorModel : BaseModel
    {
        public IdentityModel<System.Guid> PredecessorTask { get; set; }
        public DependencyScope DependencyScope { get; set; }
        public DependencyType DependencyType { get; set; }
        public int Lag { get; set; }
        public bool AffectedTaskCanStartAnyTime { get; set; }
        public bool MoveAffectedTaskDate { get; set; }
    }
}
