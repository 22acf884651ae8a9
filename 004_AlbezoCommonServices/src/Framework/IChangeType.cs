/*
 * Declares a readable and writable ChangeType for objects that carry one.
 */
namespace Albezo.CommonServices.Framework
{
    public interface IChangeType
    {
        ChangeType ChangeType { get; set; }
    }
}
