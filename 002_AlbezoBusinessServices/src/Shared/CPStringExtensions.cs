using System;

namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// String and Guid helpers the entities call as extensions: a rule message with its API code appended
    /// (CPUtilities.AppendCodeToMessage), and Guids in the VB string form Utility.FormatGuid writes.
    /// </summary>
    public static class CPStringExtensions
    {
        public static string AppendCodeToMessage(this string message, int code)
        {
            return CPUtilities.AppendCodeToMessage(message, code);
        }

        public static string FormatGuid(this string id, bool returnLower = false)
        {
            return Utility.FormatGuid(id, returnLower);
        }

        public static string CpToVbString(this Guid id)
        {
            return Utility.FormatGuid(id);
        }

        /// <summary>
        /// Text that is no Guid gives Guid.Empty.
        /// </summary>
        public static Guid CpToGuid(this string value)
        {
            return Guid.TryParse(value, out var id) ? id : Guid.Empty;
        }
    }
}
