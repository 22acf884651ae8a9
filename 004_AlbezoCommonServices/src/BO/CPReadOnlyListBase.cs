/*
 * Base class for CSLA read-only lists that sends data portal and child data portal failures to the
 * "Business Object Policy" exception policy, unless the inner exception's type derives directly
 * from WarningException. Every unhandled async exception also goes to that policy. Each override
 * then calls the matching base handler, so the CSLA behavior still follows.
 */
namespace Albezo.CommonServices.BO
{
    using System;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

    /// <summary>
    /// CPReadOnlyListBase Summary.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    /// <typeparam name="C"></typeparam>
    [Serializable]
    public abstract class CPReadOnlyListBase<T, C> : ReadOnlyListBase<T, C>
        where T : CPReadOnlyListBase<T, C>        
    {
        protected override void DataPortal_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
            if (!ex.InnerException.GetType().BaseType.Equals(typeof(WarningException)))
            {
                ExceptionPolicy.HandleException(ex, "Business Object Policy");
            }

            base.DataPortal_OnDataPortalException(e, ex);
        }

        /// <summary>
        /// Same WarningException filter as the root handler, applied to failures raised while the
        /// list is handled as a child.
        /// </summary>
        protected override void Child_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
            if (!ex.InnerException.GetType().BaseType.Equals(typeof(WarningException)))
            {
                ExceptionPolicy.HandleException(ex, "Business Object Policy");
            }

            base.Child_OnDataPortalException(e, ex);
        }

        protected override void OnUnhandledAsyncException(Csla.Core.ErrorEventArgs error)
        {
            ExceptionPolicy.HandleException(error.Error, "Business Object Policy");
            base.OnUnhandledAsyncException(error);
        }
    }
}
