// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// Csla.Core.BusinessBase and Csla.BusinessBase(Of T): managed properties, edit state, rules, undo.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using ValidationException = Csla.Validation.ValidationException;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.Serialization;
using Csla.Core.FieldManager;
using Csla.Security;
using Csla.Validation;

namespace Csla.Core
{
    /// <summary>What the data portal needs from the objects it creates, fetches and saves.</summary>
    internal interface IDataPortalTarget
    {
        void MarkAsChild();
        void MarkNew();
        void MarkOld();
    }

    /// <summary>Registered-property storage shared by editable and read-only objects.</summary>
    [Serializable]
    public abstract class ManagedObjectBase
    {
        private FieldDataManager _fieldManager;

        protected FieldDataManager FieldManager
        {
            get { return _fieldManager ?? (_fieldManager = new FieldDataManager(GetType())); }
        }

        internal static string PropertyName(LambdaExpression expression)
        {
            Expression body = expression.Body;
            while (body is UnaryExpression) body = ((UnaryExpression)body).Operand;
            var member = body as MemberExpression;
            if (member != null) return member.Member.Name;
            var call = body as MethodCallExpression;
            if (call != null) return call.Method.Name.StartsWith("get_") ? call.Method.Name.Substring(4) : call.Method.Name;
            throw new ArgumentException("The expression does not name a property", "expression");
        }

        /// <summary>Converts a stored or given value to the property's type.</summary>
        internal static object Coerce(IPropertyInfo propertyInfo, object value)
        {
            if (value != null && propertyInfo.Type.IsInstanceOfType(value)) return value;
            return Utilities.CoerceValue(propertyInfo.Type, value == null ? null : value.GetType(), null, value);
        }

        /// <summary>Called whenever a field takes a new value, so children can be linked.</summary>
        internal virtual void OnFieldStored(object oldValue, object newValue) { }

        protected P ReadProperty<P>(PropertyInfo<P> propertyInfo)
        {
            bool found;
            var value = FieldManager.GetValue(propertyInfo, out found);
            if (!found) return propertyInfo.DefaultValue;
            return value == null ? default(P) : (P)Coerce(propertyInfo, value);
        }

        protected object ReadProperty(IPropertyInfo propertyInfo)
        {
            bool found;
            var value = FieldManager.GetValue(propertyInfo, out found);
            return found ? value : propertyInfo.DefaultValue;
        }

        public virtual bool CanReadProperty(string propertyName) { return true; }

        protected P GetProperty<P>(PropertyInfo<P> propertyInfo) { return GetProperty(propertyInfo, NoAccessBehavior.ThrowException); }

        protected P GetProperty<P>(PropertyInfo<P> propertyInfo, NoAccessBehavior noAccess)
        {
            if (!CanReadProperty(propertyInfo.Name))
            {
                if (noAccess == NoAccessBehavior.ThrowException) throw new System.Security.SecurityException("Property get not allowed");
                return propertyInfo.DefaultValue;
            }
            return ReadProperty(propertyInfo);
        }

        protected object GetProperty(IPropertyInfo propertyInfo) { return ReadProperty(propertyInfo); }

        /// <summary>Stores a value without marking the object dirty or running rules.</summary>
        protected void LoadProperty<P>(PropertyInfo<P> propertyInfo, P newValue) { LoadProperty((IPropertyInfo)propertyInfo, newValue); }

        protected void LoadProperty(IPropertyInfo propertyInfo, object newValue)
        {
            bool found;
            var old = FieldManager.GetValue(propertyInfo, out found);
            var value = Coerce(propertyInfo, newValue);
            FieldManager.SetValue(propertyInfo, value, false);
            if (!ReferenceEquals(old, value)) OnFieldStored(old, value);
        }

        protected void LoadPropertyConvert<P, F>(PropertyInfo<P> propertyInfo, F newValue)
        {
            LoadProperty(propertyInfo, (P)Utilities.CoerceValue(typeof(P), typeof(F), null, newValue));
        }

        internal void StoreChanged(IPropertyInfo propertyInfo, object value)
        {
            bool found;
            var old = FieldManager.GetValue(propertyInfo, out found);
            FieldManager.SetValue(propertyInfo, value, true);
            if (!ReferenceEquals(old, value)) OnFieldStored(old, value);
        }

        protected virtual object GetIdValue() { return null; }
    }

