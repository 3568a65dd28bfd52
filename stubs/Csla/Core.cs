// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// Csla.Core interfaces, PropertyInfo(Of T), ChildChangedEventArgs, MobileList and ObjectCloner.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace Csla.Core
{
    /// <summary>Describes a registered property: its name, friendly name, type and default value.</summary>
    public interface IPropertyInfo
    {
        string Name { get; }
        string FriendlyName { get; }
        Type Type { get; }
        object DefaultValue { get; }
    }

    /// <summary>Edit state that every editable object and collection reports.</summary>
    public interface ITrackStatus
    {
        bool IsValid { get; }
        bool IsSelfValid { get; }
        bool IsDirty { get; }
        bool IsSelfDirty { get; }
        bool IsDeleted { get; }
        bool IsNew { get; }
        bool IsSavable { get; }
    }

    /// <summary>An object that holds editable children.</summary>
    public interface IParent
    {
        void RemoveChild(IEditableBusinessObject child);
        void ApplyEditChild(IEditableBusinessObject child);
    }

    public interface ISavable
    {
        object Save();
    }

    public interface IReadOnlyObject
    {
        bool CanReadProperty(string propertyName);
    }

    /// <summary>An editable object that can live in a parent or an editable collection.</summary>
    public interface IEditableBusinessObject : ITrackStatus, INotifyPropertyChanged
    {
        bool IsChild { get; }
        void Delete();
        void DeleteChild();
        void SetParent(IParent parent);
        event EventHandler<ChildChangedEventArgs> ChildChanged;
    }

    /// <summary>An editable collection of business objects.</summary>
    public interface IEditableCollection : ITrackStatus, IBindingList
    {
        bool IsChild { get; }
        void SetParent(IParent parent);
        void RemoveChild(IEditableBusinessObject child);
        event EventHandler<ChildChangedEventArgs> ChildChanged;
    }

    /// <summary>A binding list with the extensions every list base offers.</summary>
    public interface IExtendedBindingList : IBindingList
    {
    }

    /// <summary>n-level undo for an object or collection and the children it holds.</summary>
    internal interface IUndoable
    {
        void CopyState();
        void UndoChanges();
        void AcceptChanges();
    }

    /// <summary>Says which child changed and how (property or list change).</summary>
    public class ChildChangedEventArgs : EventArgs
    {
        public ChildChangedEventArgs(object childObject, PropertyChangedEventArgs propertyArgs, ListChangedEventArgs listArgs)
        {
            ChildObject = childObject;
            PropertyChangedArgs = propertyArgs;
            ListChangedArgs = listArgs;
        }

        public ChildChangedEventArgs(object childObject, PropertyChangedEventArgs propertyArgs) : this(childObject, propertyArgs, null) { }

        public object ChildObject { get; }
        public PropertyChangedEventArgs PropertyChangedArgs { get; }
        public ListChangedEventArgs ListChangedArgs { get; }
    }

    /// <summary>A serializable list (holds the deleted children of an editable list).</summary>
    [Serializable]
    public class MobileList<T> : List<T>
    {
        public MobileList() { }
        public MobileList(IEnumerable<T> items) : base(items) { }
    }

    /// <summary>Deep copies an object graph through binary serialization.</summary>
    public static class ObjectCloner
    {
        public static object Clone(object obj)
        {
            if (obj == null) return null;
            using (var buffer = new MemoryStream())
            {
                var formatter = new BinaryFormatter();
                formatter.Serialize(buffer, obj);
                buffer.Position = 0;
                return formatter.Deserialize(buffer);
            }
        }
    }
}

namespace Csla
{
    /// <summary>How a registered property relates to its value (informational here).</summary>
    [Flags]
    public enum RelationshipTypes { None = 0, Child = 1, LazyLoad = 2, PrivateField = 4 }

    /// <summary>A registered property of type T.</summary>
    [Serializable]
    public class PropertyInfo<T> : Core.IPropertyInfo
    {
        private readonly T _defaultValue;
        private readonly string _friendlyName;

        public PropertyInfo(string name) : this(name, null) { }

        public PropertyInfo(string name, string friendlyName)
        {
            Name = name;
            _friendlyName = friendlyName;
            // Strings start empty rather than Nothing.
            if (typeof(T) == typeof(string)) _defaultValue = (T)(object)string.Empty;
        }

        public PropertyInfo(string name, string friendlyName, T defaultValue)
        {
            Name = name;
            _friendlyName = friendlyName;
            _defaultValue = defaultValue;
        }

        public PropertyInfo(string name, RelationshipTypes relationship) : this(name, null) { RelationshipType = relationship; }

        public PropertyInfo(string name, string friendlyName, RelationshipTypes relationship) : this(name, friendlyName) { RelationshipType = relationship; }

        public PropertyInfo(string name, string friendlyName, T defaultValue, RelationshipTypes relationship) : this(name, friendlyName, defaultValue) { RelationshipType = relationship; }

        public RelationshipTypes RelationshipType { get; }

        public string Name { get; }

        /// <summary>The friendly name given at registration, else the property name.</summary>
        public string FriendlyName { get { return string.IsNullOrEmpty(_friendlyName) ? Name : _friendlyName; } }

        public Type Type { get { return typeof(T); } }

        public T DefaultValue { get { return _defaultValue; } }

        object Core.IPropertyInfo.DefaultValue { get { return _defaultValue; } }

        public override string ToString() { return Name; }
    }
}
