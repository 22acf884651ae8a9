/*
 * Names the two things a task dependency can be associated with.
 */
namespace Albezo.BusinessServices.WebEntities.TaskDependency
{
    public enum DependenciesAssociation
    {
        DemandCriteria,
        DemandTasks
    }
}
