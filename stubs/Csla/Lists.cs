// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// The list bases: BusinessListBase, ReadOnlyListBase, NameValueListBase and their binding lists.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.Serialization;
using Csla.Core;
using Csla.Validation;

namespace Csla.Core
{
    /// <summary>A binding list that can take a range of items at once.</summary>
    [Serializable]
    public class ExtendedBindingList<T> : BindingList<T>, IExtendedBindingList
    {
        public void AddRange(IEnumerable<T> range)
        {
            foreach (var item in range.ToList()) Add(item);
        }
    }

    /// <summary>A binding list that refuses changes while IsReadOnly is set (it starts set).</summary>
    [Serializable]
    public abstract class ReadOnlyBindingList<C> : ExtendedBindingList<C>
    {
        private bool _isReadOnly = true;

        protected ReadOnlyBindingList()
        {
            AllowEdit = false;
            AllowNew = false;
        }

        public bool IsReadOnly
        {
            get { return _isReadOnly; }
            protected set { _isReadOnly = value; }
        }

        private void CheckWritable()
        {
            if (_isReadOnly) throw new NotSupportedException("The list is read-only");
        }

        protected override void ClearItems()
        {
            CheckWritable();
            base.ClearItems();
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
    }
}

namespace Csla
{
    /// <summary>A read-only list of read-only children.</summary>
    [Serializable]
    public abstract class ReadOnlyListBase<T, C> : ReadOnlyBindingList<C>, ICloneable where T : ReadOnlyListBase<T, C>
    {
        public T Clone() { return (T)ObjectCloner.Clone(this); }

        object ICloneable.Clone() { return Clone(); }

    }

    /// <summary>A read-only list of key/value pairs.</summary>
    [Serializable]
    public abstract class NameValueListBase<K, V> : ReadOnlyBindingList<NameValueListBase<K, V>.NameValuePair>, ICloneable
    {
        [Serializable]
        public class NameValuePair
        {
            public NameValuePair(K key, V value)
            {
                Key = key;
                Value = value;
            }

            public K Key { get; }
            public V Value { get; }

            public override string ToString() { return Convert.ToString(Value); }

            public override bool Equals(object obj)
            {
                var other = obj as NameValuePair;
                return other != null && Equals(Key, other.Key) && Equals(Value, other.Value);
            }

            public override int GetHashCode() { return Key == null ? 0 : Key.GetHashCode(); }
        }

        /// <summary>The value for a key, or the type's default when the key is not in the list.</summary>
        public V Value(K key)
        {
            var item = GetItemByKey(key);
            return item == null ? default(V) : item.Value;
        }

        public bool ContainsKey(K key) { return GetItemByKey(key) != null; }

        public NameValuePair GetItemByKey(K key) { return this.FirstOrDefault(i => Equals(i.Key, key)); }

        public object Clone() { return ObjectCloner.Clone(this); }

    }

    /// <summary>An editable list of editable children; removed children wait in DeletedList until saved.</summary>
    [Serializable]
    public abstract class BusinessListBase<T, C> : ExtendedBindingList<C>, IEditableCollection, IParent, ISavable, IUndoable, IDataPortalTarget, ICloneable
        where T : BusinessListBase<T, C> where C : IEditableBusinessObject
    {
        private MobileList<C> _deletedList;
        private bool _isChild;
        private readonly Stack<Tuple<List<C>, List<C>>> _undoStates = new Stack<Tuple<List<C>, List<C>>>();
        [NonSerialized] private IParent _parent;

        protected BusinessListBase()
        {
            AllowNew = true;
        }

        protected MobileList<C> DeletedList { get { return _deletedList ?? (_deletedList = new MobileList<C>()); } }

        public bool ContainsDeleted(C item) { return DeletedList.Contains(item); }

        #region State

        public bool IsChild { get { return _isChild; } }
        public bool IsNew { get { return false; } }
        public bool IsDeleted { get { return false; } }
        public virtual bool IsSelfDirty { get { return IsDirty; } }
        public virtual bool IsDirty { get { return DeletedList.Count > 0 || this.Any(c => c.IsDirty); } }
        public virtual bool IsSelfValid { get { return IsValid; } }
        public virtual bool IsValid { get { return this.All(c => c.IsValid); } }
        public virtual bool IsSavable { get { return IsDirty && IsValid; } }

        [Browsable(false)]
        public IParent Parent { get { return _parent; } }

        protected void MarkAsChild() { _isChild = true; }

        void IEditableCollection.SetParent(IParent parent) { _parent = parent; }

        void IDataPortalTarget.MarkAsChild() { MarkAsChild(); }
        void IDataPortalTarget.MarkNew() { }
        void IDataPortalTarget.MarkOld() { }

        #endregion

        #region Items

        protected override void InsertItem(int index, C item)
        {
            item.SetParent(this);
            Hook(item);
            base.InsertItem(index, item);
        }

        /// <summary>Removing a child marks it deleted and keeps it in DeletedList for the next save.</summary>
        protected override void RemoveItem(int index)
        {
            var child = this[index];
            Unhook(child);
            base.RemoveItem(index);
            child.DeleteChild();
            if (!DeletedList.Contains(child)) DeletedList.Add(child);
        }

        protected override void SetItem(int index, C item)
        {
            var child = this[index];
            if (!ReferenceEquals(child, item))
            {
                Unhook(child);
                child.DeleteChild();
                if (!DeletedList.Contains(child)) DeletedList.Add(child);
                item.SetParent(this);
                Hook(item);
            }
            base.SetItem(index, item);
        }

        protected override void ClearItems()
        {
            while (Count > 0) RemoveItem(0);
            base.ClearItems();
        }

        void IEditableCollection.RemoveChild(IEditableBusinessObject child) { Remove((C)child); }

        void IParent.RemoveChild(IEditableBusinessObject child) { Remove((C)child); }

        void IParent.ApplyEditChild(IEditableBusinessObject child) { }

        #endregion

        #region Child events

        [field: NonSerialized]
        public event EventHandler<ChildChangedEventArgs> ChildChanged;

        protected virtual void OnChildChanged(ChildChangedEventArgs e) { ChildChanged?.Invoke(this, e); }

        private void Hook(C item)
        {
            item.PropertyChanged += Child_PropertyChanged;
            item.ChildChanged += Child_ChildChanged;
        }

        private void Unhook(C item)
        {
            item.PropertyChanged -= Child_PropertyChanged;
            item.ChildChanged -= Child_ChildChanged;
        }

        private void Child_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (RaiseListChangedEvents) OnChildChanged(new ChildChangedEventArgs(sender, e, null));
        }

