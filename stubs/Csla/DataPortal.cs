// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the local data portal.
// DataPortal.Create / Fetch / Delete / Update / Execute and the child portal (CreateChild,
// FetchChild, UpdateChild, FieldManager.UpdateChildren) create the object and call its
// DataPortal_XYZ or Child_XYZ method chosen by the types of the criteria arguments, between the
// DataPortal_OnDataPortalInvoke / ...InvokeComplete / ...Exception hooks (Child_... for children).
// Methods marked [Transactional(TransactionalTypes.TransactionScope)] run in a TransactionScope.
// Update and Execute work on a clone of the object and return it, so a failed save leaves the
// caller's object as it was. Failures come out as DataPortalException, whose BusinessException is
// the exception the object's code threw.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Transactions;
using Csla.Core;

namespace Csla
{
    /// <summary>The data portal operations.</summary>
    public enum DataPortalOperations
    {
        Create,
        Fetch,
        Update,
        Delete,
        Execute
    }

    /// <summary>Marks a data portal method as one that always runs on the client.</summary>
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class RunLocalAttribute : Attribute
    {
    }

    /// <summary>The kinds of transaction a data portal method can run in.</summary>
    public enum TransactionalTypes
    {
        EnterpriseServices,
        TransactionScope,
        Manual
    }

    /// <summary>Makes a data portal method run in a transaction.</summary>
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class TransactionalAttribute : Attribute
    {
        public TransactionalAttribute()
            : this(TransactionalTypes.TransactionScope)
        {
        }

        public TransactionalAttribute(TransactionalTypes transactionType)
        {
            TransactionType = transactionType;
        }

        public TransactionalTypes TransactionType { get; private set; }
    }

    /// <summary>What the data portal hooks are told about the call.</summary>
    public class DataPortalEventArgs : EventArgs
    {
        public DataPortalEventArgs(object obj, Type objectType, DataPortalOperations operation, Exception exception)
        {
            Object = obj;
            ObjectType = objectType;
            Operation = operation;
            Exception = exception;
        }

        public object Object { get; private set; }
        public Type ObjectType { get; private set; }
        public DataPortalOperations Operation { get; private set; }
        public Exception Exception { get; private set; }
    }

    /// <summary>The result of an asynchronous data portal call.</summary>
    public class DataPortalResult<T> : EventArgs
    {
        public DataPortalResult(T returnObject, Exception error, object userState)
        {
            Object = returnObject;
            Error = error;
            UserState = userState;
        }

        public T Object { get; private set; }
        public Exception Error { get; private set; }
        public object UserState { get; private set; }
    }

    /// <summary>Thrown when a data portal method failed.</summary>
    [Serializable]
    public class DataPortalException : Exception
    {
        public DataPortalException(string message, Exception ex, object businessObject)
            : base(message, ex)
        {
            BusinessObject = businessObject;
        }

        public DataPortalException(string message, object businessObject)
            : base(message)
        {
            BusinessObject = businessObject;
        }

        protected DataPortalException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }

        /// <summary>The object the failing method ran on.</summary>
        [field: NonSerialized]
        public object BusinessObject { get; private set; }

