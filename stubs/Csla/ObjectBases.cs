// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// ReadOnlyBase(Of T), CommandBase, CriteriaBase and SingleCriteria.
using System;
using System.Linq.Expressions;
using Csla.Core;
using Csla.Core.FieldManager;

namespace Csla
{
    /// <summary>A read-only business object: managed properties that only its own code loads.</summary>
    [Serializable]
    public abstract class ReadOnlyBase<T> : ManagedObjectBase, IReadOnlyObject, ICloneable, System.ComponentModel.INotifyPropertyChanged where T : ReadOnlyBase<T>
    {
        [field: NonSerialized]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName) { PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName)); }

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

        public T Clone() { return (T)ObjectCloner.Clone(this); }

        object ICloneable.Clone() { return Clone(); }

    }

    /// <summary>A command run through the data portal's DataPortal_Execute.</summary>
    [Serializable]
    public abstract class CommandBase
    {
        protected virtual void DataPortal_Execute() { throw new NotSupportedException("Execute is not supported by this command"); }

    }

    /// <summary>Criteria passed to the data portal; ObjectType names the business type when known.</summary>
    [Serializable]
    public abstract class CriteriaBase
    {
        protected CriteriaBase() { }

        protected CriteriaBase(Type type) { ObjectType = type; }

        public Type ObjectType { get; protected set; }
    }

    /// <summary>Criteria made of a single value for business type B.</summary>
    [Serializable]
    public class SingleCriteria<B, C> : CriteriaBase
    {
        public SingleCriteria(C value) : base(typeof(B)) { Value = value; }

        public C Value { get; }
    }
}
