/*
 * Declares a factory that returns a System.Web.Cors policy.
 */
namespace Albezo.CommonServices.WebApi
{
 	 using System.Web.Cors;

    public interface ICorsPolicyFactory
    {
        CorsPolicy Get();
    }
}