        private void Child_ChildChanged(object sender, ChildChangedEventArgs e)
        {
            if (RaiseListChangedEvents) OnChildChanged(e);
        }

        [OnDeserialized]
        private void RelinkChildren(StreamingContext context)
        {
            foreach (var item in this)
            {
                item.SetParent(this);
                Hook(item);
            }
        }

        #endregion

        #region n-level undo

        void IUndoable.CopyState()
        {
            _undoStates.Push(Tuple.Create(this.ToList(), DeletedList.ToList()));
            foreach (var child in this.Concat(DeletedList).OfType<IUndoable>()) child.CopyState();
        }

        void IUndoable.UndoChanges()
        {
            if (_undoStates.Count == 0) return;
            var state = _undoStates.Pop();
            var raise = RaiseListChangedEvents;
            RaiseListChangedEvents = false;
            try
            {
                foreach (var item in this) Unhook(item);
                Items.Clear();
                DeletedList.Clear();
                foreach (var item in state.Item1)
                {
                    ((IUndoable)item).UndoChanges();
                    item.SetParent(this);
                    Hook(item);
                    Items.Add(item);
                }
                foreach (var item in state.Item2)
                {
                    ((IUndoable)item).UndoChanges();
                    DeletedList.Add(item);
                }
            }
            finally
            {
                RaiseListChangedEvents = raise;
            }
            ResetBindings();
        }

        void IUndoable.AcceptChanges()
        {
            if (_undoStates.Count == 0) return;
            _undoStates.Pop();
            foreach (var child in this.Concat(DeletedList).OfType<IUndoable>()) child.AcceptChanges();
        }

        public void BeginEdit() { ((IUndoable)this).CopyState(); }

        public void CancelEdit() { ((IUndoable)this).UndoChanges(); }

        public void ApplyEdit() { ((IUndoable)this).AcceptChanges(); }

        #endregion

        #region Data access

        /// <summary>Saves a root list through the data portal (its DataPortal_Update).</summary>
        public virtual T Save()
        {
            if (IsChild) throw new NotSupportedException("Can not directly save a child list");
            if (_undoStates.Count > 0) throw new ValidationException("Object is still being edited and can not be saved");
            if (!IsValid) throw new ValidationException("Object is not valid and can not be saved");
            return IsDirty ? DataPortal.Update((T)this) : (T)this;
        }

        object ISavable.Save() { return Save(); }

        public T Clone() { return (T)ObjectCloner.Clone(this); }

        object ICloneable.Clone() { return Clone(); }

        protected virtual void DataPortal_Create() { }
        protected virtual void DataPortal_Update() { throw new NotSupportedException("Update is not supported by this list"); }
        protected virtual void Child_Create() { }

        /// <summary>Saves the deleted children, then every dirty child, through the child data portal.</summary>
        protected virtual void Child_Update(params object[] parameters)
        {
            var raise = RaiseListChangedEvents;
            RaiseListChangedEvents = false;
            try
            {
                foreach (var child in DeletedList.ToList()) DataPortal.UpdateChild(child, parameters);
                DeletedList.Clear();
                foreach (var child in this.ToList())
                    if (child.IsDirty) DataPortal.UpdateChild(child, parameters);
            }
            finally
            {
                RaiseListChangedEvents = raise;
            }
        }

        #endregion
    }
}
