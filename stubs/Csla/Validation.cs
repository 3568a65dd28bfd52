// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// Csla.Validation: rule arguments and handlers, per-object rule lists, broken rules, CommonRules.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using Csla.Core;
using Microsoft.VisualBasic.CompilerServices;

namespace Csla.Validation
{
    public enum RuleSeverity { Error, Warning, Information }

    public delegate bool RuleHandler(object target, RuleArgs e);

    public delegate bool RuleHandler<T, R>(T target, R e) where R : RuleArgs;

    /// <summary>Arguments handed to a rule: the property it checks and what the rule reports back.</summary>
    public class RuleArgs
    {
        private string _friendlyName;

        public RuleArgs(string propertyName) { PropertyName = propertyName; }

        public RuleArgs(string propertyName, string friendlyName) : this(propertyName) { _friendlyName = friendlyName; }

        public RuleArgs(IPropertyInfo propertyInfo) : this(propertyInfo.Name, propertyInfo.FriendlyName) { }

        public RuleArgs(string propertyName, RuleSeverity severity) : this(propertyName) { Severity = severity; }

        public RuleArgs(IPropertyInfo propertyInfo, RuleSeverity severity) : this(propertyInfo) { Severity = severity; }

        public string PropertyName { get; }

        public string PropertyFriendlyName
        {
            get { return string.IsNullOrEmpty(_friendlyName) ? PropertyName : _friendlyName; }
            set { _friendlyName = value; }
        }

        public string Description { get; set; }

        public RuleSeverity Severity { get; set; } = RuleSeverity.Error;

        /// <summary>Set by a rule to skip the property's remaining rules on this run.</summary>
        public bool StopProcessing { get; set; }

        public static string GetPropertyName(RuleArgs e) { return e.PropertyFriendlyName; }

        public override string ToString() { return PropertyName; }
    }

    /// <summary>A rule as added to an object's rules: its name, arguments and priority.</summary>
    public interface IRuleMethod
    {
        string RuleName { get; }
        RuleArgs RuleArgs { get; }
        int Priority { get; }
    }

    [Serializable]
    public class BrokenRule
    {
        [NonSerialized] private readonly IRuleMethod _rule;

        internal BrokenRule(string ruleName, string description, string property, RuleSeverity severity, IRuleMethod rule = null)
        {
            RuleName = ruleName;
            Description = description;
            Property = property;
            Severity = severity;
            _rule = rule;
        }

        /// <summary>The rule that broke (Nothing after the object was copied).</summary>
        public IRuleMethod Rule { get { return _rule; } }

        public string RuleName { get; }
        public string Description { get; }
        public string Property { get; }
        public RuleSeverity Severity { get; }

        public override string ToString() { return Description; }
    }

    [Serializable]
    public class BrokenRulesCollection : ReadOnlyCollection<BrokenRule>
    {
        public BrokenRulesCollection() : base(new List<BrokenRule>()) { }

        public int ErrorCount { get { return this.Count(r => r.Severity == RuleSeverity.Error); } }
        public int WarningCount { get { return this.Count(r => r.Severity == RuleSeverity.Warning); } }

        public BrokenRule GetFirstBrokenRule(string property) { return this.FirstOrDefault(r => r.Property == property && r.Severity == RuleSeverity.Error); }

        public BrokenRule GetFirstBrokenRule(IPropertyInfo property) { return GetFirstBrokenRule(property.Name); }

        public string[] ToArray() { return this.Select(r => r.Description).ToArray(); }

        public override string ToString() { return string.Join(Environment.NewLine, ToArray()); }

        internal void Set(string ruleName, string description, string property, RuleSeverity severity, IRuleMethod rule = null)
        {
            Remove(ruleName);
            Items.Add(new BrokenRule(ruleName, description, property, severity, rule));
        }

        internal void Remove(string ruleName)
        {
            for (int i = Items.Count - 1; i >= 0; i--)
                if (Items[i].RuleName == ruleName) Items.RemoveAt(i);
        }

