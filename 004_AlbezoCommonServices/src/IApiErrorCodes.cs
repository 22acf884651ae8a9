/*
 * Declares looking up an error code's message, with an optional two-letter language name.
 */
using System.Web;

namespace Albezo.CommonServices
{
    public interface IApiErrorCodes
    {
        string GetMessage(int errorCode, string twoLetterISOLanguageName = null);
    }
}
