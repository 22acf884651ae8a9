// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the read-only lists
// (ReadOnlyListBase<T, C>, NameValueListBase<K, V> with NameValuePair) and DynamicListBase<T>,
// the list of root objects that are saved one by one. The read-only lists refuse changes while
// IsReadOnly is true; their fetch methods lift it while they load.
using System;
using System.Linq;
using Csla.Core;
using Csla.Serialization.Mobile;

namespace Csla
{
    /// <summary>
    /// Base of the lists the data portal fills; carries the data portal hooks.
    /// </summary>
    [Serializable]
    public abstract class DataPortalList<C> : ObservableBindingList<C>, IDataPortalTarget
    {
        [field: NonSerialized]
        public event EventHandler<ErrorEventArgs> UnhandledAsyncException;

        internal DataPortalList()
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
    }

    /// <summary>
    /// A list that refuses changes while IsReadOnly is true (the default).
    /// </summary>
    [Serializable]
    public abstract class ReadOnlyDataPortalList<C> : DataPortalList<C>, ICloneable
    {
        private bool _isReadOnly = true;

        internal ReadOnlyDataPortalList()
        {
        }

        public bool IsReadOnly
        {
            get { return _isReadOnly; }
            protected set { _isReadOnly = value; }
        }

        protected override void InsertItem(int index, C item)
        {
            CheckWritable();
            base.InsertItem(index, item);
        }

        protected override void RemoveItem(int index)
        {
            CheckWritable();
            base.RemoveItem(index);
        }

        protected override void SetItem(int index, C item)
        {
            CheckWritable();
            base.SetItem(index, item);
        }

        protected override void ClearItems()
        {
            CheckWritable();
            base.ClearItems();
        }

        private void CheckWritable()
        {
            if (_isReadOnly)
                throw new NotSupportedException(Properties.Resources.ChangeReadOnlyListException);
        }

        object ICloneable.Clone()
        {
            return ObjectCloner.Clone(this);
        }
    }

    /// <summary>
    /// A read-only list of read-only child objects of type C.
    /// </summary>
    [Serializable]
    public abstract class ReadOnlyListBase<T, C> : ReadOnlyDataPortalList<C>
        where T : ReadOnlyListBase<T, C>
    {
        public virtual T Clone()
        {
            return (T)ObjectCloner.Clone(this);
        }
    }

    /// <summary>
    /// A read-only list of key / value pairs.
    /// </summary>
    [Serializable]
    public abstract class NameValueListBase<K, V> : ReadOnlyDataPortalList<NameValueListBase<K, V>.NameValuePair>
    {
        /// <summary>One key and its value.</summary>
        [Serializable]
        public class NameValuePair
        {
            public NameValuePair(K key, V value)
            {
                Key = key;
                Value = value;
            }

            public K Key { get; private set; }

            public V Value { get; private set; }

            public override string ToString()
            {
                return Value == null ? string.Empty : Value.ToString();
            }
        }

        /// <summary>The value stored under the key, or the default value.</summary>
        public V Value(K key)
        {
            var item = GetItemByKey(key);
            return item == null ? default(V) : item.Value;
        }

        /// <summary>The key of the first pair holding the value, or the default key.</summary>
        public K Key(V value)
        {
            var item = GetItemByValue(value);
            return item == null ? default(K) : item.Key;
        }

        public bool ContainsKey(K key)
        {
            return GetItemByKey(key) != null;
        }

        public bool ContainsValue(V value)
        {
            return GetItemByValue(value) != null;
        }

        /// <summary>The first pair with the key, or null.</summary>
        public NameValuePair GetItemByKey(K key)
        {
            return this.FirstOrDefault(item => Equals(item.Key, key));
        }

        /// <summary>The first pair with the value, or null.</summary>
        public NameValuePair GetItemByValue(V value)
        {
            return this.FirstOrDefault(item => Equals(item.Value, value));
        }
    }

    /// <summary>
    /// A list of editable root objects; removing an item deletes it at once.
    /// </summary>
    [Serializable]
    public abstract class DynamicListBase<T> : DataPortalList<T>
        where T : IEditableBusinessObject, IUndoableObject, ISavable, IMobileObject
    {
        /// <summary>Saves the item at the index and puts the saved object in its place.</summary>
        public void SaveItem(int index)
        {
            var item = this[index];
            if (item.IsDirty && item.IsSavable)
            {
                var saved = (T)item.Save();
                var raise = RaiseListChangedEvents;
                RaiseListChangedEvents = false;
                try
                {
                    base.SetItem(index, saved);
                }
                finally
                {
                    RaiseListChangedEvents = raise;
                }
            }
        }

        public void SaveItem(T item)
        {
            SaveItem(IndexOf(item));
        }

        /// <summary>An item that exists in the database is deleted from it when removed.</summary>
        protected override void RemoveItem(int index)
        {
            var item = this[index];
            if (!item.IsNew)
            {
                item.DeleteChild();
                item.Save();
            }
            base.RemoveItem(index);
        }
    }
}
