// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the read-only object, command
// and criteria bases (ReadOnlyBase<T>, CommandBase<T>, CriteriaBase<T>, SingleCriteria<B, C>,
// SingleCriteria<C>) with their managed properties and data portal hooks.
using System;
using System.Linq.Expressions;
using Csla.Core;
using Csla.Core.FieldManager;

namespace Csla.Core
{
    /// <summary>
    /// Managed properties and data portal hooks of the objects that are not editable.
    /// </summary>
    [Serializable]
    public abstract class DataPortalObjectBase : ManagedObjectBase, IDataPortalTarget, ICloneable
    {
        [field: NonSerialized]
        public event EventHandler<ErrorEventArgs> UnhandledAsyncException;

        internal DataPortalObjectBase()
        {
        }

        protected virtual void OnUnhandledAsyncException(ErrorEventArgs error)
        {
            var handler = UnhandledAsyncException;
            if (handler != null)
                handler(this, error);
        }

        protected virtual void DataPortal_OnDataPortalInvoke(DataPortalEventArgs e)
        {
        }

        protected virtual void DataPortal_OnDataPortalInvokeComplete(DataPortalEventArgs e)
        {
        }

        protected virtual void DataPortal_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
        }

        protected virtual void Child_OnDataPortalInvoke(DataPortalEventArgs e)
        {
        }

        protected virtual void Child_OnDataPortalInvokeComplete(DataPortalEventArgs e)
        {
        }

        protected virtual void Child_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
        }

        void IDataPortalTarget.OnInvoke(DataPortalEventArgs e, bool child)
        {
            if (child) Child_OnDataPortalInvoke(e); else DataPortal_OnDataPortalInvoke(e);
        }

        void IDataPortalTarget.OnInvokeComplete(DataPortalEventArgs e, bool child)
        {
            if (child) Child_OnDataPortalInvokeComplete(e); else DataPortal_OnDataPortalInvokeComplete(e);
        }

        void IDataPortalTarget.OnException(DataPortalEventArgs e, Exception ex, bool child)
        {
            if (child) Child_OnDataPortalException(e, ex); else DataPortal_OnDataPortalException(e, ex);
        }

        void IDataPortalTarget.MarkAsChild()
        {
        }

        void IDataPortalTarget.MarkNew()
        {
        }

        void IDataPortalTarget.MarkOld()
        {
        }

        object ICloneable.Clone()
        {
            return ObjectCloner.Clone(this);
        }
    }
}

namespace Csla
{
    /// <summary>
    /// A read-only business object of type T.
    /// </summary>
    [Serializable]
    public abstract class ReadOnlyBase<T> : DataPortalObjectBase where T : ReadOnlyBase<T>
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

        /// <summary>
        /// Always true in this stub, so GetProperty reaches ReadProperty unless a subclass
        /// overrides this check; in CSLA the check consults the authorization rules registered for
        /// the type and the current user, and can deny the read.
        /// </summary>
        public virtual bool CanReadProperty(IPropertyInfo property)
        {
            return true;
        }

        /// <summary>
        /// Always true in this stub for any method; CSLA checks the method against the type's
        /// authorization rules.
        /// </summary>
        public virtual bool CanExecuteMethod(IMemberInfo method)
        {
            return true;
        }

        /// <summary>
        /// The name form is also always true here, whereas CSLA looks the name up in the type's
        /// authorization rules.
        /// </summary>
        public virtual bool CanExecuteMethod(string methodName)
        {
            return true;
        }

        protected P GetProperty<P>(PropertyInfo<P> propertyInfo)
        {
            return CanReadProperty(propertyInfo) ? ReadProperty(propertyInfo) : default(P);
        }

        protected object GetProperty(IPropertyInfo propertyInfo)
        {
            return CanReadProperty(propertyInfo) ? ReadProperty(propertyInfo) : null;
        }

        public virtual T Clone()
        {
            return (T)ObjectCloner.Clone(this);
        }
    }

    /// <summary>
    /// A command object of type T, run on the data portal by DataPortal.Execute.
    /// </summary>
    [Serializable]
    public abstract class CommandBase<T> : DataPortalObjectBase where T : CommandBase<T>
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

        /// <summary>The command's work, run by DataPortal.Execute.</summary>
        protected virtual void DataPortal_Execute()
        {
            throw new NotSupportedException(Properties.Resources.ExecuteNotSupportedException);
        }

        public virtual T Clone()
        {
            return (T)ObjectCloner.Clone(this);
        }
    }

    /// <summary>
    /// A criteria object of type T with managed properties.
    /// </summary>
    [Serializable]
    public abstract class CriteriaBase<T> : ManagedObjectBase where T : CriteriaBase<T>
    {
        protected CriteriaBase()
        {
        }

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
    }

    /// <summary>
    /// Criteria holding one value, for an object of type B.
    /// </summary>
    [Serializable]
    public class SingleCriteria<B, C> : SingleCriteria<C>
    {
        public SingleCriteria(C value)
            : base(value)
        {
        }

        protected SingleCriteria()
        {
        }
    }

    /// <summary>
    /// Criteria holding one value.
    /// </summary>
    [Serializable]
    public class SingleCriteria<C> : CriteriaBase<SingleCriteria<C>>
    {
        private C _value;

        public SingleCriteria(C value)
        {
            _value = value;
        }

        protected SingleCriteria()
        {
        }

        public C Value
        {
            get { return _value; }
        }
    }
}
