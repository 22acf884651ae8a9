// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the rules engine of an
// editable object (BusinessRules.AddRule / CheckRules / CheckObjectRules / SuppressRuleChecking /
// RuleSet) and its results (BrokenRulesCollection, BrokenRule).
// Rules are kept per object type and rule set; AddBusinessRules runs once per type. The broken
// rules of an object are held in the private field "_brokenRules", which the suite's
// CPBusinessBase clears by reflection.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using Csla.Core;

namespace Csla.Rules
{
    /// <summary>What the rules engine needs from the object it checks.</summary>
    internal interface IRulesHost
    {
        void AddBusinessRules();
        void RuleCheckComplete(string propertyName);
        object ReadProperty(IPropertyInfo property);
        void LoadProperty(IPropertyInfo property, object value);
    }

    /// <summary>The rules of one object type in one rule set.</summary>
    internal class TypeRules
    {
        public readonly List<IBusinessRule> Rules = new List<IBusinessRule>();
        public bool Initialized;
        public bool Initializing;

        public IBusinessRule[] Snapshot()
        {
            lock (Rules)
                return Rules.ToArray();
        }

        private static readonly Dictionary<Tuple<Type, string>, TypeRules> _all = new Dictionary<Tuple<Type, string>, TypeRules>();
        private static readonly ConditionalWeakTable<IBusinessRule, object> _ids = new ConditionalWeakTable<IBusinessRule, object>();
        private static int _lastId;

        public static TypeRules Get(Type type, string ruleSet)
        {
            lock (_all)
            {
                TypeRules rules;
                var key = Tuple.Create(type, ruleSet);
                if (!_all.TryGetValue(key, out rules))
                {
                    rules = new TypeRules();
                    _all.Add(key, rules);
                }
                return rules;
            }
        }

        /// <summary>A number that tells rule instances apart (their URI can change while they run).</summary>
        public static int GetRuleId(IBusinessRule rule)
        {
            return (int)_ids.GetValue(rule, r => System.Threading.Interlocked.Increment(ref _lastId));
        }
    }

    /// <summary>
    /// The rules engine of one business object.
    /// </summary>
    [Serializable]
    public class BusinessRules
    {
        private const string DefaultRuleSet = "default";

        private readonly object _target;
        private BrokenRulesCollection _brokenRules;
        private bool _suppressRuleChecking;
        private string _ruleSet = DefaultRuleSet;

        [NonSerialized]
        private TypeRules _typeRules;

        internal BusinessRules(object target)
        {
            _target = target;
        }

        /// <summary>When true, CheckRules runs no rule.</summary>
        public bool SuppressRuleChecking
        {
            get { return _suppressRuleChecking; }
            set { _suppressRuleChecking = value; }
        }

        /// <summary>The rule set that CheckRules runs and AddRule adds to ("default" unless changed).</summary>
        public string RuleSet
        {
            get { return _ruleSet; }
            set
            {
                _ruleSet = string.IsNullOrEmpty(value) ? DefaultRuleSet : value;
                _typeRules = null;
                EnsureTypeRules();
            }
        }

        private BrokenRulesCollection BrokenRules
        {
            get { return _brokenRules ?? (_brokenRules = new BrokenRulesCollection()); }
        }

        private TypeRules TypeRules
        {
            get
            {
                if (_typeRules == null)
                    EnsureTypeRules();
                return _typeRules;
            }
        }

        /// <summary>
        /// Loads the rules of the object's type and rule set, calling the object's
        /// AddBusinessRules the first time.
        /// </summary>
        internal void EnsureTypeRules()
        {
            var rules = TypeRules.Get(_target.GetType(), _ruleSet);
            _typeRules = rules;
            if (rules.Initialized)
                return;
            lock (rules)
            {
                if (rules.Initialized || rules.Initializing)
                    return;
                rules.Initializing = true;
                try
                {
                    ((IRulesHost)_target).AddBusinessRules();
                    rules.Initialized = true;
                }
                catch
                {
                    lock (rules.Rules)
                        rules.Rules.Clear();
                    throw;
                }
                finally
                {
                    rules.Initializing = false;
                }
            }
        }

        /// <summary>Adds a rule to the current rule set of the object's type.</summary>
        public void AddRule(IBusinessRule rule)
        {
            var rules = TypeRules;
            lock (rules.Rules)
                rules.Rules.Add(rule);
        }

        /// <summary>Adds a rule to the named rule set of the object's type.</summary>
        public void AddRule(IBusinessRule rule, string ruleSet)
        {
            var rules = TypeRules.Get(_target.GetType(), string.IsNullOrEmpty(ruleSet) ? DefaultRuleSet : ruleSet);
            lock (rules.Rules)
                rules.Rules.Add(rule);
        }

        /// <summary>The rules broken on the object.</summary>
        public BrokenRulesCollection GetBrokenRules()
        {
            return BrokenRules;
        }

        internal bool IsValid
        {
            get { return _brokenRules == null || _brokenRules.ErrorCount == 0; }
        }

        /// <summary>
        /// Runs every rule of the current rule set (property rules, then object rules) and
        /// returns the names of the properties they affect.
        /// </summary>
        public List<string> CheckRules()
        {
            var affected = new List<string>();
            if (_suppressRuleChecking)
                return affected;
            BrokenRules.Clear();
            var rules = TypeRules.Snapshot();
            foreach (var group in rules.Where(r => r.PrimaryProperty != null).GroupBy(r => r.PrimaryProperty.Name))
                RunRules(group, affected);
            RunRules(rules.Where(r => r.PrimaryProperty == null), affected);
            Notify(affected);
            return affected;
        }

