// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the field manager that holds
// the values of managed properties (FieldExists, IsFieldDirty, GetChildren, GetRegisteredProperties,
// HasFields, UpdateChildren).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Csla.Core.FieldManager
{
    /// <summary>
    /// One stored value of a managed property and whether it changed since the object was last
    /// marked clean.
    /// </summary>
    [Serializable]
    internal class FieldData
    {
        public string Name;
        public object Value;
        public bool IsSelfDirty;
    }

    /// <summary>
    /// Holds the values of an object's managed properties.
    /// </summary>
    [Serializable]
    public class FieldDataManager
    {
        private readonly Type _ownerType;
        // A list (not a dictionary) is what gets serialized: a deserialized Dictionary is only
        // filled after the owners' OnDeserialized handlers, which need to see the children.
        private List<FieldData> _fieldList = new List<FieldData>();
        private Stack<List<FieldData>> _undoStates;

        [NonSerialized]
        private Dictionary<string, FieldData> _index;

        private Dictionary<string, FieldData> Index
        {
            get
            {
                if (_index == null)
                {
                    _index = new Dictionary<string, FieldData>();
                    foreach (var entry in _fieldList)
                        _index[entry.Name] = entry;
                }
                return _index;
            }
        }

        internal FieldDataManager(Type ownerType)
        {
            _ownerType = ownerType;
            PropertyInfoManager.EnsureStaticsInitialized(ownerType);
        }

        /// <summary>True when the owner type has managed properties.</summary>
        public bool HasFields
        {
            get { return PropertyInfoManager.GetRegisteredProperties(_ownerType).Count > 0; }
        }

        /// <summary>The managed properties of the owner type, base types first.</summary>
        public List<IPropertyInfo> GetRegisteredProperties()
        {
            return PropertyInfoManager.GetRegisteredProperties(_ownerType);
        }

        /// <summary>True once the property has been loaded or set on this object.</summary>
        public bool FieldExists(IPropertyInfo property)
        {
            return Index.ContainsKey(property.Name);
        }

        /// <summary>True when the property changed since the object was last marked clean.</summary>
        public bool IsFieldDirty(IPropertyInfo property)
        {
            FieldData field;
            if (!Index.TryGetValue(property.Name, out field))
                return false;
            var child = field.Value as ITrackStatus;
            return field.IsSelfDirty || (child != null && IsChildObject(field.Value) && child.IsDirty);
        }

        /// <summary>The child business objects and child lists held in managed properties.</summary>
        public List<object> GetChildren()
        {
            return _fieldList.Where(f => IsChildObject(f.Value)).Select(f => f.Value).ToList();
        }

        /// <summary>
        /// Saves every child object and child list through the child data portal (Child_Insert,
        /// Child_Update or Child_DeleteSelf), passing the parameters on.
        /// </summary>
        public void UpdateChildren(params object[] parameters)
        {
            foreach (var child in GetChildren())
                DataPortal.UpdateChild(child, parameters);
        }

        internal static bool IsChildObject(object value)
        {
            return value is IEditableBusinessObject || value is IEditableCollection;
        }

        internal bool TryGetValue(string name, out object value)
        {
            FieldData field;
            if (Index.TryGetValue(name, out field))
            {
                value = field.Value;
                return true;
            }
            value = null;
            return false;
        }

        internal void SetValue(string name, object value, bool markDirty)
        {
            FieldData field;
            if (!Index.TryGetValue(name, out field))
            {
                field = new FieldData { Name = name };
                Index.Add(name, field);
                _fieldList.Add(field);
            }
            field.Value = value;
            if (markDirty)
                field.IsSelfDirty = true;
        }

        internal IEnumerable<KeyValuePair<string, object>> Values
        {
            get { return _fieldList.Select(f => new KeyValuePair<string, object>(f.Name, f.Value)); }
        }

        /// <summary>True when a plain (non-child) field changed.</summary>
        internal bool IsSelfDirty()
        {
            return _fieldList.Any(f => f.IsSelfDirty && !IsChildObject(f.Value));
        }

        /// <summary>True when a child object or child list is dirty.</summary>
        internal bool IsChildDirty()
        {
            return GetChildren().Cast<ITrackStatus>().Any(c => c.IsDirty);
        }

        internal bool IsChildValid()
        {
            return GetChildren().Cast<ITrackStatus>().All(c => c.IsValid);
        }

        internal bool IsChildBusy()
        {
            return GetChildren().Cast<ITrackStatus>().Any(c => c.IsBusy);
        }

        internal void MarkClean()
        {
            foreach (var field in _fieldList)
                field.IsSelfDirty = false;
        }

        #region Undo

        internal int EditLevel
        {
            get { return _undoStates == null ? 0 : _undoStates.Count; }
        }

        internal void CopyState(int parentEditLevel)
        {
            if (_undoStates == null)
                _undoStates = new Stack<List<FieldData>>();
            _undoStates.Push(_fieldList.Select(f => new FieldData { Name = f.Name, Value = f.Value, IsSelfDirty = f.IsSelfDirty }).ToList());
            foreach (IUndoableObject child in GetChildren())
                child.CopyState(parentEditLevel);
        }

        internal void UndoChanges(int parentEditLevel)
        {
            if (EditLevel == 0)
                return;
            _fieldList = _undoStates.Pop();
            _index = null;
            foreach (IUndoableObject child in GetChildren())
                child.UndoChanges(parentEditLevel);
        }

        internal void AcceptChanges(int parentEditLevel)
        {
            if (EditLevel == 0)
                return;
            _undoStates.Pop();
            foreach (IUndoableObject child in GetChildren())
                child.AcceptChanges(parentEditLevel);
        }

        #endregion
    }
}
