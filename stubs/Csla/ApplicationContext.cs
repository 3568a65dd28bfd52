// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// ApplicationContext, the shared enums and attributes, and Utilities.CallByName.
using System;
using System.Configuration;
using System.Reflection;
using System.Security.Principal;
using System.Threading;

namespace Csla
{
    /// <summary>Process-wide context: the current user, where code runs, configured defaults.</summary>
    public static class ApplicationContext
    {
        public enum ExecutionLocations { Client, Server, Silverlight }

        public enum RuleContextModes { Undefined = 0 }

        /// <summary>The current principal (the thread's principal, as in a desktop client).</summary>
        public static IPrincipal User
        {
            get { return Thread.CurrentPrincipal; }
            set { Thread.CurrentPrincipal = value; }
        }

        /// <summary>The data portal runs in process here, so code always runs at the client.</summary>
        public static ExecutionLocations ExecutionLocation { get; internal set; } = ExecutionLocations.Client;

        /// <summary>Read from the CslaDefaultTransactionIsolationLevel application setting.</summary>
        public static TransactionIsolationLevel DefaultTransactionIsolationLevel
        {
            get
            {
                var text = ConfigurationManager.AppSettings["CslaDefaultTransactionIsolationLevel"];
                TransactionIsolationLevel level;
                if (!string.IsNullOrEmpty(text) && Enum.TryParse(text, true, out level)) return level;
                return TransactionIsolationLevel.Unspecified;
            }
        }
    }

    public enum TransactionIsolationLevel { Unspecified, Serializable, RepeatableRead, ReadCommitted, ReadUncommitted }

    public enum TransactionalTypes { EnterpriseServices, TransactionScope, Manual }

    /// <summary>Marks a DataPortal_XYZ method whose call the data portal wraps in a transaction.</summary>
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class TransactionalAttribute : Attribute
    {
        public TransactionalAttribute(TransactionalTypes transactionType) { TransactionType = transactionType; }

        public TransactionalAttribute(TransactionalTypes transactionType, int timeoutInSeconds) : this(transactionType) { TimeoutInSeconds = timeoutInSeconds; }

        public TransactionalAttribute(TransactionalTypes transactionType, TransactionIsolationLevel isolationLevel) : this(transactionType) { IsolationLevel = isolationLevel; }

        public TransactionalTypes TransactionType { get; }

        /// <summary>0 leaves the TransactionScope's default timeout.</summary>
        public int TimeoutInSeconds { get; }

        /// <summary>Unspecified takes ApplicationContext.DefaultTransactionIsolationLevel.</summary>
        public TransactionIsolationLevel IsolationLevel { get; }
    }

    /// <summary>Marks a DataPortal_XYZ method that always runs in the client process.</summary>
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class RunLocalAttribute : Attribute { }

    /// <summary>Marks a field that n-level undo leaves alone.</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public sealed class NotUndoableAttribute : Attribute { }

    /// <summary>Same values as Microsoft.VisualBasic.CallType, so either converts to the other.</summary>
    public enum CallType { Method = 1, Get = 2, Let = 4, Set = 8 }

    public static class Utilities
    {
        /// <summary>Reads or writes a property, or calls a method, by name through reflection.</summary>
        public static object CallByName(object target, string methodName, CallType callType, params object[] args)
        {
            if (target == null) throw new ArgumentNullException(nameof(target));
            const BindingFlags flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.FlattenHierarchy;
            var type = target.GetType();
            switch (callType)
            {
                case CallType.Get:
                    return FindProperty(type, methodName, flags).GetValue(target, args == null || args.Length == 0 ? null : args);
                case CallType.Let:
                case CallType.Set:
                    {
                        var p = FindProperty(type, methodName, flags);
                        var value = args[args.Length - 1];
                        var index = new object[args.Length - 1];
                        Array.Copy(args, index, index.Length);
                        p.SetValue(target, CoerceValue(p.PropertyType, value == null ? null : value.GetType(), null, value), index.Length == 0 ? null : index);
                        return null;
                    }
                default:
                    return type.InvokeMember(methodName, flags | BindingFlags.InvokeMethod, null, target, args);
            }
        }

        private static PropertyInfo FindProperty(Type type, string name, BindingFlags flags)
        {
            for (var t = type; t != null; t = t.BaseType)
            {
                foreach (var p in t.GetProperties(flags | BindingFlags.DeclaredOnly))
                    if (p.Name == name) return p;
            }
            throw new MissingMemberException(type.FullName, name);
        }

        /// <summary>Converts a value to the desired type, handling nulls, enums, nullables and SmartDate.</summary>
        public static object CoerceValue(Type desiredType, Type valueType, object oldValue, object value)
        {
            if (value == null || value is DBNull)
                return desiredType.IsValueType && Nullable.GetUnderlyingType(desiredType) == null ? Activator.CreateInstance(desiredType) : null;
            if (desiredType.IsInstanceOfType(value)) return value;
            var target = Nullable.GetUnderlyingType(desiredType) ?? desiredType;
            if (target.IsEnum)
                return value is string s ? Enum.Parse(target, s) : Enum.ToObject(target, value);
            if (target == typeof(SmartDate)) return value is DateTime d ? new SmartDate(d) : new SmartDate(value.ToString());
            if (value is SmartDate sd)
            {
                if (target == typeof(DateTime)) return sd.Date;
                if (target == typeof(string)) return sd.Text;
            }
            if (target == typeof(string)) return value.ToString();
            if (value is string text && text.Length == 0 && target.IsValueType) return Activator.CreateInstance(target);
            return Convert.ChangeType(value, target);
        }
    }
}
