/*
 * Extends the framework's IChangeTracking with separate self-changed and child-changed flags.
 */
namespace Albezo.CommonServices.Framework
{
    public interface IEntityChangeTracking : System.ComponentModel.IChangeTracking
    {
        bool IsChildChanged { get; }

        bool IsSelfChanged { get; }
    }
}
