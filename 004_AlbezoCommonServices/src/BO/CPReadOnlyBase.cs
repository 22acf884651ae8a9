/*
 * Base class for CSLA read-only objects that grants every property read check and every method
 * execution check. It also routes data portal, child data portal and unhandled async exceptions to
 * the "Business Object Policy" exception policy. Portal exceptions whose inner exception derives
 * directly from WarningException skip the policy. Every handler still calls its CSLA base handler.
 */
namespace Albezo.CommonServices.BO
{
    using System;
    using Csla;
    using Csla.Core;
    using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

    /// <summary>       
    /// CPReadOnlyBase Summary.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    [Serializable]
    public abstract class CPReadOnlyBase<T> : ReadOnlyBase<T>
        where T : CPReadOnlyBase<T>
    {
        /// <summary>
        /// Answers true for any property, without consulting the base class.
        /// </summary>
        public override bool CanReadProperty(IPropertyInfo property)
        {
            return true;
        }

        /// <summary>
        /// Both CanExecuteMethod overloads answer true for any method, by member info or by name.
        /// </summary>
        public override bool CanExecuteMethod(IMemberInfo method)
        {
            return true;
        }

        public override bool CanExecuteMethod(string methodName)
        {
            return true;
        }
        
        protected override void DataPortal_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
            if (!ex.InnerException.GetType().BaseType.Equals(typeof(WarningException)))
            {
                ExceptionPolicy.HandleException(ex, "Business Object Policy");
            }

            base.DataPortal_OnDataPortalException(e, ex);
        }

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
