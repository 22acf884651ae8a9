/*
 * Gives implementers a settable IExecutionContext property.
 */
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.WebEntities
{
    public interface IValidatorContext
    {
        IExecutionContext ExecutionContext { get; set; }
    }
}