    /// <summary>An editable business object: state, rules, children and n-level undo.</summary>
    [Serializable]
    public abstract class BusinessBase : ManagedObjectBase, IEditableBusinessObject, IParent, IDataPortalTarget, IUndoable,
        INotifyPropertyChanging, IEditableObject, ICloneable, ISavable
    {
        private bool _isNew = true;
        private bool _isDirty = true;
        private bool _isDeleted;
        private bool _isChild;
        private bool _disableIEditableObject;
        private bool _bindingEdit;
        private readonly BrokenRulesCollection _brokenRules = new BrokenRulesCollection();
        private readonly Stack<object[]> _undoStates = new Stack<object[]>();
        [NonSerialized] private ValidationRules _validationRules;
        [NonSerialized] private IParent _parent;

        protected BusinessBase() { }

        #region Properties and rules

        /// <summary>The object's rules; built on first use by AddBusinessRules.</summary>
        protected ValidationRules ValidationRules
        {
            get
            {
                if (_validationRules == null)
                {
                    _validationRules = CreateValidationRules(_brokenRules);
                    AddBusinessRules();
                }
                return _validationRules;
            }
        }

        internal virtual ValidationRules CreateValidationRules(BrokenRulesCollection brokenRules) { return new ValidationRules(this, brokenRules); }

        private static readonly Dictionary<Type, List<Tuple<System.Reflection.PropertyInfo, ValidationAttribute>>> _annotations =
            new Dictionary<Type, List<Tuple<System.Reflection.PropertyInfo, ValidationAttribute>>>();

        /// <summary>The base rules: one rule for each validation attribute (Required, StringLength, Range …) on the
        /// object's properties, broken with the attribute's message.</summary>
        protected virtual void AddBusinessRules()
        {
            List<Tuple<System.Reflection.PropertyInfo, ValidationAttribute>> list;
            lock (_annotations)
            {
                if (!_annotations.TryGetValue(GetType(), out list))
                    _annotations[GetType()] = list = GetType().GetProperties()
                        .SelectMany(p => p.GetCustomAttributes(typeof(ValidationAttribute), true).Cast<ValidationAttribute>().Select(a => Tuple.Create(p, a))).ToList();
            }
            var registered = FieldManager.GetRegisteredProperties();
            foreach (var item in list)
            {
                var property = item.Item1;
                var attribute = item.Item2;
                var info = registered.FirstOrDefault(p => p.Name == property.Name);
                var args = new RuleArgs(property.Name, info == null ? property.Name : info.FriendlyName);
                ValidationRules.Add(attribute.GetType().Name, (target, e) =>
                {
                    var context = new ValidationContext(target, null, null) { MemberName = e.PropertyName, DisplayName = e.PropertyFriendlyName };
                    var result = attribute.GetValidationResult(property.GetValue(target, null), context);
                    if (result == ValidationResult.Success) return true;
                    e.Description = result.ErrorMessage;
                    return false;
                }, args, 0);
            }
        }

        [Browsable(false)]
        public virtual BrokenRulesCollection BrokenRulesCollection { get { return _brokenRules; } }

        public virtual bool CanWriteProperty(string propertyName) { return true; }

        /// <summary>CanWriteProperty(propertyName); with throwOnFalse a refusal throws.</summary>
        public bool CanWriteProperty(string propertyName, bool throwOnFalse)
        {
            bool result = CanWriteProperty(propertyName);
            if (throwOnFalse && !result) throw new System.Security.SecurityException("Property set not allowed");
            return result;
        }

        /// <summary>Sets a value: write access is checked, and a real change marks the object dirty and runs the property's rules.</summary>
        protected void SetProperty<P>(PropertyInfo<P> propertyInfo, P newValue) { SetProperty(propertyInfo, newValue, NoAccessBehavior.ThrowException); }

        protected void SetProperty<P>(PropertyInfo<P> propertyInfo, P newValue, NoAccessBehavior noAccess)
        {
            SetPropertyValue(propertyInfo, newValue, noAccess);
        }

        protected void SetProperty(IPropertyInfo propertyInfo, object newValue) { SetPropertyValue(propertyInfo, newValue, NoAccessBehavior.ThrowException); }

        [NonSerialized] private int _bypassPropertyChecks;

        /// <summary>Inside a Using block, property setters store values as LoadProperty does:
        /// no access check, no rules, no dirty marking.</summary>
        protected IDisposable BypassPropertyChecks
        {
            get
            {
                _bypassPropertyChecks++;
                return new BypassScope(this);
            }
        }

        private sealed class BypassScope : IDisposable
        {
            private BusinessBase _owner;

            public BypassScope(BusinessBase owner) { _owner = owner; }

            public void Dispose()
            {
                if (_owner != null) _owner._bypassPropertyChecks--;
                _owner = null;
            }
        }

        private void SetPropertyValue(IPropertyInfo propertyInfo, object newValue, NoAccessBehavior noAccess)
        {
            if (_bypassPropertyChecks > 0)
            {
                LoadProperty(propertyInfo, newValue);
                return;
            }
            if (!CanWriteProperty(propertyInfo.Name))
            {
                if (noAccess == NoAccessBehavior.ThrowException) throw new System.Security.SecurityException("Property set not allowed");
                return;
            }
            if (newValue == null && propertyInfo.Type == typeof(string)) newValue = string.Empty;
            newValue = Coerce(propertyInfo, newValue);
            var oldValue = ReadProperty(propertyInfo);
            if (oldValue == null ? newValue == null : oldValue.Equals(newValue)) return;
            OnPropertyChanging(propertyInfo.Name);
            StoreChanged(propertyInfo, newValue);
            PropertyHasChanged(propertyInfo.Name);
        }

        /// <summary>Marks the object dirty, runs the property's (and dependent properties') rules and raises PropertyChanged.</summary>
        protected virtual void PropertyHasChanged(string propertyName)
        {
            MarkDirty(true);
            foreach (var name in ValidationRules.CheckRules(propertyName)) OnPropertyChanged(name);
        }

        protected void PropertyHasChanged(IPropertyInfo propertyInfo) { PropertyHasChanged(propertyInfo.Name); }

        #endregion

        #region State

        public virtual bool IsNew { get { return _isNew; } }
        public virtual bool IsDeleted { get { return _isDeleted; } }
        public bool IsChild { get { return _isChild; } }
        public virtual bool IsSelfDirty { get { return _isDirty; } }
        public virtual bool IsDirty { get { return IsSelfDirty || FieldManager.ChildrenDirty(); } }
        public virtual bool IsSelfValid { get { return ValidationRules.IsValid; } }
        public virtual bool IsValid { get { return IsSelfValid && FieldManager.ChildrenValid(); } }
        public virtual bool IsBusy { get { return false; } }
        public virtual bool IsSavable { get { return IsDirty && IsValid && !IsBusy; } }

        protected int EditLevel { get { return _undoStates.Count; } }

        [Browsable(false)]
        public IParent Parent { get { return _parent; } }

        protected bool DisableIEditableObject
        {
            get { return _disableIEditableObject; }
            set { _disableIEditableObject = value; }
        }

        protected void MarkAsChild() { _isChild = true; }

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

        protected void MarkDirty() { MarkDirty(false); }

        protected void MarkDirty(bool suppressEvent)
        {
            _isDirty = true;
            if (!suppressEvent) OnUnknownPropertyChanged();
        }

        protected void MarkClean()
        {
            _isDirty = false;
            FieldManager.MarkClean();
            OnUnknownPropertyChanged();
        }

        /// <summary>Marks a root object for deletion; the next Save deletes it.</summary>
        public virtual void Delete()
        {
            if (IsChild) throw new NotSupportedException("Can not directly mark a child object for deletion - use its parent collection");
            MarkDeleted();
        }

        void IEditableBusinessObject.DeleteChild() { MarkDeleted(); }

        void IEditableBusinessObject.SetParent(IParent parent) { _parent = parent; }

        void IDataPortalTarget.MarkAsChild() { MarkAsChild(); }
        void IDataPortalTarget.MarkNew() { MarkNew(); }
        void IDataPortalTarget.MarkOld() { MarkOld(); }

        /// <summary>Runs the DataPortal_/Child_ OnDataPortalInvoke hooks: stage 0 before, 1 after, 2 on error.</summary>
        internal void PortalEvent(DataPortalEventArgs e, int stage, Exception ex)
        {
            if (stage == 0) { if (IsChild) Child_OnDataPortalInvoke(e); else DataPortal_OnDataPortalInvoke(e); }
            else if (stage == 1) { if (IsChild) Child_OnDataPortalInvokeComplete(e); else DataPortal_OnDataPortalInvokeComplete(e); }
            else if (IsChild) Child_OnDataPortalException(e, ex); else DataPortal_OnDataPortalException(e, ex);
        }

        #endregion

        #region Events and children

        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        [field: NonSerialized]
        public event PropertyChangingEventHandler PropertyChanging;

        [field: NonSerialized]
        public event EventHandler<ChildChangedEventArgs> ChildChanged;

        protected virtual void OnPropertyChanged(string propertyName) { PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName)); }

        protected virtual void OnPropertyChanging(string propertyName) { PropertyChanging?.Invoke(this, new PropertyChangingEventArgs(propertyName)); }

        protected virtual void OnUnknownPropertyChanged() { OnPropertyChanged(string.Empty); }

        protected virtual void OnChildChanged(ChildChangedEventArgs e) { ChildChanged?.Invoke(this, e); }

        internal override void OnFieldStored(object oldValue, object newValue)
        {
            Unhook(oldValue);
            Hook(newValue);
        }

        private void Hook(object child)
        {
            var bo = child as IEditableBusinessObject;
            if (bo != null)
            {
                bo.SetParent(this);
                bo.PropertyChanged += Child_PropertyChanged;
                bo.ChildChanged += Child_ChildChanged;
            }
            var list = child as IEditableCollection;
            if (list != null)
            {
                list.SetParent(this);
                list.ListChanged += Child_ListChanged;
                list.ChildChanged += Child_ChildChanged;
            }
        }

        private void Unhook(object child)
        {
            var bo = child as IEditableBusinessObject;
            if (bo != null)
            {
                bo.PropertyChanged -= Child_PropertyChanged;
                bo.ChildChanged -= Child_ChildChanged;
            }
            var list = child as IEditableCollection;
            if (list != null)
            {
                list.ListChanged -= Child_ListChanged;
                list.ChildChanged -= Child_ChildChanged;
            }
        }

        private void Child_PropertyChanged(object sender, PropertyChangedEventArgs e) { OnChildChanged(new ChildChangedEventArgs(sender, e, null)); }

        private void Child_ListChanged(object sender, ListChangedEventArgs e)
        {
            // Item changes arrive through the collection's own ChildChanged event.
            if (e.ListChangedType != ListChangedType.ItemChanged) OnChildChanged(new ChildChangedEventArgs(sender, null, e));
        }

        private void Child_ChildChanged(object sender, ChildChangedEventArgs e) { OnChildChanged(e); }

        [OnDeserialized]
        private void RelinkChildren(StreamingContext context)
        {
            foreach (var child in FieldManager.GetChildren()) Hook(child);
        }

        void IParent.RemoveChild(IEditableBusinessObject child) { }

        void IParent.ApplyEditChild(IEditableBusinessObject child) { }

        #endregion

        #region n-level undo

        void IUndoable.CopyState()
        {
            _undoStates.Push(new object[] { _isNew, _isDeleted, _isDirty, _brokenRules.ToList() });
            FieldManager.CopyState();
        }

        void IUndoable.UndoChanges()
        {
            if (_undoStates.Count == 0) return;
            var state = _undoStates.Pop();
            _isNew = (bool)state[0];
            _isDeleted = (bool)state[1];
            _isDirty = (bool)state[2];
            _brokenRules.Clear();
            foreach (var rule in (List<BrokenRule>)state[3]) _brokenRules.Set(rule.RuleName, rule.Description, rule.Property, rule.Severity, rule.Rule);
            FieldManager.UndoChanges();
            foreach (var child in FieldManager.GetChildren()) Hook(child);
            OnUnknownPropertyChanged();
        }

        void IUndoable.AcceptChanges()
        {
            if (_undoStates.Count == 0) return;
            _undoStates.Pop();
            FieldManager.AcceptChanges();
        }

        /// <summary>Starts an edit level: CancelEdit returns the object and its children to this point.</summary>
        public void BeginEdit() { ((IUndoable)this).CopyState(); }

        public void CancelEdit() { ((IUndoable)this).UndoChanges(); }

        public void ApplyEdit() { ((IUndoable)this).AcceptChanges(); }

        void IEditableObject.BeginEdit()
        {
            if (DisableIEditableObject || _bindingEdit) return;
            _bindingEdit = true;
            BeginEdit();
        }

        void IEditableObject.CancelEdit()
        {
            if (DisableIEditableObject || !_bindingEdit) return;
            _bindingEdit = false;
            CancelEdit();
        }

        void IEditableObject.EndEdit()
        {
            if (DisableIEditableObject || !_bindingEdit) return;
            _bindingEdit = false;
            ApplyEdit();
        }

        #endregion

        #region Data portal methods

        protected virtual void DataPortal_Create() { ValidationRules.CheckRules(); }
        protected virtual void DataPortal_Insert() { throw new NotSupportedException("Insert is not supported by this object"); }
        protected virtual void DataPortal_Update() { throw new NotSupportedException("Update is not supported by this object"); }
        protected virtual void DataPortal_DeleteSelf() { throw new NotSupportedException("Delete is not supported by this object"); }
        protected virtual void DataPortal_OnDataPortalInvoke(DataPortalEventArgs e) { }
        protected virtual void DataPortal_OnDataPortalInvokeComplete(DataPortalEventArgs e) { }
        protected virtual void DataPortal_OnDataPortalException(DataPortalEventArgs e, Exception ex) { }
        protected virtual void Child_Create() { ValidationRules.CheckRules(); }
        protected virtual void Child_Insert() { }
        protected virtual void Child_Update() { }
        protected virtual void Child_DeleteSelf() { }
        protected virtual void Child_OnDataPortalInvoke(DataPortalEventArgs e) { }
        protected virtual void Child_OnDataPortalInvokeComplete(DataPortalEventArgs e) { }
        protected virtual void Child_OnDataPortalException(DataPortalEventArgs e, Exception ex) { }

        object ISavable.Save() { return SaveObject(); }

        internal abstract object SaveObject();

        /// <summary>Clone() and ICloneable.Clone() return this copy: a deep copy of the object and its children.</summary>
        protected virtual object GetClone() { return ObjectCloner.Clone(this); }

        public object Clone() { return GetClone(); }

        #endregion

        /// <summary>Registers a property for objectType (callers outside the type's own class).</summary>
        public static PropertyInfo<P> RegisterProperty<P>(Type objectType, PropertyInfo<P> info)
        {
            return PropertyInfoManager.RegisterProperty(objectType, info);
        }
    }
}

