// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the interfaces and event
// argument types the suite names (IPropertyInfo, IMemberInfo, IParent, IEditableBusinessObject,
// IEditableCollection, IUndoableObject, ISavable, StateMode, ErrorEventArgs, ChildChangedEventArgs,
// ISmartField).
using System;
using System.Collections.Specialized;
using System.ComponentModel;

namespace Csla
{
    /// <summary>
    /// A value type with a text form and an empty state (SmartDate, the suite's IdentityField).
    /// </summary>
    public interface ISmartField
    {
        string Text { get; set; }
        bool IsEmpty { get; }
    }
}

namespace Csla.Core
{
    /// <summary>A named member of a business object.</summary>
    public interface IMemberInfo
    {
        string Name { get; }
    }

    /// <summary>A registered (managed) property of a business object.</summary>
    public interface IPropertyInfo : IMemberInfo
    {
        Type Type { get; }
        string FriendlyName { get; }
        object DefaultValue { get; }
    }

    /// <summary>A business object or list whose status the data portal and parents read.</summary>
    public interface ITrackStatus
    {
        bool IsValid { get; }
        bool IsSelfValid { get; }
        bool IsDirty { get; }
        bool IsSelfDirty { get; }
        bool IsDeleted { get; }
        bool IsNew { get; }
        bool IsSavable { get; }
        bool IsChild { get; }
        bool IsBusy { get; }
    }

    /// <summary>An object that holds child objects.</summary>
    public interface IParent
    {
        IParent Parent { get; }
        void RemoveChild(IEditableBusinessObject child);
    }

    /// <summary>An object that keeps snapshots of its state (n-level undo).</summary>
    public interface IUndoableObject
    {
        int EditLevel { get; }
        void CopyState(int parentEditLevel);
        void UndoChanges(int parentEditLevel);
        void AcceptChanges(int parentEditLevel);
    }

    /// <summary>An editable business object that can live in a parent.</summary>
    public interface IEditableBusinessObject : ITrackStatus, IUndoableObject, IParent
    {
        void DeleteChild();
        void SetParent(IParent parent);
    }

    /// <summary>An editable collection of child business objects.</summary>
    public interface IEditableCollection : ITrackStatus, IUndoableObject, IParent
    {
        void SetParent(IParent parent);
    }

    /// <summary>An object that can be saved through the data portal.</summary>
    public interface ISavable
    {
        object Save();
        event EventHandler<SavedEventArgs> Saved;
    }

    /// <summary>Why an object's state is being read or written.</summary>
    public enum StateMode
    {
        Serialization,
        Undo
    }

    /// <summary>Arguments of the Saved event.</summary>
    public class SavedEventArgs : EventArgs
    {
        public SavedEventArgs(object newObject, Exception error, object userState)
        {
            NewObject = newObject;
            Error = error;
            UserState = userState;
        }

        public object NewObject { get; private set; }
        public Exception Error { get; private set; }
        public object UserState { get; private set; }
    }

    /// <summary>An exception raised by an asynchronous operation of a business object.</summary>
    public class ErrorEventArgs : EventArgs
    {
        public ErrorEventArgs(object originalSender, Exception error)
        {
            OriginalSender = originalSender;
            Error = error;
        }

        public object OriginalSender { get; private set; }
        public Exception Error { get; private set; }
    }

    /// <summary>Tells a parent that one of its child objects or child lists changed.</summary>
    public class ChildChangedEventArgs : EventArgs
    {
        public ChildChangedEventArgs(object childObject, PropertyChangedEventArgs propertyArgs, NotifyCollectionChangedEventArgs collectionArgs)
        {
            ChildObject = childObject;
            PropertyChangedArgs = propertyArgs;
            CollectionChangedArgs = collectionArgs;
        }

        public object ChildObject { get; private set; }
        public PropertyChangedEventArgs PropertyChangedArgs { get; private set; }
        public NotifyCollectionChangedEventArgs CollectionChangedArgs { get; private set; }
    }
}
