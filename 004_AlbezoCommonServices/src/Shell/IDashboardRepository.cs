/*
 * Declares asynchronously reading dashboard rows as dynamic objects from an execution context and
 * report XML.
 */
namespace Albezo.CommonServices.Shell
{
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using System.Xml.Linq;

    using Framework;

    public interface IDashboardRepository
    {
        Task<IEnumerable<dynamic>> Get(IExecutionContext executionContext, XElement reportXml);
    }
}
