using System;

namespace Albezo.CommonServices.CrossCutting
{
    /// <summary>
    /// Members of the enum <typeparamref name="T"/> by name, for files that import it with
    /// "using static" (the resource request profile takes CardColumnVisibilityEnum's Details so).
    /// </summary>
    public static class EnumHelpers<T> where T : struct, Enum
    {
        public static T Details
        {
            get { return (T)Enum.Parse(typeof(T), nameof(Details)); }
        }
    }
}
