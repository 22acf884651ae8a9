using System;
using Csla.Core;

namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// A serializable list the entities hand to the data portal commands (page content ids of a rules loader).
    /// </summary>
    [Serializable]
    public class CPMobileList<T> : MobileList<T>
    {
    }
}
