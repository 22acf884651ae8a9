// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: PropertyInfo<T> and the
// registry behind RegisterProperty (the lambda form, c => c.Name, and the
// typeof(X) + new PropertyInfo<T>("Name") form).
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.CompilerServices;
using Csla.Core;

namespace Csla
{
    /// <summary>
    /// Describes one managed property: its name, friendly name, type and default value.
    /// </summary>
    [Serializable]
    public class PropertyInfo<T> : IPropertyInfo
    {
        private readonly string _friendlyName;

        public PropertyInfo(string name)
            : this(name, null)
        {
        }

        public PropertyInfo(string name, string friendlyName)
        {
            Name = name;
            _friendlyName = friendlyName;
            // Strings start out empty rather than null.
            DefaultValue = typeof(T) == typeof(string) ? (T)(object)string.Empty : default(T);
        }

        public PropertyInfo(string name, T defaultValue)
            : this(name, null, defaultValue)
        {
        }

        public PropertyInfo(string name, string friendlyName, T defaultValue)
        {
            Name = name;
            _friendlyName = friendlyName;
            DefaultValue = defaultValue;
        }

        public string Name { get; private set; }

        /// <summary>The friendly name, or the property name when none was given.</summary>
        public string FriendlyName
        {
            get { return string.IsNullOrEmpty(_friendlyName) ? Name : _friendlyName; }
        }

        public Type Type
        {
            get { return typeof(T); }
        }

        public T DefaultValue { get; private set; }

        object IPropertyInfo.DefaultValue
        {
            get { return DefaultValue; }
        }

        public override string ToString()
        {
            return Name;
        }
    }
}

namespace Csla.Core.FieldManager
{
    /// <summary>
    /// The properties registered for each business object type.
    /// </summary>
    internal static class PropertyInfoManager
    {
        private static readonly Dictionary<Type, List<IPropertyInfo>> _registered = new Dictionary<Type, List<IPropertyInfo>>();
        private static readonly HashSet<Type> _initialized = new HashSet<Type>();
        private static readonly object _lock = new object();

        internal static PropertyInfo<P> Register<P>(Type objectType, PropertyInfo<P> info)
        {
            lock (_lock)
            {
                List<IPropertyInfo> list;
                if (!_registered.TryGetValue(objectType, out list))
                {
                    list = new List<IPropertyInfo>();
                    _registered.Add(objectType, list);
                }
                list.Add(info);
            }
            return info;
        }

        internal static PropertyInfo<P> Register<T, P>(LambdaExpression property, string friendlyName, bool hasDefault, P defaultValue)
        {
            string name = GetMemberName(property);
            var info = hasDefault ? new PropertyInfo<P>(name, friendlyName, defaultValue) : new PropertyInfo<P>(name, friendlyName);
            return Register(typeof(T), info);
        }

        /// <summary>
        /// The properties registered for the type and for its base types, base types first.
        /// </summary>
        internal static List<IPropertyInfo> GetRegisteredProperties(Type objectType)
        {
            EnsureStaticsInitialized(objectType);
            var chain = new List<Type>();
            for (var t = objectType; t != null; t = t.BaseType)
                chain.Insert(0, t);
            var result = new List<IPropertyInfo>();
            var names = new HashSet<string>();
            lock (_lock)
            {
                foreach (var t in chain)
                {
                    List<IPropertyInfo> list;
                    if (_registered.TryGetValue(t, out list))
                    {
                        foreach (var p in list)
                        {
                            if (names.Add(p.Name))
                                result.Add(p);
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Runs the static initializers of the type and its base types, where the
        /// RegisterProperty calls sit, so that the type's properties are all known.
        /// </summary>
        internal static void EnsureStaticsInitialized(Type objectType)
        {
            lock (_lock)
            {
                if (_initialized.Contains(objectType))
                    return;
            }
            for (var t = objectType; t != null && t != typeof(object); t = t.BaseType)
            {
                if (!t.ContainsGenericParameters)
                    RuntimeHelpers.RunClassConstructor(t.TypeHandle);
            }
            lock (_lock)
            {
                _initialized.Add(objectType);
            }
        }

        internal static string GetMemberName(LambdaExpression expression)
        {
            Expression body = expression.Body;
            while (body is UnaryExpression)
                body = ((UnaryExpression)body).Operand;
            var member = body as MemberExpression;
            if (member == null)
                throw new ArgumentException("The expression must name a property: " + expression);
            return member.Member.Name;
        }
    }
}