namespace Csla
{
    /// <summary>An editable root or child business object of type T.</summary>
    [Serializable]
    public abstract class BusinessBase<T> : Core.BusinessBase where T : BusinessBase<T>
    {
        protected static PropertyInfo<P> RegisterProperty<P>(PropertyInfo<P> info) { return PropertyInfoManager.RegisterProperty(typeof(T), info); }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, P>> property)
        {
            return RegisterProperty(new PropertyInfo<P>(PropertyName(property)));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, P>> property, string friendlyName)
        {
            return RegisterProperty(new PropertyInfo<P>(PropertyName(property), friendlyName));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, P>> property, string friendlyName, P defaultValue)
        {
            return RegisterProperty(new PropertyInfo<P>(PropertyName(property), friendlyName, defaultValue));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, object>> property)
        {
            return RegisterProperty(new PropertyInfo<P>(PropertyName(property)));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, P>> property, P defaultValue)
        {
            return RegisterProperty(new PropertyInfo<P>(PropertyName(property), null, defaultValue));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, P>> property, RelationshipTypes relationship)
        {
            return RegisterProperty(new PropertyInfo<P>(PropertyName(property), relationship));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, P>> property, string friendlyName, RelationshipTypes relationship)
        {
            return RegisterProperty(new PropertyInfo<P>(PropertyName(property), friendlyName, relationship));
        }

