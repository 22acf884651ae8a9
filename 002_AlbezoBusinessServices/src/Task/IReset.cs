/*
 * Gives an object a parameterless Reset call that returns nothing.
 */
namespace Albezo.BusinessServices.Task
{
    public interface IReset
    {
        void Reset();
    }
}
