// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// The data portal (run in process): calls each object's own DataPortal_XYZ / Child_XYZ methods.
using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Transactions;
using Csla.Core;

namespace Csla
{
    public enum DataPortalOperations { Create, Fetch, Update, Delete, Execute }

    public class DataPortalEventArgs : EventArgs
    {
        public DataPortalEventArgs(DataPortalOperations operation, Type objectType)
        {
            Operation = operation;
            ObjectType = objectType;
        }

        public DataPortalOperations Operation { get; }
        public Type ObjectType { get; }
    }

    /// <summary>A failure inside a data portal call; InnerException is the original exception.</summary>
    [Serializable]
    public class DataPortalException : Exception
    {
        public DataPortalException(string message, Exception ex, object businessObject) : base(message, ex) { BusinessObject = businessObject; }

        public object BusinessObject { get; }

        /// <summary>The innermost exception: the one the business code threw.</summary>
        public Exception BusinessException
        {
            get
            {
                var ex = InnerException;
                while (ex != null && ex.InnerException != null && (ex is DataPortalException || ex is TargetInvocationException)) ex = ex.InnerException;
                return ex;
            }
        }
    }

    /// <summary>The outcome of an asynchronous data portal call.</summary>
    public class DataPortalResult<T> : EventArgs
    {
        public DataPortalResult(T obj, Exception error, object userState)
        {
            Object = obj;
            Error = error;
            UserState = userState;
        }

        public T Object { get; }
        public Exception Error { get; }
        public object UserState { get; }
    }

    public static class DataPortal
    {
        private static readonly object[] NoArgs = new object[0];

        #region Root operations

        public static T Create<T>() { return (T)Run(typeof(T), null, DataPortalOperations.Create, "DataPortal_Create", NoArgs); }

        public static T Create<T>(object criteria) { return (T)Run(typeof(T), null, DataPortalOperations.Create, "DataPortal_Create", new[] { criteria }); }

        public static T Fetch<T>() { return (T)Run(typeof(T), null, DataPortalOperations.Fetch, "DataPortal_Fetch", NoArgs); }

        public static T Fetch<T>(object criteria) { return (T)Run(typeof(T), null, DataPortalOperations.Fetch, "DataPortal_Fetch", new[] { criteria }); }

        public static object Fetch(object criteria) { return Run(TypeOf(criteria), null, DataPortalOperations.Fetch, "DataPortal_Fetch", new[] { criteria }); }

        public static void Delete<T>(object criteria) { Run(typeof(T), null, DataPortalOperations.Delete, "DataPortal_Delete", new[] { criteria }); }

        public static void Delete(object criteria) { Run(TypeOf(criteria), null, DataPortalOperations.Delete, "DataPortal_Delete", new[] { criteria }); }

        /// <summary>Saves an object: a deleted one through DataPortal_DeleteSelf, a new one through DataPortal_Insert, else DataPortal_Update.</summary>
        public static T Update<T>(T obj)
        {
            string method = "DataPortal_Update";
            var bo = obj as Core.BusinessBase;
            if (bo != null)
            {
                if (bo.IsDeleted) method = bo.IsNew ? null : "DataPortal_DeleteSelf";
                else if (bo.IsNew) method = "DataPortal_Insert";
            }
            else if (obj is CommandBase) method = "DataPortal_Execute";
            return (T)Run(obj.GetType(), obj, DataPortalOperations.Update, method, NoArgs);
        }

        public static T Execute<T>(T command) where T : CommandBase
        {
            return (T)Run(command.GetType(), command, DataPortalOperations.Execute, "DataPortal_Execute", NoArgs);
        }

        public static CommandBase Execute(CommandBase command) { return Execute<CommandBase>(command); }

        public static void BeginFetch<T>(EventHandler<DataPortalResult<T>> callback) { Begin(callback, () => Fetch<T>()); }

        public static void BeginFetch<T>(object criteria, EventHandler<DataPortalResult<T>> callback) { Begin(callback, () => Fetch<T>(criteria)); }

        /// <summary>Runs the call on a worker thread under the caller's principal, then calls back with the result or error.</summary>
        private static void Begin<T>(EventHandler<DataPortalResult<T>> callback, Func<T> call)
        {
            var principal = Thread.CurrentPrincipal;
            ThreadPool.QueueUserWorkItem(state =>
            {
                Thread.CurrentPrincipal = principal;
                T result = default(T);
                Exception error = null;
                try { result = call(); }
                catch (Exception ex) { error = ex; }
                callback?.Invoke(null, new DataPortalResult<T>(result, error, null));
            });
        }

