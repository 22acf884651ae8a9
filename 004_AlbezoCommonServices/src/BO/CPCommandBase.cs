/*
 * Base class for CSLA commands that sends data portal failures to the "Business Object Policy"
 * exception policy, unless the inner exception's type derives directly from WarningException, and
 * then always lets the CSLA base handler run.
 */
namespace Albezo.CommonServices.BO
{
    using System;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

    /// <summary>
    /// CPCommandBase Summary.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    [Serializable]
    public abstract class CPCommandBase<T> : CommandBase<T> 
        where T : CPCommandBase<T>
    {
        protected override void DataPortal_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
            if (!ex.InnerException.GetType().BaseType.Equals(typeof(WarningException)))
            {
                ExceptionPolicy.HandleException(ex, "Business Object Policy");
            }

            base.DataPortal_OnDataPortalException(e, ex);
        }
    }
}
