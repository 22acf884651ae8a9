/*
 * Base class for CSLA dynamic lists that adds exception policy handling. Data portal failures go
 * to "Business Object Policy" unless the inner exception's immediate base type is
 * WarningException. Unhandled async exceptions always go to the policy, and both paths then call
 * the base handler.
 */
namespace Albezo.CommonServices.BO
{
    using System;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

    /// <summary>
    /// DynamicListBase Summary.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    [Serializable]
    public abstract class CPDynamicListBase<T> : DynamicListBase<T> 
        where T : Csla.Core.IEditableBusinessObject, Csla.Core.IUndoableObject, Csla.Core.ISavable, Csla.Serialization.Mobile.IMobileObject
    {
        protected override void DataPortal_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
            if (!ex.InnerException.GetType().BaseType.Equals(typeof(WarningException)))
            {
                ExceptionPolicy.HandleException(ex, "Business Object Policy");
            }

            base.DataPortal_OnDataPortalException(e, ex);
        }

        protected override void OnUnhandledAsyncException(Csla.Core.ErrorEventArgs error)
        {
            // Unlike the data portal handler, this one has no WarningException check.
            ExceptionPolicy.HandleException(error.Error, "Business Object Policy");
            base.OnUnhandledAsyncException(error);
        }
    }
}
