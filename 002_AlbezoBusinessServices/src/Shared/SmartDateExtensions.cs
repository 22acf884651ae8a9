using System;
using Csla;

namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// A SmartDate as a nullable date: null when the date is empty.
    /// </summary>
    public static class SmartDateExtensions
    {
        public static DateTime? ToNullableDate(this SmartDate value)
        {
            return value.IsEmpty ? (DateTime?)null : value.Date;
        }
    }
}
