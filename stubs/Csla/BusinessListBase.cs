// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: BusinessListBase<T, C>, the
// editable list of child objects (DeletedList, Parent, child status, Save, the Child_Update that
// saves the deleted and changed children, AddNewCore through the child data portal).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.Serialization;
using Csla.Core;
using Csla.Rules;

namespace Csla
{
    /// <summary>
    /// An editable list of child business objects of type C.
    /// </summary>
    [Serializable]
    public abstract class BusinessListBase<T, C> : ObservableBindingList<C>, IEditableCollection, ISavable, ICloneable,
        INotifyChildChanged, IDataPortalTarget
        where T : BusinessListBase<T, C>
        where C : IEditableBusinessObject
    {
        private MobileList<C> _deletedList;
        private bool _isChild;
        private Stack<Tuple<List<C>, List<C>>> _undoStates;

        [NonSerialized]
        private IParent _parent;

        [field: NonSerialized]
        public event EventHandler<ChildChangedEventArgs> ChildChanged;

        [field: NonSerialized]
        public event EventHandler<SavedEventArgs> Saved;

        [field: NonSerialized]
        public event EventHandler<ErrorEventArgs> UnhandledAsyncException;

        /// <summary>The removed children that still have to be deleted from the database.</summary>
        protected MobileList<C> DeletedList
        {
            get { return _deletedList ?? (_deletedList = new MobileList<C>()); }
        }

        #region Status

        public virtual bool IsDirty
        {
            get { return (_deletedList != null && _deletedList.Count > 0) || this.Any(c => c.IsDirty); }
        }

        public bool IsSelfDirty
        {
            get { return IsDirty; }
        }

        public virtual bool IsValid
        {
            get { return this.All(c => c.IsValid); }
        }

        public bool IsSelfValid
        {
            get { return IsValid; }
        }

        public virtual bool IsSavable
        {
            get { return IsDirty && IsValid && !IsBusy; }
        }

        public virtual bool IsBusy
        {
            get { return this.Any(c => c.IsBusy); }
        }

        public bool IsChild
        {
            get { return _isChild; }
        }

        bool ITrackStatus.IsNew
        {
            get { return false; }
        }

        bool ITrackStatus.IsDeleted
        {
            get { return false; }
        }

        protected void MarkAsChild()
        {
            _isChild = true;
        }

        /// <summary>The object that holds this list.</summary>
        public IParent Parent
        {
            get { return _parent; }
        }

        protected void SetParent(IParent parent)
        {
            _parent = parent;
        }

        void IEditableCollection.SetParent(IParent parent)
        {
            _parent = parent;
        }

        void IParent.RemoveChild(IEditableBusinessObject child)
        {
            Remove((C)child);
        }

        /// <summary>True when the item was removed from the list and waits to be deleted.</summary>
        public bool ContainsDeleted(C item)
        {
            return _deletedList != null && _deletedList.Contains(item);
        }

        #endregion

        #region List changes

        protected override void InsertItem(int index, C item)
        {
            HookItem(item);
            base.InsertItem(index, item);
        }

        /// <summary>A removed child that is not new goes to DeletedList, marked for deletion.</summary>
        protected override void RemoveItem(int index)
        {
            var item = this[index];
            DeleteItem(item);
            base.RemoveItem(index);
        }

        protected override void SetItem(int index, C item)
        {
            var old = this[index];
            DeleteItem(old);
            HookItem(item);
            base.SetItem(index, item);
        }

        protected override void ClearItems()
        {
            foreach (var item in this.ToList())
                DeleteItem(item);
            base.ClearItems();
        }

        private void DeleteItem(C item)
        {
            UnhookItem(item);
            if (!item.IsNew)
            {
                item.DeleteChild();
                DeletedList.Add(item);
            }
        }

        private void HookItem(C item)
        {
            item.SetParent(this);
            var notify = item as INotifyPropertyChanged;
            if (notify != null)
                notify.PropertyChanged += Item_PropertyChanged;
            var childChanged = item as INotifyChildChanged;
            if (childChanged != null)
                childChanged.ChildChanged += Item_ChildChanged;
        }

        private void UnhookItem(C item)
        {
            var notify = item as INotifyPropertyChanged;
            if (notify != null)
                notify.PropertyChanged -= Item_PropertyChanged;
            var childChanged = item as INotifyChildChanged;
            if (childChanged != null)
                childChanged.ChildChanged -= Item_ChildChanged;
        }

        private void Item_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (RaiseListChangedEvents)
                OnChildChanged(new ChildChangedEventArgs(sender, e, null));
        }

        private void Item_ChildChanged(object sender, ChildChangedEventArgs e)
        {
            if (RaiseListChangedEvents)
                OnChildChanged(e);
        }

        /// <summary>Runs when an item (or an item's child) changed; raises ChildChanged.</summary>
        protected virtual void OnChildChanged(ChildChangedEventArgs e)
        {
            var handler = ChildChanged;
            if (handler != null)
                handler(this, e);
        }

        protected virtual void OnUnhandledAsyncException(ErrorEventArgs error)
        {
            var handler = UnhandledAsyncException;
            if (handler != null)
                handler(this, error);
        }

