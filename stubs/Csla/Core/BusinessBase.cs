// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the editable business object
// base (Csla.Core.BusinessBase) with its status (IsNew, IsDirty, IsSelfDirty, IsValid, IsSavable,
// IsDeleted, IsChild), the Mark* methods, managed GetProperty / SetProperty, property-change
// notification, the rules hook-up, child objects and parents, n-level undo and the data portal hooks.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Runtime.Serialization;
using System.Security;
using Csla.Rules;

namespace Csla.Core
{
    /// <summary>
    /// Base of the editable business objects.
    /// </summary>
    [Serializable]
    public abstract class BusinessBase : ManagedObjectBase, IEditableBusinessObject, IEditableObject, ICloneable, ISavable,
        INotifyPropertyChanged, INotifyPropertyChanging, INotifyChildChanged, IDataPortalTarget, IRulesHost
    {
        private bool _isNew = true;
        private bool _isDeleted;
        private bool _isDirty = true;
        private bool _isChild;
        private BusinessRules _businessRules;
        private Stack<bool[]> _undoStates;

        [NonSerialized]
        private IParent _parent;

        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        [field: NonSerialized]
        public event PropertyChangingEventHandler PropertyChanging;

        [field: NonSerialized]
        public event EventHandler<ChildChangedEventArgs> ChildChanged;

        [field: NonSerialized]
        public event EventHandler<SavedEventArgs> Saved;

        [field: NonSerialized]
        public event EventHandler<ErrorEventArgs> UnhandledAsyncException;

        protected BusinessBase()
        {
            Initialize();
            _businessRules = new BusinessRules(this);
            _businessRules.EnsureTypeRules();
        }

        /// <summary>Runs first in the constructor; override to set up the object.</summary>
        protected virtual void Initialize()
        {
        }

        #region Status

        public bool IsNew
        {
            get { return _isNew; }
        }

        public bool IsDeleted
        {
            get { return _isDeleted; }
        }

        public bool IsChild
        {
            get { return _isChild; }
        }

        /// <summary>True when this object's own fields changed (children not counted).</summary>
        public virtual bool IsSelfDirty
        {
            get { return _isDirty || FieldManager.IsSelfDirty(); }
        }

        /// <summary>True when this object or one of its children changed.</summary>
        public virtual bool IsDirty
        {
            get { return IsSelfDirty || FieldManager.IsChildDirty(); }
        }

        /// <summary>True when none of this object's own rules is broken with error severity.</summary>
        public virtual bool IsSelfValid
        {
            get { return BusinessRules.IsValid; }
        }

        /// <summary>True when this object and all its children are valid.</summary>
        public virtual bool IsValid
        {
            get { return IsSelfValid && FieldManager.IsChildValid(); }
        }

        /// <summary>
        /// Counts only busy children in this stub; CSLA's IsBusy also counts the object's own busy
        /// state, such as its running async rules, so an object with a pending async rule is not
        /// busy here and can be saved.
        /// </summary>
        public virtual bool IsBusy
        {
            get { return FieldManager.IsChildBusy(); }
        }

        /// <summary>True when the object has changes, is valid and is not busy.</summary>
        public virtual bool IsSavable
        {
            get { return IsDirty && IsValid && !IsBusy; }
        }

        /// <summary>When true, data binding's IEditableObject calls do nothing.</summary>
        protected bool DisableIEditableObject { get; set; }

        /// <summary>The rules broken on this object.</summary>
        public virtual BrokenRulesCollection BrokenRulesCollection
        {
            get { return BusinessRules.GetBrokenRules(); }
        }

        protected BusinessRules BusinessRules
        {
            get
            {
                if (_businessRules == null)
                {
                    _businessRules = new BusinessRules(this);
                    _businessRules.EnsureTypeRules();
                }
                return _businessRules;
            }
        }

        /// <summary>The list or object that holds this child.</summary>
        public IParent Parent
        {
            get { return _parent; }
        }

        protected void SetParent(IParent parent)
        {
            _parent = parent;
        }

        void IEditableBusinessObject.SetParent(IParent parent)
        {
            _parent = parent;
        }

        #endregion

        #region Mark methods

        protected virtual void MarkNew()
        {
            _isNew = true;
            _isDeleted = false;
            MarkDirty();
        }

        protected virtual void MarkOld()
        {
            _isNew = false;
            MarkClean();
        }

        protected void MarkDeleted()
        {
            _isDeleted = true;
            MarkDirty();
        }

        protected void MarkDirty()
        {
            MarkDirty(false);
        }

        protected void MarkDirty(bool suppressEvent)
        {
            _isDirty = true;
            if (!suppressEvent)
                OnUnknownPropertyChanged();
        }

        protected void MarkClean()
        {
            _isDirty = false;
            FieldManager.MarkClean();
            OnUnknownPropertyChanged();
        }

        protected void MarkAsChild()
        {
            _isChild = true;
        }

        /// <summary>Marks the object for deletion; it is deleted when saved.</summary>
        public virtual void Delete()
        {
            // Marks even a child object deleted; CSLA's Delete throws NotSupportedException when
            // IsChild is true, because a child is removed through its parent list.
            MarkDeleted();
        }

        void IEditableBusinessObject.DeleteChild()
        {
            MarkDeleted();
        }

        #endregion

        #region Authorization

        /// <summary>
        /// Always true in this stub, as are CanWriteProperty and both CanExecuteMethod overloads;
        /// CSLA checks the type's authorization rules, so a property or method that a rule denies
        /// stays readable, writable and callable here, and SetProperty never throws its
        /// SecurityException.
        /// </summary>
        public virtual bool CanReadProperty(IPropertyInfo property)
        {
            return true;
        }

        public virtual bool CanWriteProperty(IPropertyInfo property)
        {
            return true;
        }

        public virtual bool CanExecuteMethod(IMemberInfo method)
        {
            return true;
        }

        public virtual bool CanExecuteMethod(string methodName)
        {
            return true;
        }

        #endregion

        #region Get / Set

        protected P GetProperty<P>(PropertyInfo<P> propertyInfo)
        {
            return CanReadProperty(propertyInfo) ? ReadProperty(propertyInfo) : default(P);
        }

        protected object GetProperty(IPropertyInfo propertyInfo)
        {
            return CanReadProperty(propertyInfo) ? ReadProperty(propertyInfo) : null;
        }

        /// <summary>
        /// Changes a property value: when the value differs, raises PropertyChanging, stores it,
        /// marks the field dirty and calls PropertyHasChanged (which runs the property's rules).
        /// </summary>
        protected void SetProperty<P>(PropertyInfo<P> propertyInfo, P newValue)
        {
            SetPropertyValue(propertyInfo, newValue);
        }

        /// <summary>Sets a SmartDate property from a value of another type (text, DateTime), converting it.</summary>
        protected void SetProperty<V>(PropertyInfo<SmartDate> propertyInfo, V newValue)
        {
            SetPropertyValue(propertyInfo, Utilities.CoerceValue(propertyInfo.Type, newValue));
        }

        protected void SetProperty(IPropertyInfo propertyInfo, object newValue)
        {
            SetPropertyValue(propertyInfo, Utilities.CoerceValue(propertyInfo.Type, newValue));
        }

        private void SetPropertyValue(IPropertyInfo propertyInfo, object newValue)
        {
            if (!CanWriteProperty(propertyInfo))
                throw new SecurityException(string.Format(Properties.Resources.PropertySetNotAllowed, propertyInfo.Name));
            if (newValue == null && propertyInfo.Type == typeof(string))
                newValue = string.Empty;
            object oldValue = ReadProperty(propertyInfo);
            if (Equals(oldValue, newValue))
            {
                if (!FieldManager.FieldExists(propertyInfo))
                    FieldManager.SetValue(propertyInfo.Name, newValue, false);
                return;
            }
            OnPropertyChanging(propertyInfo);
            HookChild(oldValue, newValue);
            FieldManager.SetValue(propertyInfo.Name, newValue, true);
            PropertyHasChanged(propertyInfo);
        }

        internal override void LoadPropertyValue(IPropertyInfo propertyInfo, object newValue)
        {
            object oldValue;
            FieldManager.TryGetValue(propertyInfo.Name, out oldValue);
            HookChild(oldValue, newValue);
            base.LoadPropertyValue(propertyInfo, newValue);
        }

        /// <summary>
        /// Runs after a property changed: marks the object dirty, runs the rules of the property
        /// and raises PropertyChanged for it and for the properties its rules affect.
        /// </summary>
        protected virtual void PropertyHasChanged(IPropertyInfo property)
        {
            MarkDirty(true);
            var names = BusinessRules.CheckRulesForChange(property);
            OnPropertyChanged(property);
            foreach (var name in names)
            {
                if (name != property.Name)
                    OnPropertyChanged(name);
            }
        }

        protected virtual void OnPropertyChanging(IPropertyInfo propertyInfo)
        {
            OnPropertyChanging(propertyInfo.Name);
        }

        protected virtual void OnPropertyChanging(string propertyName)
        {
            var handler = PropertyChanging;
            if (handler != null)
                handler(this, new PropertyChangingEventArgs(propertyName));
        }

        protected virtual void OnPropertyChanged(IPropertyInfo propertyInfo)
        {
            OnPropertyChanged(propertyInfo.Name);
        }

        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }

        protected virtual void OnUnknownPropertyChanged()
        {
            OnPropertyChanged(string.Empty);
        }

        protected virtual void OnUnhandledAsyncException(ErrorEventArgs error)
        {
            var handler = UnhandledAsyncException;
            if (handler != null)
                handler(this, error);
        }

        #endregion

        #region Children

        private void HookChild(object oldValue, object newValue)
        {
            if (ReferenceEquals(oldValue, newValue))
                return;
            if (IsChildObject(oldValue))
                UnhookChildEvents(oldValue);
            if (IsChildObject(newValue))
            {
                SetChildParent(newValue);
                HookChildEvents(newValue);
            }
        }

        private static bool IsChildObject(object value)
        {
            return global::Csla.Core.FieldManager.FieldDataManager.IsChildObject(value);
        }

        private void SetChildParent(object child)
        {
            var bo = child as IEditableBusinessObject;
            if (bo != null)
                bo.SetParent(this);
            var list = child as IEditableCollection;
            if (list != null)
                list.SetParent(this);
        }

        private void HookChildEvents(object child)
        {
            var collection = child as INotifyCollectionChanged;
            if (collection != null)
                collection.CollectionChanged += Child_CollectionChanged;
            else
            {
                var notify = child as INotifyPropertyChanged;
                if (notify != null)
                    notify.PropertyChanged += Child_PropertyChanged;
            }
            var childChanged = child as INotifyChildChanged;
            if (childChanged != null)
                childChanged.ChildChanged += Child_ChildChanged;
        }