        internal void Clear() { Items.Clear(); }
    }

    /// <summary>A rule failure the caller chose to raise as an exception.</summary>
    [Serializable]
    public class ValidationException : Exception
    {
        public ValidationException() { }
        public ValidationException(string message) : base(message) { }
        public ValidationException(string message, Exception innerException) : base(message, innerException) { }
    }

    /// <summary>The rules of one business object: added by AddBusinessRules, run on change and on CheckRules.</summary>
    public class ValidationRules
    {
        private sealed class Rule : IRuleMethod
        {
            public string Name;
            public Func<object, RuleArgs, bool> Invoke;
            public RuleArgs Args;
            public int Priority;
            public int Order;

            string IRuleMethod.RuleName { get { return Name; } }
            RuleArgs IRuleMethod.RuleArgs { get { return Args; } }
            int IRuleMethod.Priority { get { return Priority; } }
        }

        private readonly object _target;
        private readonly List<Rule> _rules = new List<Rule>();
        private readonly Dictionary<string, List<string>> _dependencies = new Dictionary<string, List<string>>();
        private readonly BrokenRulesCollection _broken;

        internal ValidationRules(object target, BrokenRulesCollection broken)
        {
            _target = target;
            _broken = broken;
        }

        /// <summary>Once an Error rule breaks, rules of a higher priority than this are skipped.</summary>
        private const int ProcessThroughPriority = 0;

        private void Add(Delegate handler, Func<object, RuleArgs, bool> invoke, RuleArgs args, int priority)
        {
            Add(handler.Method.Name, invoke, args, priority);
        }

        internal void Add(string ruleName, Func<object, RuleArgs, bool> invoke, RuleArgs args, int priority)
        {
            var name = string.Format("rule://{0}/{1}", ruleName, args.PropertyName);
            _rules.Add(new Rule { Name = name, Invoke = invoke, Args = args, Priority = priority, Order = _rules.Count });
        }

        public void AddRule(RuleHandler handler, string propertyName) { AddRule(handler, new RuleArgs(propertyName), 0); }
        public void AddRule(RuleHandler handler, string propertyName, int priority) { AddRule(handler, new RuleArgs(propertyName), priority); }
        public void AddRule(RuleHandler handler, IPropertyInfo propertyInfo) { AddRule(handler, new RuleArgs(propertyInfo), 0); }
        public void AddRule(RuleHandler handler, IPropertyInfo propertyInfo, int priority) { AddRule(handler, new RuleArgs(propertyInfo), priority); }
        public void AddRule(RuleHandler handler, RuleArgs args) { AddRule(handler, args, 0); }
        public void AddRule(RuleHandler handler, RuleArgs args, int priority) { Add(handler, (t, e) => handler(t, e), args, priority); }

        public void AddRule<T>(RuleHandler<T, RuleArgs> handler, string propertyName) { AddRule(handler, new RuleArgs(propertyName), 0); }
        public void AddRule<T>(RuleHandler<T, RuleArgs> handler, string propertyName, int priority) { AddRule(handler, new RuleArgs(propertyName), priority); }
        public void AddRule<T>(RuleHandler<T, RuleArgs> handler, IPropertyInfo propertyInfo) { AddRule(handler, new RuleArgs(propertyInfo), 0); }
        public void AddRule<T>(RuleHandler<T, RuleArgs> handler, IPropertyInfo propertyInfo, int priority) { AddRule(handler, new RuleArgs(propertyInfo), priority); }
        public void AddRule<T>(RuleHandler<T, RuleArgs> handler, RuleArgs args) { AddRule(handler, args, 0); }
        public void AddRule<T>(RuleHandler<T, RuleArgs> handler, RuleArgs args, int priority) { Add(handler, (t, e) => handler((T)t, e), args, priority); }

