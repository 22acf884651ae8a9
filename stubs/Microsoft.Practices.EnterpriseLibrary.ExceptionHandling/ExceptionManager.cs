// Stand-in for Enterprise Library's ExceptionManager (ExceptionHandling assembly): the configured
// policies by name.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public class ExceptionManager
    {
        readonly IDictionary<string, ExceptionPolicyDefinition> policies;

        public ExceptionManager(IEnumerable<ExceptionPolicyDefinition> policies)
        {
            this.policies = policies.ToDictionary(p => p.PolicyName, StringComparer.Ordinal);
        }

        /// <summary>
        /// Applies the policy. Returns true when the caller should rethrow the original exception;
        /// throws the new exception when the policy's action is ThrowNewException.
        /// </summary>
        public bool HandleException(Exception exceptionToHandle, string policyName)
        {
            bool rethrow = HandleException(exceptionToHandle, policyName, out Exception exceptionToThrow);
            if (exceptionToThrow != null)
            {
                throw exceptionToThrow;
            }
            return rethrow;
        }

        /// <summary>Applies the policy; the exception its handlers made is handed back, not thrown.</summary>
        public bool HandleException(Exception exceptionToHandle, string policyName, out Exception exceptionToThrow)
        {
            if (exceptionToHandle == null) throw new ArgumentNullException(nameof(exceptionToHandle));
            if (policyName == null || !policies.TryGetValue(policyName, out ExceptionPolicyDefinition policy))
            {
                throw new ArgumentException($"The exception policy \"{policyName}\" is not configured.", nameof(policyName));
            }
            return policy.HandleException(exceptionToHandle, out exceptionToThrow);
        }
    }
}
