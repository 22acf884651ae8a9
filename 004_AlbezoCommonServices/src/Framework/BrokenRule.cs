/*
 * Describes one failed validation rule: its code, description, property names, rule name and
 * severity, plus a set of named extra attributes. Both constructors that take arguments store the
 * code as a string, so an int code of 42 becomes "42". Attributes can only be added through
 * AddAttribute, which by default skips empty names and default values.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.Rules;

namespace Albezo.CommonServices.Framework
{
    public class BrokenRule
    {
        /// <summary>
        /// Only AddAttribute writes here, and Attributes exposes it read-only. Adding a name that
        /// is already present overwrites the earlier value.
        /// </summary>
        private readonly Dictionary<string, object> _attributes
            = new Dictionary<string, object>();

        public BrokenRule(string description, string code, string property)
        {
            Property = property;
            Description = description;
            Code = code;
        }

        public BrokenRule(string description, int code, string property)
        {
            Property = property;
            Description = description;
            Code = code.ToString();
        }

        public BrokenRule()
        {
        }

        public IReadOnlyDictionary<string, object> Attributes => _attributes;

        public void AddAttribute<T>(
            string name,
            T value,
            bool includeDefaultValue = false)
        {
            // With includeDefaultValue false, a value of 0, false or null is dropped:
            // AddAttribute("Count", 0) adds nothing, while AddAttribute("Count", 0, true) stores
            // 0. A null or empty name is ignored in every case.
            if (!string.IsNullOrEmpty(name)
                && (includeDefaultValue || !EqualityComparer<T>.Default.Equals(value, default(T))))
            {
                _attributes[name] = value;
            }
        }

        public void AddAttributes<T>(
            IDictionary<string, T> values,
            bool includeDefaultValues = false)
        {
            // A null dictionary adds nothing instead of throwing.
            if (values == null)
            {
                return;
            }

            foreach (var value in values)
            {
                AddAttribute(value.Key, value.Value, includeDefaultValues);
            }
        }

        public string Code { get; set; }

        public string Description { get; set; }

        public string OriginProperty { get; set; }

        public string Property { get; set; }

        public string RuleName { get; set; }

        public RuleSeverity Severity { get; set; }
    }
}
