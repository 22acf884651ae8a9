/*
 * The unit of a task's status value. Hours is 0 and PercentComplete is 2.
 */
namespace Albezo.WebApi.Models.Task
{
    public enum TaskStatusValueType
    {
        Hours,
        Days,
        PercentComplete
    }
}
