/*
 * Exposes the ALLID value through a read-only static Guid property.
 */
using System;
namespace Albezo.Controls.Search
{
    public static partial class MultiPurposeDropDownListSearch
    {
        public static System.Guid AllId
        {
            get { return ALLID; }
        }
    }
}