        public void AddRule<R>(RuleHandler<object, R> handler, R args) where R : RuleArgs { AddRule(handler, args, 0); }
        public void AddRule<R>(RuleHandler<object, R> handler, R args, int priority) where R : RuleArgs { Add(handler, (t, e) => handler(t, (R)e), args, priority); }

        public void AddRule<T, R>(RuleHandler<T, R> handler, R args) where R : RuleArgs { AddRule(handler, args, 0); }
        public void AddRule<T, R>(RuleHandler<T, R> handler, R args, int priority) where R : RuleArgs { Add(handler, (t, e) => handler((T)t, (R)e), args, priority); }

        /// <summary>Checking the first property's rules also checks the dependent property's rules.</summary>
        public void AddDependentProperty(object propertyName, object dependentPropertyName, bool isBidirectional = false)
        {
            var from = NameOf(propertyName);
            var to = NameOf(dependentPropertyName);
            AddDependency(from, to);
            if (isBidirectional) AddDependency(to, from);
        }

        private void AddDependency(string from, string to)
        {
            List<string> list;
            if (!_dependencies.TryGetValue(from, out list)) _dependencies[from] = list = new List<string>();
            if (!list.Contains(to)) list.Add(to);
        }

        private static string NameOf(object property)
        {
            var info = property as IPropertyInfo;
            return info != null ? info.Name : Convert.ToString(property);
        }

        /// <summary>Runs the rules of every property.</summary>
        public void CheckRules()
        {
            foreach (var property in _rules.Select(r => r.Args.PropertyName).Distinct().ToList()) Run(property);
        }

        /// <summary>Runs the property's rules and then those of its dependent properties; returns the properties checked.</summary>
        public string[] CheckRules(string propertyName)
        {
            var checkedNames = new List<string> { propertyName };
            Run(propertyName);
            List<string> dependents;
            if (_dependencies.TryGetValue(propertyName, out dependents))
                foreach (var dependent in dependents.ToList())
                    if (!checkedNames.Contains(dependent))
                    {
                        checkedNames.Add(dependent);
                        Run(dependent);
                    }
            return checkedNames.ToArray();
        }

        public string[] CheckRules(IPropertyInfo propertyInfo) { return CheckRules(propertyInfo.Name); }

        private void Run(string propertyName)
        {
            var rules = _rules.Where(r => r.Args.PropertyName == propertyName).OrderBy(r => r.Priority).ThenBy(r => r.Order).ToList();
            bool errorBroken = false, stopped = false;
            foreach (var rule in rules)
            {
                if (stopped || (errorBroken && rule.Priority > ProcessThroughPriority))
                {
                    stopped = true;
                    _broken.Remove(rule.Name);
                    continue;
                }
                bool ok;
                try
                {
                    ok = rule.Invoke(_target, rule.Args);
                }
                catch (Exception ex)
                {
                    throw new ValidationException(string.Format("{0} rule failed ({1})", rule.Name, ex.Message), ex);
                }
                if (ok) _broken.Remove(rule.Name);
                else
                {
                    _broken.Set(rule.Name, rule.Args.Description, rule.Args.PropertyName, rule.Args.Severity, rule);
                    if (rule.Args.Severity == RuleSeverity.Error) errorBroken = true;
                }
                if (rule.Args.StopProcessing)
                {
                    rule.Args.StopProcessing = false;
                    stopped = true;
                }
            }
        }

        public BrokenRulesCollection GetBrokenRules() { return _broken; }

        public bool IsValid { get { return _broken.ErrorCount == 0; } }
    }

    /// <summary>The rules of a business object of type T: handlers may take the target as T.</summary>
    public class ValidationRules<T> : ValidationRules
    {
        internal ValidationRules(object target, BrokenRulesCollection broken) : base(target, broken) { }

