// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: BusinessBase<T>, the base of
// the editable root and child objects (RegisterProperty in its lambda and PropertyInfo forms,
// Save through the local data portal, Clone).
using System;
using System.Linq.Expressions;
using Csla.Core.FieldManager;
using Csla.Rules;

namespace Csla
{
    /// <summary>
    /// Base of an editable business object of type T.
    /// </summary>
    [Serializable]
    public abstract class BusinessBase<T> : Core.BusinessBase where T : BusinessBase<T>
    {
        #region RegisterProperty

        protected static PropertyInfo<P> RegisterProperty<P>(PropertyInfo<P> info)
        {
            return PropertyInfoManager.Register(typeof(T), info);
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Type objectType, PropertyInfo<P> info)
        {
            return PropertyInfoManager.Register(objectType, info);
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, P>> propertyLambdaExpression)
        {
            return PropertyInfoManager.Register<T, P>(propertyLambdaExpression, null, false, default(P));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, object>> propertyLambdaExpression)
        {
            return PropertyInfoManager.Register<T, P>(propertyLambdaExpression, null, false, default(P));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, object>> propertyLambdaExpression, string friendlyName)
        {
            return PropertyInfoManager.Register<T, P>(propertyLambdaExpression, friendlyName, false, default(P));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, object>> propertyLambdaExpression, P defaultValue)
        {
            return PropertyInfoManager.Register<T, P>(propertyLambdaExpression, null, true, defaultValue);
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, object>> propertyLambdaExpression, string friendlyName, P defaultValue)
        {
            return PropertyInfoManager.Register<T, P>(propertyLambdaExpression, friendlyName, true, defaultValue);
        }

        #endregion

        #region Save and clone

        /// <summary>
        /// Saves the object through the data portal (insert, update or delete) and returns the
        /// saved object, which is a new instance.
        /// </summary>
        public virtual T Save()
        {
            return Save(false);
        }

        /// <summary>
        /// Saves the object; with forceUpdate a new object is saved as an update.
        /// </summary>
        public T Save(bool forceUpdate)
        {
            if (forceUpdate && IsNew)
            {
                MarkOld();
                MarkDirty(true);
            }
            if (IsChild)
                throw new InvalidOperationException(Properties.Resources.NoSaveChildException);
            if (EditLevel > 0)
                throw new InvalidOperationException(Properties.Resources.NoSaveEditingException);
            if (!IsValid && !IsDeleted)
                throw new ValidationException(Properties.Resources.NoSaveInvalidException);
            if (IsBusy)
                throw new InvalidOperationException(Properties.Resources.BusyObjectsMayNotBeSaved);
            T result = IsDirty ? DataPortal.Update((T)this) : (T)this;
            OnSaved(result, null, null);
            return result;
        }

        internal override object SaveObject()
        {
            return Save();
        }

        /// <summary>A deep copy of the object graph.</summary>
        public virtual T Clone()
        {
            return (T)GetClone();
        }

        #endregion
    }
}
