// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the managed-property
// plumbing shared by BusinessBase, ReadOnlyBase, CommandBase and CriteriaBase (ReadProperty,
// LoadProperty, the field manager, the mobile state hooks OnGetState / OnSetState).
using System;
using System.ComponentModel;
using Csla.Core.FieldManager;
using Csla.Serialization.Mobile;

namespace Csla.Core
{
    /// <summary>
    /// Base of the objects that keep their property values in a field manager.
    /// </summary>
    [Serializable]
    public abstract class ManagedObjectBase : IMobileObject
    {
        private FieldDataManager _fieldManager;

        /// <summary>The values of this object's managed properties.</summary>
        protected FieldDataManager FieldManager
        {
            get { return _fieldManager ?? (_fieldManager = new FieldDataManager(GetType())); }
        }

        internal FieldDataManager FieldManagerInternal
        {
            get { return FieldManager; }
        }

        #region Read / Load

        /// <summary>Reads a property value without authorization checks.</summary>
        protected P ReadProperty<P>(PropertyInfo<P> propertyInfo)
        {
            object value;
            if (!FieldManager.TryGetValue(propertyInfo.Name, out value))
                return propertyInfo.DefaultValue;
            if (value is P)
                return (P)value;
            if (value == null)
                return default(P);
            return (P)Utilities.CoerceValue(typeof(P), value);
        }

        /// <summary>Reads a property value without authorization checks.</summary>
        protected object ReadProperty(IPropertyInfo propertyInfo)
        {
            object value;
            if (FieldManager.TryGetValue(propertyInfo.Name, out value))
                return value;
            return propertyInfo.DefaultValue;
        }

        /// <summary>
        /// Stores a property value without marking the object dirty, running rules or raising
        /// events. A child object or list gets this object as its parent.
        /// </summary>
        protected void LoadProperty<P>(PropertyInfo<P> propertyInfo, P newValue)
        {
            LoadPropertyValue(propertyInfo, newValue);
        }

        /// <summary>Stores a nullable value into a property of the underlying type (null gives its default).</summary>
        protected void LoadProperty<P>(PropertyInfo<P> propertyInfo, P? newValue) where P : struct
        {
            LoadPropertyValue(propertyInfo, Utilities.CoerceValue(typeof(P), newValue));
        }

        /// <summary>Stores a property value, converting it to the property's type if needed.</summary>
        protected void LoadProperty(IPropertyInfo propertyInfo, object newValue)
        {
            LoadPropertyValue(propertyInfo, Utilities.CoerceValue(propertyInfo.Type, newValue));
        }

        internal virtual void LoadPropertyValue(IPropertyInfo propertyInfo, object newValue)
        {
            FieldManager.SetValue(propertyInfo.Name, newValue, false);
        }

        internal object ReadPropertyInternal(IPropertyInfo propertyInfo)
        {
            return ReadProperty(propertyInfo);
        }

        internal void LoadPropertyInternal(IPropertyInfo propertyInfo, object value)
        {
            LoadProperty(propertyInfo, value);
        }

        #endregion

        #region Mobile state

        /// <summary>Adds this object's own state to the serialization info.</summary>
        protected virtual void OnGetState(SerializationInfo info, StateMode mode)
        {
        }

        /// <summary>Reads this object's own state back from the serialization info.</summary>
        protected virtual void OnSetState(SerializationInfo info, StateMode mode)
        {
        }

        void IMobileObject.GetState(SerializationInfo info)
        {
            foreach (var field in FieldManager.Values)
            {
                if (!(field.Value is IMobileObject))
                    info.AddValue(field.Key, field.Value);
            }
            OnGetState(info, StateMode.Serialization);
        }

        void IMobileObject.SetState(SerializationInfo info)
        {
            foreach (var property in FieldManager.GetRegisteredProperties())
            {
                if (info.Values.ContainsKey(property.Name))
                    FieldManager.SetValue(property.Name, info.Values[property.Name], false);
            }
            OnSetState(info, StateMode.Serialization);
        }

        void IMobileObject.GetChildren(SerializationInfo info, MobileFormatter formatter)
        {
            foreach (var field in FieldManager.Values)
            {
                if (field.Value is IMobileObject)
                    info.AddChild(field.Key, field.Value);
            }
        }

        void IMobileObject.SetChildren(SerializationInfo info, MobileFormatter formatter)
        {
            foreach (var child in info.Children)
                LoadPropertyValueByName(child.Key, child.Value);
        }

        private void LoadPropertyValueByName(string name, object value)
        {
            foreach (var property in FieldManager.GetRegisteredProperties())
            {
                if (property.Name == name)
                {
                    LoadPropertyValue(property, value);
                    return;
                }
            }
        }

        #endregion
    }
}