        private void UnhookChildEvents(object child)
        {
            var collection = child as INotifyCollectionChanged;
            if (collection != null)
                collection.CollectionChanged -= Child_CollectionChanged;
            var notify = child as INotifyPropertyChanged;
            if (notify != null)
                notify.PropertyChanged -= Child_PropertyChanged;
            var childChanged = child as INotifyChildChanged;
            if (childChanged != null)
                childChanged.ChildChanged -= Child_ChildChanged;
        }

        private void Child_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            OnChildChanged(new ChildChangedEventArgs(sender, e, null));
        }

        private void Child_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            OnChildChanged(new ChildChangedEventArgs(sender, null, e));
        }

        private void Child_ChildChanged(object sender, ChildChangedEventArgs e)
        {
            OnChildChanged(e);
        }

        /// <summary>Runs when a child object or child list changed; raises ChildChanged.</summary>
        protected virtual void OnChildChanged(ChildChangedEventArgs e)
        {
            var handler = ChildChanged;
            if (handler != null)
                handler(this, e);
        }

        void IParent.RemoveChild(IEditableBusinessObject child)
        {
        }

        [OnDeserialized]
        private void OnDeserializedHandler(StreamingContext context)
        {
            foreach (var child in FieldManager.GetChildren())
            {
                SetChildParent(child);
                HookChildEvents(child);
            }
        }

        #endregion

        #region Rules

        /// <summary>Adds the type's business rules; runs once per type.</summary>
        protected virtual void AddBusinessRules()
        {
        }

        void IRulesHost.AddBusinessRules()
        {
            AddBusinessRules();
        }

        void IRulesHost.RuleCheckComplete(string propertyName)
        {
            OnPropertyChanged(propertyName);
        }

        object IRulesHost.ReadProperty(IPropertyInfo property)
        {
            return ReadProperty(property);
        }

        void IRulesHost.LoadProperty(IPropertyInfo property, object value)
        {
            LoadProperty(property, value);
        }

        #endregion

        #region Undo

        /// <summary>The number of snapshots taken by BeginEdit and not yet applied or cancelled.</summary>
        protected int EditLevel
        {
            get { return _undoStates == null ? 0 : _undoStates.Count; }
        }

        int IUndoableObject.EditLevel
        {
            get { return EditLevel; }
        }

        /// <summary>Takes a snapshot of the object's state.</summary>
        public void BeginEdit()
        {
            ((IUndoableObject)this).CopyState(EditLevel + 1);
        }

        /// <summary>Restores the state taken by the last BeginEdit.</summary>
        public void CancelEdit()
        {
            ((IUndoableObject)this).UndoChanges(EditLevel - 1);
        }

        /// <summary>Keeps the changes made since the last BeginEdit.</summary>
        public void ApplyEdit()
        {
            ((IUndoableObject)this).AcceptChanges(EditLevel - 1);
        }

        /// <summary>
        /// parentEditLevel is only passed on to FieldManager here; CSLA checks it against the edit
        /// level in CopyState, UndoChanges and AcceptChanges and throws UndoException on a
        /// mismatch, while this stub pushes or pops a snapshot whatever level is given.
        /// </summary>
        void IUndoableObject.CopyState(int parentEditLevel)
        {
            if (_undoStates == null)
                _undoStates = new Stack<bool[]>();
            _undoStates.Push(new[] { _isNew, _isDeleted, _isDirty, _isChild });
            FieldManager.CopyState(parentEditLevel);
        }

        void IUndoableObject.UndoChanges(int parentEditLevel)
        {
            if (EditLevel == 0)
                return;
            var state = _undoStates.Pop();
            _isNew = state[0];
            _isDeleted = state[1];
            _isDirty = state[2];
            _isChild = state[3];
            FieldManager.UndoChanges(parentEditLevel);
            foreach (var child in FieldManager.GetChildren())
                SetChildParent(child);
            BusinessRules.CheckRules();
            OnUnknownPropertyChanged();
        }

        void IUndoableObject.AcceptChanges(int parentEditLevel)
        {
            if (EditLevel == 0)
                return;
            _undoStates.Pop();
            FieldManager.AcceptChanges(parentEditLevel);
        }

        void IEditableObject.BeginEdit()
        {
            // Takes a new snapshot on every call; CSLA tracks a binding edit, so repeated
            // IEditableObject.BeginEdit calls from data binding take one snapshot until EndEdit or
            // CancelEdit, and those two do nothing when no binding edit is open.
            if (!DisableIEditableObject)
                BeginEdit();
        }

        void IEditableObject.CancelEdit()
        {
            if (!DisableIEditableObject)
                CancelEdit();
        }

        void IEditableObject.EndEdit()
        {
            if (!DisableIEditableObject)
                ApplyEdit();
        }

        #endregion

        #region Save and clone

        object ISavable.Save()
        {
            return SaveObject();
        }

        internal virtual object SaveObject()
        {
            throw new NotSupportedException();
        }

        protected virtual void OnSaved(object newObject, Exception e, object userState)
        {
            var handler = Saved;
            if (handler != null)
                handler(this, new SavedEventArgs(newObject, e, userState));
        }

        object ICloneable.Clone()
        {
            return GetClone();
        }

        /// <summary>A deep copy of the object graph.</summary>
        protected virtual object GetClone()
        {
            return ObjectCloner.Clone(this);
        }

        #endregion

        #region Data portal

        protected virtual void DataPortal_Create()
        {
            BusinessRules.CheckRules();
        }

        protected virtual void DataPortal_Insert()
        {
            throw new NotSupportedException(Properties.Resources.InsertNotSupportedException);
        }

        protected virtual void DataPortal_Update()
        {
            throw new NotSupportedException(Properties.Resources.UpdateNotSupportedException);
        }

        protected virtual void DataPortal_DeleteSelf()
        {
            throw new NotSupportedException(Properties.Resources.DeleteNotSupportedException);
        }

        protected virtual void Child_Create()
        {
            BusinessRules.CheckRules();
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
            MarkNew();
        }

        void IDataPortalTarget.MarkOld()
        {
            MarkOld();
        }

        #endregion
    }

    /// <summary>Raised by objects and lists when one of their children changed.</summary>
    internal interface INotifyChildChanged
    {
        /// <summary>
        /// Declared internal in this stub; in CSLA, INotifyChildChanged is public, so code outside
        /// this assembly can subscribe to ChildChanged through the interface there but not here.
        /// </summary>
        event EventHandler<ChildChangedEventArgs> ChildChanged;
    }

    /// <summary>What the data portal calls on the objects it creates, fetches and saves.</summary>
    internal interface IDataPortalTarget
    {
        void OnInvoke(DataPortalEventArgs e, bool child);
        void OnInvokeComplete(DataPortalEventArgs e, bool child);
        void OnException(DataPortalEventArgs e, Exception ex, bool child);
        void MarkAsChild();
        void MarkNew();
        void MarkOld();
    }
}