        private static Type TypeOf(object criteria)
        {
            var cb = criteria as CriteriaBase;
            if (cb != null && cb.ObjectType != null) return cb.ObjectType;
            var type = criteria.GetType().DeclaringType;
            if (type == null) throw new ArgumentException("The criteria do not name a business object type", "criteria");
            return type;
        }

        private static object Run(Type objectType, object obj, DataPortalOperations operation, string method, object[] args)
        {
            var target = obj ?? Activator.CreateInstance(objectType, true);
            var portalTarget = target as IDataPortalTarget;
            var bo = target as Core.BusinessBase;
            var e = new DataPortalEventArgs(operation, objectType);
            try
            {
                bo?.PortalEvent(e, 0, null);
                if (operation == DataPortalOperations.Create) portalTarget?.MarkNew();
                if (operation == DataPortalOperations.Fetch) portalTarget?.MarkOld();
                if (method != null) CallMethod(target, method, args, false);
                // A fetch that marked its object new (no stored row: built as a new one) leaves it new.
                if (operation == DataPortalOperations.Fetch && !(bo != null && bo.IsNew)) portalTarget?.MarkOld();
                if (operation == DataPortalOperations.Update && portalTarget != null)
                {
                    if (bo != null && bo.IsDeleted) portalTarget.MarkNew(); else portalTarget.MarkOld();
                }
                bo?.PortalEvent(e, 1, null);
                return target;
            }
            catch (Exception ex)
            {
                var inner = Unwrap(ex);
                try { bo?.PortalEvent(e, 2, inner); } catch { }
                throw new DataPortalException(string.Format("DataPortal.{0} failed ({1})", operation, inner.Message), inner, target);
            }
        }

        #endregion

        #region Child operations

        /// <summary>Creates a child: marked child and new, then its Child_Create for the given arguments.</summary>
        public static T CreateChild<T>(params object[] parameters)
        {
            var child = Activator.CreateInstance(typeof(T), true);
            var target = child as IDataPortalTarget;
            target?.MarkAsChild();
            target?.MarkNew();
            RunChild(child, DataPortalOperations.Create, "Child_Create", parameters);
            return (T)child;
        }

        /// <summary>Fetches a child: marked child and old, loaded by its Child_Fetch for the given arguments, then marked old unless it marked itself new.</summary>
        public static T FetchChild<T>(params object[] parameters)
        {
            var child = Activator.CreateInstance(typeof(T), true);
            var target = child as IDataPortalTarget;
            target?.MarkAsChild();
            target?.MarkOld();
            RunChild(child, DataPortalOperations.Fetch, "Child_Fetch", parameters);
            if (!(child is Core.BusinessBase bo && bo.IsNew)) target?.MarkOld();
            return (T)child;
        }

        /// <summary>Saves a dirty child by its state: Child_DeleteSelf, Child_Insert or Child_Update (lists: Child_Update).</summary>
        public static void UpdateChild(object child, params object[] parameters)
        {
            var status = child as ITrackStatus;
            if (child == null || (status != null && !status.IsDirty)) return;
            var target = child as IDataPortalTarget;
            var bo = child as Core.BusinessBase;
            if (bo == null)
            {
                RunChild(child, DataPortalOperations.Update, "Child_Update", parameters);
                return;
            }
            if (bo.IsDeleted)
            {
                if (!bo.IsNew) RunChild(child, DataPortalOperations.Update, "Child_DeleteSelf", parameters);
                target.MarkNew();
            }
            else
            {
                RunChild(child, DataPortalOperations.Update, bo.IsNew ? "Child_Insert" : "Child_Update", parameters);
                target.MarkOld();
            }
        }

        private static void RunChild(object child, DataPortalOperations operation, string method, object[] args)
        {
            var bo = child as Core.BusinessBase;
            var e = new DataPortalEventArgs(operation, child.GetType());
            try
            {
                bo?.PortalEvent(e, 0, null);
                CallMethod(child, method, args ?? NoArgs, true);
                bo?.PortalEvent(e, 1, null);
            }
            catch (Exception ex)
            {
                var inner = Unwrap(ex);
                try { bo?.PortalEvent(e, 2, inner); } catch { }
                if (inner == ex) throw;
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(inner).Throw();
            }
        }

