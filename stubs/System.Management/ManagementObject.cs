// Stand-in written for this project for WMI (System.Management), which Mono does not implement; not the
// vendor's code. Searches run "SELECT <properties> FROM <class>" against the classes of the scope's namespace:
// those that LocalMachine.cs reads from this machine, which have no methods, or the site server's of SiteServer.cs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ManagementBaseObject
    {
        private readonly Dictionary<string, object> _properties;

        internal ManagementBaseObject(string className, ManagementScope scope, Dictionary<string, object> properties)
        {
            ClassName = className;
            Scope = scope;
            _properties = new Dictionary<string, object>(properties, StringComparer.OrdinalIgnoreCase);
        }

        internal string ClassName { get; }

        internal ManagementScope Scope { get; }

        public object this[string propertyName]
        {
            get => GetPropertyValue(propertyName);
            set => _properties[propertyName] = value;
        }

        public PropertyDataCollection Properties => new PropertyDataCollection(this);

        public object GetPropertyValue(string propertyName)
        {
            if (!_properties.TryGetValue(propertyName, out object value))
                throw new ManagementException("Not found: " + ClassName + "." + propertyName);
            return value;
        }
    }

    public class ManagementObject : ManagementBaseObject
    {
        internal ManagementObject(string className, ManagementScope scope, Dictionary<string, object> properties)
            : base(className, scope, properties)
        {
        }

        public ManagementBaseObject GetMethodParameters(string methodName)
        {
            CheckMethod(methodName);
            return new ManagementBaseObject(ClassName, Scope, new Dictionary<string, object>());
        }

        public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options)
        {
            CheckMethod(methodName);
            return new ManagementBaseObject(ClassName, Scope, Scope.Invoke(methodName, inParameters));
        }

        public object InvokeMethod(string methodName, object[] args)
        {
            throw NoMethod(methodName);
        }

        private void CheckMethod(string methodName)
        {
            Scope.EnsureConnected();
            if (!Scope.IsSiteServer || !SiteServer.HasMethod(ClassName, methodName))
                throw NoMethod(methodName);
        }

        private ManagementException NoMethod(string methodName)
        {
            Scope.EnsureConnected();
            if (!Scope.Serves(ClassName))
                return new ManagementException("Invalid class: " + ClassName);
            return new ManagementException("Invalid method: " + ClassName + "." + methodName);
        }
    }

    public class ManagementClass : ManagementObject
    {
        public ManagementClass(ManagementScope scope, ManagementPath path, ObjectGetOptions options)
            : base(path.Path, scope, new Dictionary<string, object>())
        {
        }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private static readonly Regex Select = new Regex(@"^\s*SELECT\s+(?<props>.+?)\s+FROM\s+(?<class>\w+)\s*(?<rest>.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);

        private readonly ManagementScope _scope;
        private readonly string _query;

        public ManagementObjectSearcher(string queryString)
            : this(new ManagementScope(), new ObjectQuery(queryString))
        {
        }

        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query)
        {
            _scope = scope;
            _query = query.QueryString;
        }

        public ManagementObjectCollection Get()
        {
            _scope.EnsureConnected();
            Match match = Select.Match(_query ?? "");
            if (!match.Success)
                throw new ManagementException("Invalid query: " + _query);
            string className = match.Groups["class"].Value;
            if (!_scope.Serves(className))
                throw new ManagementException("Invalid class: " + className);
            if (match.Groups["rest"].Value.Length > 0)
                throw new ManagementException("Not supported: " + _query);

            string[] selected = match.Groups["props"].Value.Split(',').Select(p => p.Trim()).ToArray();
            var objects = new List<ManagementBaseObject>();
            foreach (Dictionary<string, object> instance in _scope.Instances(className))
            {
                if (selected.Length == 1 && selected[0] == "*")
                {
                    objects.Add(new ManagementObject(className, _scope, instance));
                    continue;
                }

                var row = new Dictionary<string, object>();
                foreach (string name in selected)
                {
                    if (!instance.TryGetValue(name, out object value))
                        throw new ManagementException("Invalid query: " + className + " has no property " + name);
                    row[name] = value;
                }

                objects.Add(new ManagementObject(className, _scope, row));
            }

            return new ManagementObjectCollection(objects);
        }

        public void Dispose()
        {
        }
    }

    public class ManagementObjectCollection : IEnumerable<ManagementBaseObject>
    {
        private readonly List<ManagementBaseObject> _objects;

        internal ManagementObjectCollection(List<ManagementBaseObject> objects)
        {
            _objects = objects;
        }

        public int Count => _objects.Count;

        public IEnumerator<ManagementBaseObject> GetEnumerator() => _objects.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
