/*
 * Base class for editable CSLA lists that sends data portal and async exceptions to the "Business
 * Object Policy" exception policy and passes two settings down to its children. Setting
 * SuppressRuleCheck stores the flag, then calls SetupSuppressRuleCheck by name through reflection
 * on each child that implements IMetaDataCheck. SetMetaDataCheck hands a CPMetadataCheck to those
 * same children through the interface. Null items and children without IMetaDataCheck are left
 * untouched.
 */
namespace Albezo.CommonServices.BO
{
    using System;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

    /// <summary>
    /// CPBusinessListBase Summary.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    /// <typeparam name="C"></typeparam>
    [Serializable]
    public abstract class CPBusinessListBase<T, C> : BusinessListBase<T, C>, IMetaDataCheck
        where T : CPBusinessListBase<T, C>
        where C : Csla.Core.IEditableBusinessObject
    {
        /// <summary>
        /// Answers whether this object is Savable.
        /// </summary>
        public override bool IsSavable
        {
            get
            {
                foreach (C child in Items)
                {
                    Boolean x = child.IsSavable;
                }

                return base.IsSavable;
            }
        }

        private bool _SuppressRuleCheck = false;

        /// <summary>
        /// Suppresses the rule check on this list and passes the setting on to its children.
        /// 
        /// NOTE:   The burden falls on the coder to set this value back to false.
        /// 
        /// </summary>
        public bool SuppressRuleCheck
        {
            get
            {
                return _SuppressRuleCheck;
            }
            set
            {
                _SuppressRuleCheck = value;
                // The flag is pushed to the children on every assignment, even when the value is
                // unchanged, so setting it to false again also resets each child.
                SetupSuppressRuleCheck(_SuppressRuleCheck);
            }
        }

        public void SetupSuppressRuleCheck(bool bSuppressRuleCheck)
        {
            foreach (C deletedChild in this)
            {
                if (deletedChild != null && deletedChild is IMetaDataCheck)
                {
                    // The child's runtime type must expose a public SetupSuppressRuleCheck method
                    // that takes one bool. CallByName looks it up with GetMethod, so a child
                    // lacking that method ends in an exception here.
                    CPUtilities.CallByName(deletedChild, "SetupSuppressRuleCheck", CallType.Method, bSuppressRuleCheck);
                }
                else if (deletedChild is Csla.Core.IEditableCollection && deletedChild is IMetaDataCheck)
                {
                    CPUtilities.CallByName(deletedChild, "SetupSuppressRuleCheck", CallType.Method, bSuppressRuleCheck);
                }
            }
        }


        protected override void Child_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
            // The policy is skipped only when the inner exception's immediate base class is
            // WarningException, as with GeneralException or LicenseException. A class derived one
            // level further is still sent to the policy, because only BaseType is compared. The
            // base handler runs in either case.
            if (!ex.InnerException.GetType().BaseType.Equals(typeof(WarningException)))
            {
                ExceptionPolicy.HandleException(ex, "Business Object Policy");
            }

            base.Child_OnDataPortalException(e, ex);
        }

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
            // There is no warning filter here, so every unhandled async error reaches the policy
            // before the base handler.
            ExceptionPolicy.HandleException(error.Error, "Business Object Policy");
            base.OnUnhandledAsyncException(error);
        }

        #region IMetaDataCheck Members
        /// <summary>
        /// Held for this list only: SetMetaDataCheck forwards its argument to the children but does
        /// not assign this property.
        /// </summary>
        public CPMetadataCheck MetaDataCheck { get; set; }

        public void SetMetaDataCheck(CPMetadataCheck metaDataCheck)
        {
            foreach (C deletedChild in this)
            {
                if (deletedChild != null && deletedChild is IMetaDataCheck)
                {                    
                    ((IMetaDataCheck)deletedChild).SetMetaDataCheck(metaDataCheck);
                }
                else if (deletedChild is Csla.Core.IEditableCollection && deletedChild is IMetaDataCheck)
                {
                    ((IMetaDataCheck)deletedChild).SetMetaDataCheck(metaDataCheck);
                }
            }
        }
        #endregion
    }
}
