// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the rule types the suite
// derives from and calls (IBusinessRule, BusinessRule with PrimaryProperty, InputProperties,
// AffectedProperties, RuleUri, Priority and IsAsync; IRuleContext / RuleContext with Target,
// InputPropertyValues and the Add*Result methods; RuleSeverity; CommonRules.Dependency;
// ValidationException).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;
using Csla.Core;

namespace Csla.Rules
{
    /// <summary>How serious a broken rule is.</summary>
    public enum RuleSeverity
    {
        Error,
        Warning,
        Information,
        Success
    }

    /// <summary>A business rule attached to a property (or to the object when it has no primary property).</summary>
    public interface IBusinessRule
    {
        IPropertyInfo PrimaryProperty { get; }
        List<IPropertyInfo> AffectedProperties { get; }
        List<IPropertyInfo> InputProperties { get; }
        string RuleName { get; }
        int Priority { get; }
        bool IsAsync { get; }
        void Execute(IRuleContext context);
    }

    /// <summary>What a rule sees while it runs and where it reports its results.</summary>
    public interface IRuleContext
    {
        object Target { get; }
        IBusinessRule Rule { get; }
        Dictionary<IPropertyInfo, object> InputPropertyValues { get; }
        void AddErrorResult(string description);
        void AddErrorResult(IPropertyInfo property, string description);
        void AddWarningResult(string description);
        void AddWarningResult(IPropertyInfo property, string description);
        void AddInformationResult(string description);
        void AddInformationResult(IPropertyInfo property, string description);
        void AddOutValue(IPropertyInfo property, object value);
        void Complete();
    }

    /// <summary>
    /// Base of the suite's rules: override Execute and report through the context.
    /// </summary>
    public abstract class BusinessRule : IBusinessRule
    {
        private IPropertyInfo _primaryProperty;

        protected BusinessRule()
            : this(null)
        {
        }

        protected BusinessRule(IPropertyInfo primaryProperty)
        {
            InputProperties = new List<IPropertyInfo>();
            AffectedProperties = new List<IPropertyInfo>();
            PrimaryProperty = primaryProperty;
        }

        /// <summary>The property the rule belongs to; null for an object rule.</summary>
        public virtual IPropertyInfo PrimaryProperty
        {
            get { return _primaryProperty; }
            set
            {
                if (_primaryProperty != null)
                    AffectedProperties.Remove(_primaryProperty);
                _primaryProperty = value;
                if (value != null && !AffectedProperties.Contains(value))
                    AffectedProperties.Insert(0, value);
                RuleUri = new RuleUri(this, value);
            }
        }

        /// <summary>Properties whose state is refreshed, and whose rules run, after this rule.</summary>
        public List<IPropertyInfo> AffectedProperties { get; private set; }

        /// <summary>Properties whose values are handed to the rule in InputPropertyValues.</summary>
        public List<IPropertyInfo> InputProperties { get; protected set; }

        /// <summary>Rules run in ascending priority.</summary>
        public int Priority { get; set; }

        public bool IsAsync { get; protected set; }

        /// <summary>The rule's identity, e.g. rule://namespace.rulename/Property?Key=Value.</summary>
        protected RuleUri RuleUri { get; set; }

        public string RuleName
        {
            get { return RuleUri.ToString(); }
        }

        protected virtual void Execute(IRuleContext context)
        {
        }

        /// <summary>Reads a managed property of the object, bypassing authorization.</summary>
        protected object ReadProperty(object obj, IPropertyInfo propertyInfo)
        {
            return ((ManagedObjectBase)obj).ReadPropertyInternal(propertyInfo);
        }

        /// <summary>Stores a managed property of the object without running its rules.</summary>
        protected void LoadProperty(object obj, IPropertyInfo propertyInfo, object newValue)
        {
            ((ManagedObjectBase)obj).LoadPropertyInternal(propertyInfo, newValue);
        }

        void IBusinessRule.Execute(IRuleContext context)
        {
            Execute(context);
        }
    }

    /// <summary>
    /// The rule's identity as a URI: the rule type as host, the property as path and the rule's
    /// settings as query parameters.
    /// </summary>
    [Serializable]
    public class RuleUri
    {
        private readonly string _typeName;
        private readonly string _propertyName;
        private readonly List<KeyValuePair<string, string>> _query = new List<KeyValuePair<string, string>>();

        public RuleUri(IBusinessRule rule, IPropertyInfo property)
            : this(GetTypeName(rule.GetType()), property == null ? null : property.Name)
        {
        }

        public RuleUri(string typeName, string propertyName)
        {
            _typeName = typeName;
            _propertyName = string.IsNullOrEmpty(propertyName) ? "(object)" : propertyName;
        }

