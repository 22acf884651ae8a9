/*
 * Base class for CSLA name/value lists that adds a prefix filter for lists keyed by Guid or
 * string, plus exception policy handling. When no pattern is given, Filter returns the input
 * itself. Otherwise it builds a fresh list of the derived type, unlocks it, copies the matching
 * items with change notifications turned off, then locks it again. IsReadOnly is re-exposed with a
 * public setter so that callers, Filter included, can toggle it.
 */
namespace Albezo.CommonServices.BO
{
    using System;
    using System.Linq;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

    /// <summary>
    /// CPNameValueListBase Summary.
    /// </summary>
    /// <typeparam name="K"></typeparam>
    /// <typeparam name="V"></typeparam>
    [Serializable]
    public abstract class CPNameValueListBase<K, V> : NameValueListBase<K, V>
    {
        protected static T Filter<T>(CPNameValueListBase<Guid, string> input, string pattern, int count) 
            where T : CPNameValueListBase<Guid, string>, new()
        {
            if (input == null)
            {
                throw new ArgumentNullException();
            }

            // The cast happens before the pattern is checked, so input must already be of type T.
            // With a null pattern no copy is made and the caller gets back the same instance.
            T list = (T)input;
            if (pattern != null)
            {
                // Trailing '%' characters are removed, and each value is matched by prefix,
                // ignoring case. So "ab%" matches "Abc", while a '%' anywhere else is compared
                // literally. A pattern that is empty after trimming matches every item.
                var tempList = input.Where(item => item.Value.StartsWith(pattern.TrimEnd('%'), StringComparison.OrdinalIgnoreCase));
                list = new T();
                list.RaiseListChangedEvents = false;
                list.IsReadOnly = false;
                // Takes up to count + 1 matches, so count 10 yields a list of at most 11 items.
                // The Where query is evaluated lazily, right here.
                foreach (var item in tempList.Take(count + 1))
                {
                    list.Add(item);
                }

                list.RaiseListChangedEvents = true;
                list.IsReadOnly = true;
            }

            return list;
        }

        protected static T Filter<T>(CPNameValueListBase<string, string> input, string pattern, int count)
            where T : CPNameValueListBase<string, string>, new()
        {
            if (input == null)
            {
                throw new ArgumentNullException();
            }

            T list = (T)input;
            if (pattern != null)
            {
                // Same prefix filtering as the Guid-keyed overload, applied to string keys.
                var tempList = input.Where(item => item.Value.StartsWith(pattern.TrimEnd('%'), StringComparison.OrdinalIgnoreCase));
                list = new T();
                list.RaiseListChangedEvents = false;
                list.IsReadOnly = false;
                foreach (var item in tempList.Take(count + 1))
                {
                    list.Add(item);
                }

                list.RaiseListChangedEvents = true;
                list.IsReadOnly = true;
            }

            return list;
        }

        protected override void DataPortal_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
            if (!ex.InnerException.GetType().BaseType.Equals(typeof(WarningException)))
            {
                ExceptionPolicy.HandleException(ex, "Business Object Policy");
            }

            base.DataPortal_OnDataPortalException(e, ex);
        }

        protected override void OnUnhandledAsyncException(Csla.Core.ErrorEventArgs error)
        {
            ExceptionPolicy.HandleException(error.Error, "Business Object Policy");
            base.OnUnhandledAsyncException(error);
        }

        public new bool IsReadOnly
        {
            get
            {
                return base.IsReadOnly;
            }

            set
            {
                base.IsReadOnly = value;
            }
        }
    }
}