        #endregion

        #region Method calls

        private static Exception Unwrap(Exception ex)
        {
            while (ex is TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
            return ex;
        }

        /// <summary>Finds the object's own method of that name taking the arguments (most derived type first) and calls it,
        /// inside a TransactionScope when the method is marked Transactional(TransactionScope). A child operation that no
        /// method takes all the arguments of calls the one taking the most leading arguments; the rest are left off.</summary>
        private static void CallMethod(object target, string name, object[] args, bool isChild)
        {
            var method = FindMethod(target.GetType(), name, args, out object[] callArgs);
            for (int count = args.Length - 1; method == null && isChild && count >= 0; count--)
                method = FindMethod(target.GetType(), name, args.Take(count).ToArray(), out callArgs, name != "Child_Create");
            if (method == null)
                throw new NotSupportedException(string.Format("{0}.{1} is not implemented for these arguments", target.GetType().FullName, name));
            var transactional = (TransactionalAttribute)Attribute.GetCustomAttribute(method, typeof(TransactionalAttribute), true);
            if (transactional != null && transactional.TransactionType == TransactionalTypes.TransactionScope)
            {
                var options = new TransactionOptions { IsolationLevel = IsolationLevel(transactional.IsolationLevel) };
                if (transactional.TimeoutInSeconds > 0) options.Timeout = TimeSpan.FromSeconds(transactional.TimeoutInSeconds);
                using (var scope = new TransactionScope(TransactionScopeOption.Required, options))
                {
                    method.Invoke(target, callArgs);
                    scope.Complete();
                }
            }
            else method.Invoke(target, callArgs);
        }

        private static System.Transactions.IsolationLevel IsolationLevel(TransactionIsolationLevel level)
        {
            if (level == TransactionIsolationLevel.Unspecified) level = ApplicationContext.DefaultTransactionIsolationLevel;
            switch (level)
            {
                case TransactionIsolationLevel.ReadCommitted: return System.Transactions.IsolationLevel.ReadCommitted;
                case TransactionIsolationLevel.ReadUncommitted: return System.Transactions.IsolationLevel.ReadUncommitted;
                case TransactionIsolationLevel.RepeatableRead: return System.Transactions.IsolationLevel.RepeatableRead;
                default: return System.Transactions.IsolationLevel.Serializable;
            }
        }

        private static MethodInfo FindMethod(Type type, string name, object[] args, out object[] callArgs, bool ownOnly = false)
        {
            const BindingFlags flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly;
            for (var t = type; t != null; t = t.BaseType)
            {
                // The stand-in's own empty Child_XYZ save bodies are not a match for a fallback.
                if (ownOnly && t.Assembly == typeof(DataPortal).Assembly) break;
                MethodInfo best = null, paramsMethod = null;
                object[] bestArgs = null;
                int bestScore = -1;
                foreach (var m in t.GetMethods(flags).Where(m => m.Name == name))
                {
                    var ps = m.GetParameters();
                    if (ps.Length == 1 && ps[0].IsDefined(typeof(ParamArrayAttribute), false))
                    {
                        paramsMethod = m;
                        continue;
                    }
                    if (ps.Length < args.Length || ps.Skip(args.Length).Any(p => !p.IsOptional)) continue;
                    int score = 0;
                    bool ok = true;
                    for (int i = 0; i < args.Length && ok; i++)
                    {
                        var pt = ps[i].ParameterType;
                        if (args[i] == null) ok = !pt.IsValueType || Nullable.GetUnderlyingType(pt) != null;
                        else if (pt.IsInstanceOfType(args[i])) score += Depth(pt);
                        else ok = false;
                    }
                    if (ok && (score > bestScore || (score == bestScore && ps.Length < best.GetParameters().Length)))
                    {
                        best = m;
                        bestScore = score;
                        bestArgs = args.Concat(ps.Skip(args.Length).Select(p => p.DefaultValue)).ToArray();
                    }
                }
                if (best != null)
                {
                    callArgs = bestArgs;
                    return best;
                }
                if (paramsMethod != null)
                {
                    callArgs = new object[] { args };
                    return paramsMethod;
                }
            }
            callArgs = null;
            return null;
        }

        private static int Depth(Type type)
        {
            if (type.IsInterface) return 1;
            int depth = 0;
            for (var t = type; t != null; t = t.BaseType) depth++;
            return depth;
        }

        #endregion
    }
}