        /// <summary>Sets a query parameter, replacing an earlier value of the same key.</summary>
        public void AddQueryParameter(string key, string value)
        {
            var index = _query.FindIndex(kv => kv.Key == key);
            var entry = new KeyValuePair<string, string>(key, value ?? string.Empty);
            if (index >= 0)
                _query[index] = entry;
            else
                _query.Add(entry);
        }

        public string RuleTypeName
        {
            get { return _typeName; }
        }

        public string PropertyName
        {
            get { return _propertyName; }
        }

        public override string ToString()
        {
            var text = new StringBuilder("rule://").Append(_typeName).Append('/').Append(Uri.EscapeDataString(_propertyName));
            for (int i = 0; i < _query.Count; i++)
            {
                text.Append(i == 0 ? '?' : '&')
                    .Append(Uri.EscapeDataString(_query[i].Key)).Append('=')
                    .Append(Uri.EscapeDataString(_query[i].Value));
            }
            return text.ToString();
        }

        private static string GetTypeName(Type type)
        {
            var name = new StringBuilder();
            var fullName = type.IsGenericType ? type.GetGenericTypeDefinition().FullName : type.FullName;
            fullName = fullName ?? type.Name;
            foreach (var c in fullName.ToLowerInvariant())
                name.Append(char.IsLetterOrDigit(c) && c < 128 || c == '.' ? c : '-');
            if (type.IsGenericType)
            {
                foreach (var argument in type.GetGenericArguments())
                    name.Append('-').Append(GetTypeName(argument));
            }
            return name.ToString();
        }
    }

    /// <summary>One result reported by a rule.</summary>
    internal class RuleResult
    {
        public IPropertyInfo Property;
        public string Description;
        public RuleSeverity Severity;
    }

    /// <summary>
    /// The context handed to a rule's Execute.
    /// </summary>
    public class RuleContext : IRuleContext
    {
        private readonly List<RuleResult> _results = new List<RuleResult>();
        private readonly Dictionary<IPropertyInfo, object> _outValues = new Dictionary<IPropertyInfo, object>();
        private readonly Action<RuleContext> _completeHandler;

        internal RuleContext(object target, IBusinessRule rule, Dictionary<IPropertyInfo, object> inputPropertyValues, Action<RuleContext> completeHandler)
        {
            Target = target;
            Rule = rule;
            InputPropertyValues = inputPropertyValues;
            _completeHandler = completeHandler;
        }

        public object Target { get; private set; }

        public IBusinessRule Rule { get; private set; }

        public Dictionary<IPropertyInfo, object> InputPropertyValues { get; private set; }

        internal List<RuleResult> Results
        {
            get { return _results; }
        }

        internal Dictionary<IPropertyInfo, object> OutValues
        {
            get { return _outValues; }
        }

        internal bool IsComplete { get; private set; }

        public void AddErrorResult(string description)
        {
            AddResult(Rule.PrimaryProperty, description, RuleSeverity.Error);
        }

        public void AddErrorResult(IPropertyInfo property, string description)
        {
            AddResult(property, description, RuleSeverity.Error);
        }

        public void AddWarningResult(string description)
        {
            AddResult(Rule.PrimaryProperty, description, RuleSeverity.Warning);
        }

        public void AddWarningResult(IPropertyInfo property, string description)
        {
            AddResult(property, description, RuleSeverity.Warning);
        }

        public void AddInformationResult(string description)
        {
            AddResult(Rule.PrimaryProperty, description, RuleSeverity.Information);
        }

        public void AddInformationResult(IPropertyInfo property, string description)
        {
            AddResult(property, description, RuleSeverity.Information);
        }

        /// <summary>A value the rule wants stored into a property once it completes.</summary>
        public void AddOutValue(IPropertyInfo property, object value)
        {
            _outValues[property] = value;
        }

        /// <summary>Ends the rule; its results are applied to the object.</summary>
        public void Complete()
        {
            if (IsComplete)
                return;
            IsComplete = true;
            _completeHandler(this);
        }

        private void AddResult(IPropertyInfo property, string description, RuleSeverity severity)
        {
            _results.Add(new RuleResult { Property = property, Description = description, Severity = severity });
        }
    }

    /// <summary>Raised when an object that breaks its rules is saved.</summary>
    [Serializable]
    public class ValidationException : Exception
    {
        public ValidationException()
        {
        }

        public ValidationException(string message)
            : base(message)
        {
        }

        public ValidationException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        protected ValidationException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}

namespace Csla.Rules.CommonRules
{
    /// <summary>
    /// Makes the rules of the dependent properties run whenever the primary property changes.
    /// </summary>
    public class Dependency : BusinessRule
    {
        public Dependency(IPropertyInfo primaryProperty, params IPropertyInfo[] dependencyProperty)
            : base(primaryProperty)
        {
            AffectedProperties.AddRange(dependencyProperty);
        }
    }
}
