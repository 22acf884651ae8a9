// Stand-in for Enterprise Library's static ExceptionPolicy facade (ExceptionHandling assembly): holds
// the process's ExceptionManager, set once by 004's EnterpriseLibrary.Initialize, and applies its
// policies (004's "Business Object Policy" and "SSO Policy").
using System;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public static class ExceptionPolicy
    {
        static readonly object sync = new object();
        static ExceptionManager manager;

        /// <summary>Sets the manager; with throwIfSet, a second manager is refused.</summary>
        public static void SetExceptionManager(ExceptionManager exceptionManager, bool throwIfSet = true)
        {
            if (exceptionManager == null) throw new ArgumentNullException(nameof(exceptionManager));
            lock (sync)
            {
                if (manager != null && throwIfSet)
                {
                    throw new InvalidOperationException("The exception manager is already set.");
                }
                manager = exceptionManager;
            }
        }

        /// <summary>
        /// Applies the named policy. Returns true when the caller should rethrow; throws the new
        /// exception when the policy's action is ThrowNewException.
        /// </summary>
        public static bool HandleException(Exception exceptionToHandle, string policyName)
        {
            return Manager.HandleException(exceptionToHandle, policyName);
        }

        static ExceptionManager Manager
        {
            get
            {
                lock (sync)
                {
                    return manager ?? throw new InvalidOperationException("The exception manager is not set: call ExceptionPolicy.SetExceptionManager first.");
                }
            }
        }
    }
}
