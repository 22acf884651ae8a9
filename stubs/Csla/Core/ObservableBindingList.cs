// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the observable list under
// the suite's collections (RaiseListChangedEvents, AddRange, AddNew / AddNewCore, OnCollectionChanged).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using Csla.Serialization.Mobile;

namespace Csla.Core
{
    /// <summary>
    /// An ObservableCollection whose change events can be switched off while it is loaded.
    /// </summary>
    [Serializable]
    public class ObservableBindingList<T> : ObservableCollection<T>, IMobileObject
    {
        private bool _raiseListChangedEvents = true;

        /// <summary>When false, no CollectionChanged or PropertyChanged event is raised.</summary>
        public bool RaiseListChangedEvents
        {
            get { return _raiseListChangedEvents; }
            set { _raiseListChangedEvents = value; }
        }

        /// <summary>Adds every item of the sequence.</summary>
        public void AddRange(IEnumerable<T> range)
        {
            foreach (var item in range)
                Add(item);
        }

        /// <summary>Creates, adds and returns a new item.</summary>
        public T AddNew()
        {
            return AddNewCore();
        }

        /// <summary>Creates a new item and adds it to the list.</summary>
        protected virtual T AddNewCore()
        {
            var item = (T)Activator.CreateInstance(typeof(T), true);
            Add(item);
            return item;
        }

        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            if (_raiseListChangedEvents)
                base.OnCollectionChanged(e);
        }

        /// <summary>Adds the list's own state to the serialization info.</summary>
        protected virtual void OnGetState(SerializationInfo info)
        {
        }

        /// <summary>Reads the list's own state back from the serialization info.</summary>
        protected virtual void OnSetState(SerializationInfo info)
        {
        }

        void IMobileObject.GetState(SerializationInfo info)
        {
            OnGetState(info);
        }

        void IMobileObject.SetState(SerializationInfo info)
        {
            OnSetState(info);
        }

        void IMobileObject.GetChildren(SerializationInfo info, MobileFormatter formatter)
        {
            info.AddChild("Items", new List<T>(this));
        }

        void IMobileObject.SetChildren(SerializationInfo info, MobileFormatter formatter)
        {
            object items;
            if (info.Children.TryGetValue("Items", out items))
            {
                var raise = _raiseListChangedEvents;
                _raiseListChangedEvents = false;
                Items.Clear();
                foreach (var item in (IEnumerable<T>)items)
                    Items.Add(item);
                _raiseListChangedEvents = raise;
            }
        }

        protected override void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            if (_raiseListChangedEvents)
                base.OnPropertyChanged(e);
        }
    }
}
