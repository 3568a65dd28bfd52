// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// Property registration and the per-object field storage (Csla.Core.FieldManager).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Csla.Core.FieldManager
{
    public interface IFieldData
    {
        string Name { get; }
        object Value { get; set; }
        bool IsDirty { get; }
        void MarkClean();
    }

    [Serializable]
    public class FieldData : IFieldData
    {
        private object _value;

        public FieldData(string name) { Name = name; }

        public string Name { get; }

        public object Value
        {
            get { return _value; }
            set { _value = value; IsSelfDirty = true; }
        }

        internal bool IsSelfDirty { get; set; }

        /// <summary>Dirty when set since the last MarkClean, or when the child it holds is dirty.</summary>
        public bool IsDirty
        {
            get
            {
                var child = _value as ITrackStatus;
                return IsSelfDirty || (child != null && child.IsDirty);
            }
        }

        public void MarkClean() { IsSelfDirty = false; }

        internal void Load(object value) { _value = value; }
    }

    /// <summary>Registered properties per type (the type and its base types).</summary>
    public static class PropertyInfoManager
    {
        private static readonly Dictionary<Type, List<IPropertyInfo>> _registry = new Dictionary<Type, List<IPropertyInfo>>();
        private static readonly HashSet<Type> _initialised = new HashSet<Type>();
        private static readonly ConcurrentDictionary<IPropertyInfo, string> _fieldKeys = new ConcurrentDictionary<IPropertyInfo, string>();

        /// <summary>The key of the property's field: its name, unless the name was registered before on its type.</summary>
        internal static string FieldKey(IPropertyInfo info)
        {
            return _fieldKeys.TryGetValue(info, out var key) ? key : info.Name;
        }

        public static P RegisterProperty<P>(Type objectType, P info) where P : IPropertyInfo
        {
            lock (_registry)
            {
                List<IPropertyInfo> list;
                if (!_registry.TryGetValue(objectType, out list)) _registry[objectType] = list = new List<IPropertyInfo>();
                // A name registered again on the same type (the platform does so) gets a field of its own.
                var count = list.Count(p => p.Name == info.Name);
                if (count > 0) _fieldKeys[info] = info.Name + "`" + count;
                list.Add(info);
            }
            return info;
        }

        /// <summary>Runs the shared initialisers of a type and its bases, so every property is registered.</summary>
        internal static void EnsureRegistered(Type type)
        {
            lock (_initialised)
            {
                if (_initialised.Contains(type)) return;
                _initialised.Add(type);
            }
            for (var t = type; t != null && t != typeof(object); t = t.BaseType)
                RuntimeHelpers.RunClassConstructor(t.TypeHandle);
        }

        public static List<IPropertyInfo> GetRegisteredProperties(Type objectType)
        {
            EnsureRegistered(objectType);
            var result = new List<IPropertyInfo>();
            var chain = new List<Type>();
            for (var t = objectType; t != null; t = t.BaseType) chain.Insert(0, t);
            lock (_registry)
            {
                foreach (var t in chain)
                {
                    List<IPropertyInfo> list;
                    if (_registry.TryGetValue(t, out list))
                        foreach (var p in list)
                            if (!result.Any(r => r.Name == p.Name)) result.Add(p);
                }
            }
            return result;
        }
    }

    /// <summary>Holds an object's field values by property name, with per-field dirty state.</summary>
    [Serializable]
    public class FieldDataManager
    {
        private readonly Type _ownerType;
        private Dictionary<string, FieldData> _fields = new Dictionary<string, FieldData>();
        private readonly Stack<Dictionary<string, Tuple<object, bool>>> _undo = new Stack<Dictionary<string, Tuple<object, bool>>>();

        internal FieldDataManager(Type ownerType) { _ownerType = ownerType; }

        public bool FieldExists(IPropertyInfo propertyInfo) { return _fields.ContainsKey(PropertyInfoManager.FieldKey(propertyInfo)); }

        public bool IsFieldDirty(IPropertyInfo propertyInfo)
        {
            FieldData field;
            return _fields.TryGetValue(PropertyInfoManager.FieldKey(propertyInfo), out field) && field.IsDirty;
        }

        public List<IPropertyInfo> GetRegisteredProperties() { return PropertyInfoManager.GetRegisteredProperties(_ownerType); }

        public IFieldData GetFieldData(IPropertyInfo propertyInfo)
        {
            FieldData field;
            return _fields.TryGetValue(PropertyInfoManager.FieldKey(propertyInfo), out field) ? field : null;
        }

        /// <summary>True when the object has registered properties or stored fields.</summary>
        public bool HasFields { get { return _fields.Count > 0 || GetRegisteredProperties().Count > 0; } }

        /// <summary>The editable children (objects and collections) held in fields.</summary>
        public List<object> GetChildren()
        {
            return _fields.Values.Select(f => f.Value).Where(v => v is IEditableBusinessObject || v is IEditableCollection).ToList();
        }

        /// <summary>Saves every child through the child data portal, passing the parameters on.</summary>
        public void UpdateChildren(params object[] parameters)
        {
            foreach (var child in GetChildren()) DataPortal.UpdateChild(child, parameters);
        }

        internal object GetValue(IPropertyInfo propertyInfo, out bool found)
        {
            FieldData field;
            found = _fields.TryGetValue(PropertyInfoManager.FieldKey(propertyInfo), out field);
            return found ? field.Value : null;
        }

        internal void SetValue(IPropertyInfo propertyInfo, object value, bool markDirty)
        {
            FieldData field;
            var key = PropertyInfoManager.FieldKey(propertyInfo);
            if (!_fields.TryGetValue(key, out field)) _fields[key] = field = new FieldData(key);
            if (markDirty) field.Value = value; else field.Load(value);
        }

        internal bool IsDirty() { return _fields.Values.Any(f => f.IsDirty); }

        internal bool ChildrenValid() { return GetChildren().OfType<ITrackStatus>().All(c => c.IsValid); }

        internal bool ChildrenDirty() { return GetChildren().OfType<ITrackStatus>().Any(c => c.IsDirty); }

        internal void MarkClean()
        {
            foreach (var f in _fields.Values) f.MarkClean();
        }

        internal void CopyState()
        {
            _undo.Push(_fields.ToDictionary(f => f.Key, f => Tuple.Create(f.Value.Value, f.Value.IsSelfDirty)));
            foreach (var child in GetChildren().OfType<IUndoable>()) child.CopyState();
        }

        internal void UndoChanges()
        {
            if (_undo.Count == 0) return;
            var state = _undo.Pop();
            _fields = new Dictionary<string, FieldData>();
            foreach (var item in state)
            {
                var field = new FieldData(item.Key);
                field.Load(item.Value.Item1);
                field.IsSelfDirty = item.Value.Item2;
                _fields[item.Key] = field;
            }
            foreach (var child in GetChildren().OfType<IUndoable>()) child.UndoChanges();
        }

        internal void AcceptChanges()
        {
            if (_undo.Count == 0) return;
            foreach (var child in GetChildren().OfType<IUndoable>()) child.AcceptChanges();
            _undo.Pop();
        }
    }
}