        /// <summary>
        /// Runs the rules of one property, then the rules of the properties they affect, and
        /// returns the names of the affected properties.
        /// </summary>
        public List<string> CheckRules(IPropertyInfo property)
        {
            var affected = CheckRulesForChange(property);
            Notify(affected);
            return affected;
        }

        /// <summary>Runs the object rules (rules without a primary property).</summary>
        public List<string> CheckObjectRules()
        {
            var affected = new List<string>();
            if (_suppressRuleChecking)
                return affected;
            RunRules(TypeRules.Snapshot().Where(r => r.PrimaryProperty == null), affected);
            Notify(affected);
            return affected;
        }

        internal List<string> CheckRulesForChange(IPropertyInfo property)
        {
            var affected = new List<string>();
            if (_suppressRuleChecking)
                return affected;
            affected.Add(property.Name);
            var rules = TypeRules.Snapshot();
            var ran = RunRules(rules.Where(r => r.PrimaryProperty != null && r.PrimaryProperty.Name == property.Name), affected);
            // The rules of the properties these rules affect run once as well (that is what
            // CommonRules.Dependency is for).
            var others = ran.SelectMany(r => r.AffectedProperties).Where(p => p != null && p.Name != property.Name)
                .GroupBy(p => p.Name).Select(g => g.First()).ToList();
            foreach (var other in others)
                RunRules(rules.Where(r => r.PrimaryProperty != null && r.PrimaryProperty.Name == other.Name), affected);
            return affected;
        }

        private void Notify(List<string> affected)
        {
            var host = _target as IRulesHost;
            foreach (var name in affected.Distinct().ToList())
                host.RuleCheckComplete(name);
        }

        /// <summary>
        /// Runs the rules in ascending priority. Rules of a priority above zero are skipped once a
        /// rule has reported an error.
        /// </summary>
        private List<IBusinessRule> RunRules(IEnumerable<IBusinessRule> rules, List<string> affected)
        {
            var ran = new List<IBusinessRule>();
            bool broken = false;
            foreach (var rule in rules.OrderBy(r => r.Priority))
            {
                if (broken && rule.Priority > 0)
                    continue;
                ran.Add(rule);
                var context = RunRule(rule);
                if (context.Results.Any(r => r.Severity == RuleSeverity.Error))
                    broken = true;
                foreach (var p in rule.AffectedProperties)
                {
                    if (p != null && !affected.Contains(p.Name))
                        affected.Add(p.Name);
                }
            }
            return ran;
        }

        private RuleContext RunRule(IBusinessRule rule)
        {
            var host = (IRulesHost)_target;
            var inputs = new Dictionary<IPropertyInfo, object>();
            if (rule.InputProperties != null)
            {
                foreach (var p in rule.InputProperties)
                {
                    if (p != null && !inputs.ContainsKey(p))
                        inputs.Add(p, host.ReadProperty(p));
                }
            }
            var context = new RuleContext(_target, rule, inputs, ApplyResults);
            try
            {
                rule.Execute(context);
            }
            catch (Exception ex)
            {
                context.AddErrorResult(string.Format("{0}:{1}", rule.RuleName, ex.Message));
            }
            if (!rule.IsAsync)
                context.Complete();
            return context;
        }

        /// <summary>Replaces the rule's earlier broken rules with its new results and stores its out values.</summary>
        private void ApplyResults(RuleContext context)
        {
            var rule = context.Rule;
            int ruleId = TypeRules.GetRuleId(rule);
            var broken = BrokenRules;
            for (int i = broken.Count - 1; i >= 0; i--)
            {
                if (broken[i].RuleId == ruleId)
                    broken.RemoveAt(i);
            }
            foreach (var result in context.Results)
            {
                broken.Add(new BrokenRule
                {
                    RuleName = rule.RuleName,
                    Description = result.Description,
                    Property = result.Property == null ? null : result.Property.Name,
                    Severity = result.Severity,
                    OriginProperty = rule.PrimaryProperty == null ? null : rule.PrimaryProperty.Name,
                    RuleId = ruleId
                });
            }
            var host = (IRulesHost)_target;
            foreach (var outValue in context.OutValues)
                host.LoadProperty(outValue.Key, outValue.Value);
        }
    }

    /// <summary>One broken rule of an object.</summary>
    [Serializable]
    public class BrokenRule
    {
        public string RuleName { get; internal set; }
        public string Description { get; internal set; }
        public string Property { get; internal set; }
        public RuleSeverity Severity { get; internal set; }
        public string OriginProperty { get; internal set; }
        internal int RuleId { get; set; }

        public override string ToString()
        {
            return Description;
        }
    }

    /// <summary>
    /// The broken rules of an object (or, when built by the caller, of an object graph).
    /// </summary>
    [Serializable]
    public class BrokenRulesCollection : Collection<BrokenRule>
    {
        public int ErrorCount
        {
            get { return this.Count(r => r.Severity == RuleSeverity.Error); }
        }

        public int WarningCount
        {
            get { return this.Count(r => r.Severity == RuleSeverity.Warning); }
        }

        public int InformationCount
        {
            get { return this.Count(r => r.Severity == RuleSeverity.Information); }
        }

        /// <summary>The first broken rule of the property, or null.</summary>
        public BrokenRule GetFirstBrokenRule(IPropertyInfo property)
        {
            return this.FirstOrDefault(r => r.Property == property.Name);
        }

        /// <summary>The descriptions of the broken rules, one a line.</summary>
        public override string ToString()
        {
            return string.Join(Environment.NewLine, this.Select(r => r.Description));
        }
    }
}