        /// <summary>Creates a child through the child data portal and adds it.</summary>
        protected override C AddNewCore()
        {
            var item = DataPortal.CreateChild<C>();
            Add(item);
            return item;
        }

        [OnDeserialized]
        private void OnDeserializedHandler(StreamingContext context)
        {
            foreach (var item in this)
                HookItem(item);
            if (_deletedList != null)
            {
                foreach (var item in _deletedList)
                    item.SetParent(this);
            }
        }

        #endregion

        #region Undo

        protected int EditLevel
        {
            get { return _undoStates == null ? 0 : _undoStates.Count; }
        }

        int IUndoableObject.EditLevel
        {
            get { return EditLevel; }
        }

        /// <summary>
        /// Takes a snapshot even when the list is a child; CSLA's BusinessListBase throws
        /// NotSupportedException from BeginEdit, CancelEdit and ApplyEdit on a child list, which is
        /// undone through its parent instead.
        /// </summary>
        public void BeginEdit()
        {
            ((IUndoableObject)this).CopyState(EditLevel + 1);
        }

        public void CancelEdit()
        {
            ((IUndoableObject)this).UndoChanges(EditLevel - 1);
        }

        public void ApplyEdit()
        {
            ((IUndoableObject)this).AcceptChanges(EditLevel - 1);
        }

        /// <summary>
        /// parentEditLevel is only passed on to the children here; CSLA compares it with the list's
        /// edit level in CopyState, UndoChanges and AcceptChanges and throws UndoException on a
        /// mismatch, while this stub takes or pops a snapshot whatever level is given.
        /// </summary>
        void IUndoableObject.CopyState(int parentEditLevel)
        {
            if (_undoStates == null)
                _undoStates = new Stack<Tuple<List<C>, List<C>>>();
            _undoStates.Push(Tuple.Create(this.ToList(), DeletedList.ToList()));
            foreach (var item in this.Concat(DeletedList))
                item.CopyState(parentEditLevel);
        }

        void IUndoableObject.UndoChanges(int parentEditLevel)
        {
            if (EditLevel == 0)
                return;
            var state = _undoStates.Pop();
            var raise = RaiseListChangedEvents;
            RaiseListChangedEvents = false;
            foreach (var item in this)
                UnhookItem(item);
            Items.Clear();
            DeletedList.Clear();
            foreach (var item in state.Item1)
            {
                item.UndoChanges(parentEditLevel);
                HookItem(item);
                Items.Add(item);
            }
            foreach (var item in state.Item2)
            {
                item.UndoChanges(parentEditLevel);
                DeletedList.Add(item);
            }
            RaiseListChangedEvents = raise;
            OnCollectionChanged(new System.Collections.Specialized.NotifyCollectionChangedEventArgs(System.Collections.Specialized.NotifyCollectionChangedAction.Reset));
        }

        void IUndoableObject.AcceptChanges(int parentEditLevel)
        {
            if (EditLevel == 0)
                return;
            _undoStates.Pop();
            foreach (var item in this.Concat(DeletedList))
                item.AcceptChanges(parentEditLevel);
        }

        #endregion

        #region Save and clone

        /// <summary>Saves a root list through the data portal and returns the saved list.</summary>
        public virtual T Save()
        {
            if (IsChild)
                throw new InvalidOperationException(Properties.Resources.NoSaveChildException);
            if (EditLevel > 0)
                throw new InvalidOperationException(Properties.Resources.NoSaveEditingException);
            if (!IsValid)
                throw new ValidationException(Properties.Resources.NoSaveInvalidException);
            if (IsBusy)
                throw new InvalidOperationException(Properties.Resources.BusyObjectsMayNotBeSaved);
            T result = IsDirty ? DataPortal.Update((T)this) : (T)this;
            OnSaved(result, null, null);
            return result;
        }

        object ISavable.Save()
        {
            return Save();
        }

        protected virtual void OnSaved(T newObject, Exception e, object userState)
        {
            var handler = Saved;
            if (handler != null)
                handler(this, new SavedEventArgs(newObject, e, userState));
        }

        public virtual T Clone()
        {
            return (T)ObjectCloner.Clone(this);
        }

        object ICloneable.Clone()
        {
            return Clone();
        }

        #endregion

        #region Data portal

        /// <summary>Saves the list as a root: its deleted and changed children.</summary>
        protected virtual void DataPortal_Update()
        {
            Child_Update();
        }

        protected virtual void Child_Create()
        {
        }

        /// <summary>
        /// Deletes the removed children, then inserts or updates the changed ones, through the
        /// child data portal with the given parameters.
        /// </summary>
        protected virtual void Child_Update(params object[] parameters)
        {
            var raise = RaiseListChangedEvents;
            RaiseListChangedEvents = false;
            try
            {
                foreach (var child in DeletedList)
                    DataPortal.UpdateChild(child, parameters);
                DeletedList.Clear();
                foreach (var child in this)
                {
                    if (child.IsDirty)
                        DataPortal.UpdateChild(child, parameters);
                }
            }
            finally
            {
                RaiseListChangedEvents = raise;
            }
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
            MarkAsChild();
        }

        void IDataPortalTarget.MarkNew()
        {
        }

        void IDataPortalTarget.MarkOld()
        {
        }

        #endregion
    }
}