        /// <summary>The exception thrown by the business object's own code.</summary>
        public Exception BusinessException
        {
            get
            {
                Exception ex = InnerException;
                while (ex != null && ex.InnerException != null &&
                       (ex is DataPortalException || ex is CallMethodException || ex is TargetInvocationException))
                {
                    ex = ex.InnerException;
                }
                return ex;
            }
        }
    }

    /// <summary>Wraps the exception thrown by a data portal method, naming the method.</summary>
    [Serializable]
    public class CallMethodException : Exception
    {
        public CallMethodException(string message, Exception ex)
            : base(message, ex)
        {
        }

        protected CallMethodException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }

    /// <summary>
    /// The local data portal.
    /// </summary>
    public static class DataPortal
    {
        #region Root operations

        public static T Create<T>()
        {
            return (T)Run(typeof(T), null, "DataPortal_Create", new object[0], DataPortalOperations.Create, false);
        }

        public static T Create<T>(object criteria)
        {
            return (T)Run(typeof(T), null, "DataPortal_Create", new[] { criteria }, DataPortalOperations.Create, false);
        }

        public static T Fetch<T>()
        {
            return (T)Run(typeof(T), null, "DataPortal_Fetch", new object[0], DataPortalOperations.Fetch, false);
        }

        public static T Fetch<T>(object criteria)
        {
            return (T)Run(typeof(T), null, "DataPortal_Fetch", new[] { criteria }, DataPortalOperations.Fetch, false);
        }

        public static void Delete<T>(object criteria)
        {
            Run(typeof(T), null, "DataPortal_Delete", new[] { criteria }, DataPortalOperations.Delete, false);
        }

        /// <summary>Saves the object (insert, update, delete or execute) and returns the saved copy.</summary>
        public static T Update<T>(T obj)
        {
            return (T)Update((object)obj);
        }

        public static object Update(object obj)
        {
            if (obj == null)
                throw new ArgumentNullException("obj");
            // This stub always saves a clone. CSLA clones on a local update only when
            // ApplicationContext.AutoCloneOnUpdate is true (the default), and otherwise saves the
            // caller's object in place.
            var copy = ObjectCloner.Clone(obj);
            var bo = copy as Core.BusinessBase;
            string method;
            DataPortalOperations operation = DataPortalOperations.Update;
            if (bo != null)
            {
                if (bo.IsDeleted)
                {
                    // A new object marked deleted comes back here without any hook or MarkNew
                    // call. CSLA still runs the invoke hooks and MarkNew, and skips only
                    // DataPortal_DeleteSelf.
                    if (bo.IsNew)
                        return copy;
                    method = "DataPortal_DeleteSelf";
                    operation = DataPortalOperations.Delete;
                }
                else
                    method = bo.IsNew ? "DataPortal_Insert" : "DataPortal_Update";
            }
            else if (IsCommand(copy.GetType()))
            {
                method = "DataPortal_Execute";
                operation = DataPortalOperations.Execute;
            }
            else
                method = "DataPortal_Update";
            Run(copy.GetType(), copy, method, new object[0], operation, false);
            if (bo != null)
            {
                if (operation == DataPortalOperations.Delete)
                    ((IDataPortalTarget)bo).MarkNew();
                else
                    ((IDataPortalTarget)bo).MarkOld();
            }
            return copy;
        }

        /// <summary>Runs the command's DataPortal_Execute and returns the executed copy.</summary>
        public static T Execute<T>(T obj)
        {
            return (T)Update((object)obj);
        }

        #endregion

        #region Child operations

        /// <summary>Creates a child object and calls its Child_Create with the parameters.</summary>
        public static T CreateChild<T>(params object[] parameters)
        {
            return (T)Run(typeof(T), null, "Child_Create", parameters ?? new object[] { null }, DataPortalOperations.Create, true);
        }

        /// <summary>Creates a child object and calls its Child_Fetch with the parameters.</summary>
        public static T FetchChild<T>(params object[] parameters)
        {
            return (T)Run(typeof(T), null, "Child_Fetch", parameters ?? new object[] { null }, DataPortalOperations.Fetch, true);
        }

        /// <summary>
        /// Saves a child: Child_DeleteSelf for a deleted child, Child_Insert for a new one,
        /// Child_Update for a changed one; a child list runs its Child_Update.
        /// </summary>
        public static void UpdateChild(object child, params object[] parameters)
        {
            if (child == null)
                return;
            parameters = parameters ?? new object[] { null };
            var bo = child as Core.BusinessBase;
            if (bo != null)
            {
                if (!bo.IsDirty)
                    return;
                if (bo.IsDeleted)
                {
                    if (!bo.IsNew)
                        Run(child.GetType(), child, "Child_DeleteSelf", parameters, DataPortalOperations.Delete, true);
                    ((IDataPortalTarget)bo).MarkNew();
                }
                else if (bo.IsNew)
                {
                    Run(child.GetType(), child, "Child_Insert", parameters, DataPortalOperations.Update, true);
                    ((IDataPortalTarget)bo).MarkOld();
                }
                else
                {
                    Run(child.GetType(), child, "Child_Update", parameters, DataPortalOperations.Update, true);
                    ((IDataPortalTarget)bo).MarkOld();
                }
                return;
            }
            var status = child as ITrackStatus;
            if (status != null && !status.IsDirty)
                return;
            Run(child.GetType(), child, "Child_Update", parameters, DataPortalOperations.Update, true);
        }

        #endregion

        #region Invocation

        private static bool IsCommand(Type type)
        {
            for (var t = type; t != null; t = t.BaseType)
            {
                if (t.IsGenericType && t.GetGenericTypeDefinition() == typeof(CommandBase<>))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Calls the named method on the object (created first when obj is null) between the
        /// data portal hooks.
        /// </summary>
        private static object Run(Type objectType, object obj, string methodName, object[] args, DataPortalOperations operation, bool child)
        {
            // The object is created and called with no permission check. The CSLA data portal
            // first checks the type's authorization rules through BusinessRules.HasPermission and
            // throws a SecurityException when the operation is denied.
            if (obj == null)
                obj = Activator.CreateInstance(objectType, true);
            var target = obj as IDataPortalTarget;
            var e = new DataPortalEventArgs(obj, objectType, operation, null);
            try
            {
                if (target != null)
                {
                    target.OnInvoke(e, child);
                    if (child && operation != DataPortalOperations.Update && operation != DataPortalOperations.Delete)
                        target.MarkAsChild();
                    if (operation == DataPortalOperations.Create)
                        target.MarkNew();
                }
                var method = FindMethod(objectType, methodName, args);
                var transactional = method.GetCustomAttribute<TransactionalAttribute>();
                // Only TransactionScope is honoured here. A method marked EnterpriseServices runs
                // with no transaction in this stub, whereas CSLA runs it in a COM+ transaction;
                // Manual runs without one in both.
                if (transactional != null && transactional.TransactionType == TransactionalTypes.TransactionScope)
                {
                    using (var scope = new TransactionScope(TransactionScopeOption.Required,
                        new TransactionOptions { IsolationLevel = IsolationLevel.ReadCommitted }))
                    {
                        Invoke(method, obj, args);
                        scope.Complete();
                    }
                }
                else
                    Invoke(method, obj, args);
                if (target != null)
                {
                    if (operation == DataPortalOperations.Fetch)
                        target.MarkOld();
                    target.OnInvokeComplete(e, child);
                }
                return obj;
            }
            catch (Exception ex)
            {
                var wrapped = new CallMethodException(methodName + " method call failed", ex);
                var failed = new DataPortalEventArgs(obj, objectType, operation, wrapped);
                if (target != null)
                {
                    try
                    {
                        target.OnException(failed, wrapped, child);
                    }
                    catch (Exception handlerException)
                    {
                        // If the exception hook itself throws, this stub reports the hook's
                        // exception. CSLA's server portal ignores exceptions thrown by
                        // DataPortal_OnDataPortalException and still reports the original failure.
                        throw new DataPortalException(Message(operation, child, handlerException), handlerException, obj);
                    }
                }
                throw new DataPortalException(Message(operation, child, ex), wrapped, obj);
            }
        }

        private static string Message(DataPortalOperations operation, bool child, Exception ex)
        {
            var inner = ex;
            while (inner is DataPortalException && inner.InnerException != null)
                inner = ((DataPortalException)inner).BusinessException ?? inner.InnerException;
            return string.Format("{0}.{1} failed ({2})", child ? "ChildDataPortal" : "DataPortal", operation, inner.Message);
        }

        private static void Invoke(MethodInfo method, object obj, object[] args)
        {
            try
            {
                method.Invoke(obj, PackArguments(method, args));
            }
            catch (TargetInvocationException ex)
            {
                if (ex.InnerException != null)
                    System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                throw;
            }
        }

        private static object[] PackArguments(MethodInfo method, object[] args)
        {
            var parameters = method.GetParameters();
            if (parameters.Length > 0 && IsParamArray(parameters[parameters.Length - 1]) &&
                !(args.Length == parameters.Length && (args[args.Length - 1] == null || parameters[parameters.Length - 1].ParameterType.IsInstanceOfType(args[args.Length - 1]))))
            {
                int fixedCount = parameters.Length - 1;
                var elementType = parameters[fixedCount].ParameterType.GetElementType();
                var rest = Array.CreateInstance(elementType, Math.Max(0, args.Length - fixedCount));
                for (int i = fixedCount; i < args.Length; i++)
                    rest.SetValue(args[i], i - fixedCount);
                var packed = new object[parameters.Length];
                Array.Copy(args, packed, fixedCount);
                packed[fixedCount] = rest;
                return packed;
            }
            return args;
        }

        private static bool IsParamArray(ParameterInfo parameter)
        {
            return parameter.IsDefined(typeof(ParamArrayAttribute), false);
        }

        /// <summary>
        /// Finds the method whose parameters best fit the argument types, searching the type and
        /// its base types (private methods included).
        /// </summary>
        internal static MethodInfo FindMethod(Type objectType, string methodName, object[] args)
        {
            MethodInfo best = null;
            int bestScore = int.MaxValue;
            for (var t = objectType; t != null; t = t.BaseType)
            {
                foreach (var method in t.GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    if (method.Name != methodName || method.ContainsGenericParameters)
                        continue;
                    int score = Score(method.GetParameters(), args);
                    if (score < bestScore)
                    {
                        best = method;
                        bestScore = score;
                    }
                }
            }
            if (best == null)
            {
                throw new NotSupportedException(string.Format("{0} method with parameters ({1}) not implemented on {2}",
                    methodName, string.Join(", ", args.Select(a => a == null ? "null" : a.GetType().Name)), objectType.FullName));
            }
            return best;
        }

        private static int Score(ParameterInfo[] parameters, object[] args)
        {
            const int NoMatch = int.MaxValue;
            bool paramArray = parameters.Length > 0 && IsParamArray(parameters[parameters.Length - 1]);
            int score = 0;
            if (parameters.Length == args.Length)
            {
                bool fits = true;
                for (int i = 0; i < args.Length && fits; i++)
                {
                    int distance = Distance(parameters[i].ParameterType, args[i]);
                    if (distance < 0)
                        fits = false;
                    else
                        score += distance;
                }
                if (fits)
                    return paramArray ? score + 1000 : score;
            }
            if (!paramArray || args.Length < parameters.Length - 1)
                return NoMatch;
            score = 1000;
            int fixedCount = parameters.Length - 1;
            for (int i = 0; i < fixedCount; i++)
            {
                int distance = Distance(parameters[i].ParameterType, args[i]);
                if (distance < 0)
                    return NoMatch;
                score += distance;
            }
            var elementType = parameters[fixedCount].ParameterType.GetElementType();
            for (int i = fixedCount; i < args.Length; i++)
            {
                int distance = Distance(elementType, args[i]);
                if (distance < 0)
                    return NoMatch;
                score += distance;
            }
            return score;
        }

        /// <summary>How far the argument's type is from the parameter type; -1 when it does not fit.</summary>
        private static int Distance(Type parameterType, object arg)
        {
            if (arg == null)
                return !parameterType.IsValueType || Nullable.GetUnderlyingType(parameterType) != null ? 1 : -1;
            var argType = arg.GetType();
            if (parameterType == argType)
                return 0;
            if (!parameterType.IsAssignableFrom(argType))
                return -1;
            if (parameterType == typeof(object))
                return 100;
            if (parameterType.IsInterface)
                return 50;
            int distance = 0;
            for (var t = argType; t != null && t != parameterType; t = t.BaseType)
                distance++;
            return distance;
        }

        #endregion
    }

    /// <summary>
    /// A data portal for one object type with asynchronous calls.
    /// </summary>
    public class DataPortal<T>
    {
        public event EventHandler<DataPortalResult<T>> FetchCompleted;

        public void BeginFetch()
        {
            BeginFetch(null, false, null);
        }

        public void BeginFetch(object criteria)
        {
            BeginFetch(criteria, true, null);
        }

        public void BeginFetch(object criteria, object userState)
        {
            BeginFetch(criteria, true, userState);
        }

        /// <summary>
        /// Fetches on a worker thread, with the caller's GlobalContext, and raises FetchCompleted
        /// on the caller's synchronization context when there is one.
        /// </summary>
        private void BeginFetch(object criteria, bool hasCriteria, object userState)
        {
            var context = ApplicationContext.GlobalContext.Copy();
            var sync = SynchronizationContext.Current;
            ThreadPool.QueueUserWorkItem(state =>
            {
                T result = default(T);
                Exception error = null;
                ApplicationContext.SetGlobalContext(context);
                try
                {
                    result = hasCriteria ? DataPortal.Fetch<T>(criteria) : DataPortal.Fetch<T>();
                }
                catch (Exception ex)
                {
                    error = ex;
                }
                var args = new DataPortalResult<T>(result, error, userState);
                if (sync != null)
                    sync.Post(s => OnFetchCompleted(args), null);
                else
                    OnFetchCompleted(args);
            });
        }

        protected virtual void OnFetchCompleted(DataPortalResult<T> e)
        {
            var handler = FetchCompleted;
            if (handler != null)
                handler(this, e);
        }
    }
}
