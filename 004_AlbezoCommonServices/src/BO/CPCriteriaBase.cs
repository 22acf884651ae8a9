using System;
using Csla;

namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// A base class for creating Object-Factory criteria.
    /// </summary>
    /// 
    /// <typeparam name="T">
    /// Type of the concrete subclass of CriteriaBase that 
    /// references this base class.
    /// </typeparam>
    [Serializable()]
    public abstract class CPCriteriaBase<T> : CriteriaBase<T> where T : CPCriteriaBase<T>
    {
        /// <summary>
        /// Creates an instance of the object.
        /// </summary>
        protected CPCriteriaBase() : base() { }

    }
}