        public void AddRule(RuleHandler<T, RuleArgs> handler, string propertyName) { AddRule<T>(handler, propertyName); }
        public void AddRule(RuleHandler<T, RuleArgs> handler, string propertyName, int priority) { AddRule<T>(handler, propertyName, priority); }
        public void AddRule(RuleHandler<T, RuleArgs> handler, IPropertyInfo propertyInfo) { AddRule<T>(handler, propertyInfo); }
        public void AddRule(RuleHandler<T, RuleArgs> handler, IPropertyInfo propertyInfo, int priority) { AddRule<T>(handler, propertyInfo, priority); }
        public void AddRule(RuleHandler<T, RuleArgs> handler, RuleArgs args) { AddRule<T>(handler, args); }
        public void AddRule(RuleHandler<T, RuleArgs> handler, RuleArgs args, int priority) { AddRule<T>(handler, args, priority); }
        public void AddRule<R>(RuleHandler<T, R> handler, R args) where R : RuleArgs { AddRule<T, R>(handler, args); }
        public void AddRule<R>(RuleHandler<T, R> handler, R args, int priority) where R : RuleArgs { AddRule<T, R>(handler, args, priority); }
    }
}

namespace Csla.Validation.CommonRules
{
    public class MaxLengthRuleArgs : RuleArgs
    {
        public MaxLengthRuleArgs(string propertyName, int maxLength) : base(propertyName) { MaxLength = maxLength; }
        public MaxLengthRuleArgs(IPropertyInfo propertyInfo, int maxLength) : base(propertyInfo) { MaxLength = maxLength; }
        public int MaxLength { get; }
    }

    public class RegExRuleArgs : RuleArgs
    {
        public RegExRuleArgs(string propertyName, string regex) : base(propertyName) { RegEx = new Regex(regex); }
        public RegExRuleArgs(IPropertyInfo propertyInfo, string regex) : base(propertyInfo) { RegEx = new Regex(regex); }
        public RegExRuleArgs(string propertyName, Regex regex) : base(propertyName) { RegEx = regex; }
        public Regex RegEx { get; }
    }

    public class IntegerMinValueRuleArgs : RuleArgs
    {
        public IntegerMinValueRuleArgs(string propertyName, int minValue) : base(propertyName) { MinValue = minValue; }
        public IntegerMinValueRuleArgs(IPropertyInfo propertyInfo, int minValue) : base(propertyInfo) { MinValue = minValue; }
        public int MinValue { get; }
    }

    /// <summary>Ready-made rules that read the property by name from the target. A VB module, so its rules
    /// are reached as Csla.Validation.CommonRules.X while the platform's own CommonRules class keeps its name.</summary>
    [StandardModule]
    public static class CommonRulesModule
    {
        private static object Value(object target, RuleArgs e) { return Utilities.CallByName(target, e.PropertyName, CallType.Get); }

        public static bool StringRequired(object target, RuleArgs e)
        {
            if (string.IsNullOrEmpty(Convert.ToString(Value(target, e))))
            {
                e.Description = string.Format("{0} required", e.PropertyFriendlyName);
                return false;
            }
            return true;
        }

        public static bool StringMaxLength(object target, RuleArgs e)
        {
            var max = ((MaxLengthRuleArgs)e).MaxLength;
            var value = Convert.ToString(Value(target, e)) ?? "";
            if (value.Length > max)
            {
                e.Description = string.Format("{0} can not exceed {1} characters", e.PropertyFriendlyName, max);
                return false;
            }
            return true;
        }

        public static bool RegExMatch(object target, RuleArgs e)
        {
            var value = Convert.ToString(Value(target, e)) ?? "";
            if (!((RegExRuleArgs)e).RegEx.IsMatch(value))
            {
                e.Description = string.Format("{0} does not match regular expression", e.PropertyFriendlyName);
                return false;
            }
            return true;
        }

        public static bool IntegerMinValue(object target, RuleArgs e)
        {
            var min = ((IntegerMinValueRuleArgs)e).MinValue;
            if (Convert.ToInt32(Value(target, e)) < min)
            {
                e.Description = string.Format("{0} can not be less than {1}", e.PropertyFriendlyName, min);
                return false;
            }
            return true;
        }
    }
}
