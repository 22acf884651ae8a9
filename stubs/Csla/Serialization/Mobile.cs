// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the mobile serialization
// types the suite names (IMobileObject with GetState / SetState / GetChildren / SetChildren,
// SerializationInfo with AddValue / GetValue<T>, MobileFormatter). The suite's objects state their
// values through these; copies of objects are made by ObjectCloner.
using System;
using System.Collections.Generic;

namespace Csla.Serialization.Mobile
{
    /// <summary>An object that can state its values and children into a SerializationInfo.</summary>
    public interface IMobileObject
    {
        void GetState(SerializationInfo info);
        void GetChildren(SerializationInfo info, MobileFormatter formatter);
        void SetState(SerializationInfo info);
        void SetChildren(SerializationInfo info, MobileFormatter formatter);
    }

    /// <summary>The named values and children of one object.</summary>
    [Serializable]
    public class SerializationInfo
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();
        private readonly Dictionary<string, object> _children = new Dictionary<string, object>();

        public string TypeName { get; set; }

        public Dictionary<string, object> Values
        {
            get { return _values; }
        }

        public Dictionary<string, object> Children
        {
            get { return _children; }
        }

        public void AddValue(string name, object value)
        {
            _values[name] = value;
        }

        /// <summary>The value stored under the name, converted to T; default(T) when missing.</summary>
        public T GetValue<T>(string name)
        {
            object value;
            if (!_values.TryGetValue(name, out value) || value == null)
                return default(T);
            if (value is T)
                return (T)value;
            return (T)Utilities.CoerceValue(typeof(T), value);
        }

        public void AddChild(string name, object child)
        {
            _children[name] = child;
        }
    }

    /// <summary>The formatter handed to IMobileObject.GetChildren / SetChildren.</summary>
    public class MobileFormatter
    {
    }
}
