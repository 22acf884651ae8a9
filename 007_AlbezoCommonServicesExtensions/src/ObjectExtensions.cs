/*
 * A null-argument guard and a reflection-based property read for any object.
 */
namespace Albezo.CommonServices.Extensions
{
    using System;

    public static class ObjectExtensions
    {
        public static void ArgumentIsNotNull(this object arg, string argName = "", string alternateMessage = null)
        {
            if (arg != null)
            {
                return;
            }

            // Passing alternateMessage changes the thrown type from ArgumentNullException to
            // ArgumentException.
            if (alternateMessage != null)
            {
                throw new ArgumentException(alternateMessage, argName);
            }

            throw new ArgumentNullException(argName, "Parameter cannot be null.");
        }

        public static object GetPropertyValue(this object target, string propertyName)
        {
            if (target == null)
            {
                return null;
            }

            if (string.IsNullOrEmpty(propertyName))
            {
                return null;
            }

            // Looks up a public property by exact, case-sensitive name. A null target, an empty
            // name or an unknown property all give null.
            var p = target.GetType().GetProperty(propertyName);
            return (p != null) ? p.GetValue(target, null) : null;
        }
    }
}