        protected static PropertyInfo<P> RegisterProperty<P>(Expression<Func<T, P>> property, string friendlyName, P defaultValue, RelationshipTypes relationship)
        {
            return RegisterProperty(new PropertyInfo<P>(PropertyName(property), friendlyName, defaultValue, relationship));
        }

        /// <summary>The object's rules, whose handlers may take the target as T.</summary>
        protected new ValidationRules<T> ValidationRules { get { return (ValidationRules<T>)base.ValidationRules; } }

        internal override ValidationRules CreateValidationRules(BrokenRulesCollection brokenRules) { return new ValidationRules<T>(this, brokenRules); }

        /// <summary>Saves a root object through the data portal: insert, update or delete by its state.</summary>
        public virtual T Save()
        {
            if (IsChild) throw new NotSupportedException("Can not directly save a child object");
            if (EditLevel > 0) throw new ValidationException("Object is still being edited and can not be saved");
            if (!IsValid && !IsDeleted) throw new ValidationException("Object is not valid and can not be saved");
            if (IsBusy) throw new ValidationException("Object is busy and can not be saved");
            return IsDirty ? DataPortal.Update((T)this) : (T)this;
        }

        internal override object SaveObject() { return Save(); }

        public new T Clone() { return (T)GetClone(); }
    }
}
