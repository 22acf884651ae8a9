/*
 * Lets implementers expose a read-only ParentId Guid through one common interface.
 */
namespace Albezo.BusinessServices.Timesheet
{
    public interface ITime
    {
        System.Guid ParentId { get; }
    }
}
