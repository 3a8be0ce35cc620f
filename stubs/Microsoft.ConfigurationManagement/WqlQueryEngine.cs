// Stand-in written for this project for the ConfigMgr SDK (Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine):
// a connection that records its target and keeps, in memory and per server name, the instances Put() through it;
// queries (SELECT ... FROM ... [WHERE ...] [ORDER BY ...]) and object paths are answered from those instances. A new
// instance gets the key a site assigns (CategoryInstanceID, ContainerNodeID, CI_ID, ContentID: the next number of the
// store) and a category its LocalizedCategoryInstanceName.
// The connected site's code, version and support ID (the site id that SMS_Identification.GetSiteId answers) are read
// from the SMS_ProviderLocation and SMS_Site instances stored for the server; what the server lacks of them is recorded
// when it is connected to, and so is the site's software update point component. Server methods are not run (the
// stand-in commands no site): ExecuteMethod answers ReturnValue 0 and applies only the methods that change nothing but
// stored data (SetIsExpired, SMS_ObjectContainerItem.MoveMembers, SMS_Role.ImportRole).
// Not the vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
{
    public class WqlConnectionManager : ConnectionManagerBase
    {
        private readonly QueryProcessorImpl _queryProcessor;
        private InstanceStore _store;

        public WqlConnectionManager()
        {
            _queryProcessor = new QueryProcessorImpl(this);
        }

        public Dictionary<string, object> NamedValueDictionary { get; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public override IQueryProcessor QueryProcessor => _queryProcessor;

        internal InstanceStore Store => _store ?? throw new SmsException("The connection manager is not connected.");

        public bool Connect(string server)
        {
            return Connect(server, null, null);
        }

        public bool Connect(string server, string user, string password)
        {
            _store = InstanceStore.For(server);
            NamedValueDictionary["ProviderMachineName"] = server;

            // The connected site's values come from the SMS_ProviderLocation instance stored for this machine and the
            // SMS_Site instance of its site code. What the server doesn't hold of them is recorded first, so that it
            // answers as a site does: a provider location named after it (the site code is the first three letters or
            // digits of its name, the support ID a new GUID) and that site (the version is the stand-in's own).
            InstanceStore.Record provider = _store.All("SMS_ProviderLocation")
                .FirstOrDefault(r => string.Equals(Convert.ToString(r.Get("Machine"), CultureInfo.InvariantCulture), server, StringComparison.OrdinalIgnoreCase))
                ?? Record("SMS_ProviderLocation", new Dictionary<string, object>
                {
                    ["Machine"] = server,
                    ["SiteCode"] = new string((server ?? string.Empty).Where(char.IsLetterOrDigit).Take(3).ToArray()).ToUpperInvariant(),
                    ["SupportID"] = Guid.NewGuid().ToString("B").ToUpperInvariant(),
                    ["ProviderForLocalSite"] = true
                });
            string siteCode = Convert.ToString(provider.Get("SiteCode"), CultureInfo.InvariantCulture);
            InstanceStore.Record site = _store.All("SMS_Site")
                .FirstOrDefault(r => string.Equals(Convert.ToString(r.Get("SiteCode"), CultureInfo.InvariantCulture), siteCode, StringComparison.OrdinalIgnoreCase))
                ?? Record("SMS_Site", new Dictionary<string, object>
                {
                    ["SiteCode"] = siteCode,
                    ["ServerName"] = server,
                    ["Version"] = typeof(WqlConnectionManager).Assembly.GetName().Version.ToString()
                });
            RecordUpdatePoint(siteCode);
            SetFound("ConnectedSiteCode", siteCode);
            SetFound("SupportID", provider.Get("SupportID"));
            SetFound("ConnectedSiteVersion", site.Get("Version"));

            return true;
        }

        private InstanceStore.Record Record(string className, Dictionary<string, object> values)
        {
            return _store.Put(className, null, values, new Dictionary<string, IResultObject>());
        }

        /// <summary>
        /// Records, when the site lacks it, the site control entry of its software update point's WSUS synchronization
        /// manager: third-party updates enabled with their signing certificate managed by hand (EnableThirdPartyUpdates
        /// 1; a site that manages the certificate holds 3).
        /// </summary>
        private void RecordUpdatePoint(string siteCode)
        {
            const string itemName = "SMS_WSUS_SYNC_MANAGER|SMS Site Server";
            if (_store.All("SMS_SCI_Component").Any(r => Wql.Compare(r.Get("ItemName"), itemName) == 0 && Wql.Compare(r.Get("SiteCode"), siteCode) == 0))
            {
                return;
            }

            var thirdPartyUpdates = new WqlResultObject(this, "SMS_EmbeddedProperty", null, _store);
            thirdPartyUpdates.Values["Value"] = 1;
            _store.Put("SMS_SCI_Component", null, new Dictionary<string, object>
            {
                ["SiteCode"] = siteCode,
                ["ItemName"] = itemName,
                ["ComponentName"] = "SMS_WSUS_SYNC_MANAGER",
                ["ItemType"] = "Component",
                ["FileType"] = 2
            }, new Dictionary<string, IResultObject> { ["EnableThirdPartyUpdates"] = thirdPartyUpdates });
        }

        private void SetFound(string name, object value)
        {
            if (value != null)
            {
                NamedValueDictionary[name] = value;
            }
        }

        public override IResultObject CreateInstance(string className)
        {
            return new WqlResultObject(this, className, null, Store);
        }

        /// <summary>Finds the instance named by a path such as Class.Key='value',Other=2; null when there is none.</summary>
        public IResultObject GetInstance(string objectPath)
        {
            int dot = objectPath.IndexOf('.');
            string className = dot < 0 ? objectPath : objectPath.Substring(0, dot);
            var keys = new List<KeyValuePair<string, string>>();
            if (dot >= 0)
            {
                var reader = new WqlReader(objectPath.Substring(dot + 1));
                do
                {
                    string name = reader.Word();
                    reader.Expect("=");
                    keys.Add(new KeyValuePair<string, string>(name, ValueText.Format(reader.Literal())));
                }
                while (reader.Take(","));
            }

            InstanceStore.Record record = Store.All(className).FirstOrDefault(r => keys.All(k => Wql.Compare(r.Get(k.Key), k.Value) == 0));
            return record == null ? null : new WqlResultObject(this, className, record, Store);
        }

        /// <summary>The class with its stored instances (Count is their number).</summary>
        public IResultObject GetClassObject(string className)
        {
            return new WqlQueryResultsObject(Store.All(className).Select(r => (IResultObject)new WqlResultObject(this, className, r, Store)).ToList());
        }

        public IResultObject ExecuteMethod(string className, string methodName, Dictionary<string, object> parameters)
        {
            return Methods.Run(this, className, null, methodName, parameters);
        }

        public string EscapeQueryString(string value, EscapeQuoteType quoteType)
        {
            string quote = quoteType == EscapeQuoteType.SingleQuote ? "'" : "\"";
            return value?.Replace("\\", "\\\\").Replace(quote, "\\" + quote);
        }

        public override void Dispose()
        {
            _store = null;
        }

        private sealed class QueryProcessorImpl : IQueryProcessor
        {
            private readonly WqlConnectionManager _connection;

            public QueryProcessorImpl(WqlConnectionManager connection)
            {
                _connection = connection;
            }

            public IResultObject ExecuteQuery(string query)
            {
                return Wql.Execute(_connection, query);
            }
        }
    }

    public class WqlQueryException : SmsException
    {
        public WqlQueryException(string message, string details) : base(message)
        {
            Details = details;
        }

        public string Details { get; }
    }

    /// <summary>Base of the result objects; a member that makes no sense for a kind of object throws.</summary>
    public abstract class WqlResultObjectBase : IResultObject
    {
        public virtual IResultObject this[string propertyName] => throw NotFor("The indexer");

        public virtual IResultObject Properties => this;

        public virtual PropertyList PropertyList => throw NotFor(nameof(PropertyList));

        public virtual Dictionary<string, IResultObject> EmbeddedProperties => throw NotFor(nameof(EmbeddedProperties));

        public virtual object ManagedObject => this;

        public virtual int Count => 1;

        public virtual string StringValue { get => throw NotFor(nameof(StringValue)); set => throw NotFor(nameof(StringValue)); }

        public virtual int IntegerValue { get => throw NotFor(nameof(IntegerValue)); set => throw NotFor(nameof(IntegerValue)); }

        public virtual bool BooleanValue { get => throw NotFor(nameof(BooleanValue)); set => throw NotFor(nameof(BooleanValue)); }

        public virtual DateTime DateTimeValue { get => throw NotFor(nameof(DateTimeValue)); set => throw NotFor(nameof(DateTimeValue)); }

        public virtual object[] ObjectArrayValue { get => throw NotFor(nameof(ObjectArrayValue)); set => throw NotFor(nameof(ObjectArrayValue)); }

        public virtual void Get() => throw NotFor(nameof(Get));

        public virtual void Put() => throw NotFor(nameof(Put));

        public virtual void Delete() => throw NotFor(nameof(Delete));

        public virtual IResultObject ExecuteMethod(string methodName, Dictionary<string, object> parameters) => throw NotFor(nameof(ExecuteMethod));

        public virtual IEnumerator GetEnumerator()
        {
            yield return this;
        }

        public virtual void Dispose()
        {
        }

        private NotSupportedException NotFor(string member)
        {
            return new NotSupportedException(member + " is not available on a " + GetType().Name + ".");
        }
    }

    /// <summary>One instance; Put() writes its properties to the connection's store.</summary>
    public class WqlResultObject : WqlResultObjectBase
    {
        private readonly WqlConnectionManager _connection;
        private readonly InstanceStore _store;
        private InstanceStore.Record _record;

        internal WqlResultObject(WqlConnectionManager connection, string className, InstanceStore.Record record, InstanceStore store, IEnumerable<string> selected = null)
        {
            _connection = connection;
            _store = store;
            _record = record;
            ClassName = className;
            if (record != null)
            {
                Load(selected);
            }
        }

        internal string ClassName { get; }

        internal Dictionary<string, object> Values { get; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public override IResultObject this[string propertyName] => new PropertyValue(Values, propertyName);

        public override PropertyList PropertyList => new PropertyList(Values);

        public override Dictionary<string, IResultObject> EmbeddedProperties { get; } = new Dictionary<string, IResultObject>(StringComparer.OrdinalIgnoreCase);

        public override void Get()
        {
            if (_record != null)
            {
                Load(null);
            }
        }

        public override void Put()
        {
            _record = _store.Put(ClassName, _record, Values, EmbeddedProperties);
            if (string.Equals(ClassName, "SMS_Application", StringComparison.OrdinalIgnoreCase))
            {
                ApplicationContent.Record(_connection, _store, _record);
            }
        }

        public override void Delete()
        {
            if (_record == null || !_store.Remove(_record))
            {
                throw new WqlQueryException("Delete failed.", "The instance of " + ClassName + " is not stored on the provider.");
            }

            if (string.Equals(ClassName, "SMS_Application", StringComparison.OrdinalIgnoreCase))
            {
                ApplicationContent.Remove(_store, _record);
            }

            _record = null;
        }

        public override IResultObject ExecuteMethod(string methodName, Dictionary<string, object> parameters)
        {
            return Methods.Run(_connection, ClassName, this, methodName, parameters);
        }

        private void Load(IEnumerable<string> selected)
        {
            Values.Clear();
            EmbeddedProperties.Clear();
            lock (_store)
            {
                foreach (KeyValuePair<string, object> pair in _record.Values)
                {
                    if (selected == null || selected.Contains(pair.Key, StringComparer.OrdinalIgnoreCase))
                    {
                        Values[pair.Key] = pair.Value is object[] array ? (object[])array.Clone() : pair.Value;
                    }
                }

                foreach (KeyValuePair<string, IResultObject> pair in _record.Embedded)
                {
                    EmbeddedProperties[pair.Key] = pair.Value;
                }
            }
        }
    }

    /// <summary>The rows a query answered.</summary>
    public class WqlQueryResultsObject : WqlResultObjectBase
    {
        private readonly List<IResultObject> _rows;

        internal WqlQueryResultsObject(List<IResultObject> rows)
        {
            _rows = rows;
        }

        public override int Count => _rows.Count;

        public override IEnumerator GetEnumerator()
        {
            return _rows.GetEnumerator();
        }
    }

    /// <summary>The out-parameters of a method call.</summary>
    public class WqlArrayItems : WqlResultObject
    {
        internal WqlArrayItems(WqlConnectionManager connection) : base(connection, "__PARAMETERS", null, null)
        {
        }

        public override void Put() => throw new NotSupportedException("Out-parameters are not stored.");
    }

    /// <summary>One property of an instance, read and written through the typed accessors.</summary>
    internal sealed class PropertyValue : WqlResultObjectBase
    {
        private readonly Dictionary<string, object> _values;
        private readonly string _name;

        public PropertyValue(Dictionary<string, object> values, string name)
        {
            _values = values;
            _name = name;
        }

        private object Value => _values.TryGetValue(_name, out object value) ? value : null;

        public override string StringValue { get => ValueText.Format(Value); set => _values[_name] = value; }

        public override int IntegerValue { get => Value == null ? 0 : Convert.ToInt32(Value, CultureInfo.InvariantCulture); set => _values[_name] = value; }

        public override bool BooleanValue { get => Value != null && Convert.ToBoolean(Value, CultureInfo.InvariantCulture); set => _values[_name] = value; }

        public override DateTime DateTimeValue { get => Convert.ToDateTime(Value, CultureInfo.InvariantCulture); set => _values[_name] = value; }

        public override object[] ObjectArrayValue { get => Value as object[]; set => _values[_name] = value; }
    }

    /// <summary>The instances kept for one server name, for the life of the process.</summary>
    internal sealed class InstanceStore
    {
        private static readonly Dictionary<string, InstanceStore> Stores = new Dictionary<string, InstanceStore>(StringComparer.OrdinalIgnoreCase);
        private static readonly Dictionary<string, string> AssignedKeys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            ["SMS_CategoryInstance"] = "CategoryInstanceID",
            ["SMS_ObjectContainerNode"] = "ContainerNodeID",
            ["SMS_Application"] = "CI_ID",
            ["SMS_Content"] = "ContentID"
        };

        private readonly List<Record> _records = new List<Record>();
        private int _lastKey;

        public static InstanceStore For(string server)
        {
            lock (Stores)
            {
                if (!Stores.TryGetValue(server ?? string.Empty, out InstanceStore store))
                {
                    store = new InstanceStore();
                    Stores[server ?? string.Empty] = store;
                }

                return store;
            }
        }

        /// <summary>
        /// The instances of a class; SMS_ApplicationLatest is the view of the latest stored SMS_Application revisions, each
        /// with its NumberOfDeployments as a site counts it: the stored SMS_ApplicationAssignment instances whose
        /// AssignedCI_UniqueID is one of that application's revisions.
        /// </summary>
        public List<Record> All(string className)
        {
            if (string.Equals(className, "SMS_ApplicationLatest", StringComparison.OrdinalIgnoreCase))
            {
                lock (this)
                {
                    List<Record> revisions = All("SMS_Application");
                    List<object> assigned = All("SMS_ApplicationAssignment").Select(a => a.Get("AssignedCI_UniqueID")).ToList();
                    List<Record> latest = revisions.Where(r => Wql.Compare(r.Get("IsLatest"), true) == 0).ToList();
                    foreach (Record application in latest)
                    {
                        List<object> ids = revisions.Where(r => Wql.Compare(r.Get("ModelName"), application.Get("ModelName")) == 0).Select(r => r.Get("CI_UniqueID")).ToList();
                        application.Values["NumberOfDeployments"] = assigned.Count(a => ids.Any(id => Wql.Compare(a, id) == 0));
                    }

                    return latest;
                }
            }

            lock (this)
            {
                return _records.Where(r => string.Equals(r.ClassName, className, StringComparison.OrdinalIgnoreCase)).ToList();
            }
        }

        public Record Put(string className, Record record, Dictionary<string, object> values, Dictionary<string, IResultObject> embedded)
        {
            lock (this)
            {
                if (record == null || !_records.Contains(record))
                {
                    record = new Record(className);
                    _records.Add(record);
                }

                foreach (KeyValuePair<string, object> pair in values)
                {
                    record.Values[pair.Key] = pair.Value;
                }

                foreach (KeyValuePair<string, IResultObject> pair in embedded)
                {
                    record.Embedded[pair.Key] = pair.Value;
                }

                // What the site sets itself: the key of a new instance that doesn't carry one (above every key given
                // before in this store), and a category's name, from its first localized properties.
                if (AssignedKeys.TryGetValue(className, out string key) && record.Get(key) == null)
                {
                    _lastKey = Math.Max(_lastKey, All(className).Max(r => Convert.ToInt32(r.Get(key) ?? 0, CultureInfo.InvariantCulture))) + 1;
                    record.Values[key] = _lastKey;
                }

                if (string.Equals(className, "SMS_CategoryInstance", StringComparison.OrdinalIgnoreCase)
                    && record.Get("LocalizedInformation") is object[] localized && localized.FirstOrDefault() is IResultObject names)
                {
                    record.Values["LocalizedCategoryInstanceName"] = names["CategoryInstanceName"].StringValue;
                }

                return record;
            }
        }

        public bool Remove(Record record)
        {
            lock (this)
            {
                return _records.Remove(record);
            }
        }

        internal sealed class Record
        {
            public Record(string className)
            {
                ClassName = className;
            }

            public string ClassName { get; }

            public Dictionary<string, object> Values { get; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

            public Dictionary<string, IResultObject> Embedded { get; } = new Dictionary<string, IResultObject>(StringComparer.OrdinalIgnoreCase);

            public object Get(string name)
            {
                return Values.TryGetValue(name, out object value) ? value : null;
            }
        }
    }

    internal static class Methods
    {
        public static IResultObject Run(WqlConnectionManager connection, string className, WqlResultObject target, string methodName, Dictionary<string, object> parameters)
        {
            parameters = parameters ?? new Dictionary<string, object>();
            if (target != null && methodName == "SetIsExpired" && parameters.TryGetValue("Expired", out object expired))
            {
                target.Values["IsExpired"] = expired;
                target.Put();
            }
            else if (className == "SMS_ObjectContainerItem" && methodName == "MoveMembers")
            {
                var keys = ((IEnumerable)parameters["InstanceKeys"]).Cast<object>().Select(ValueText.Format).ToList();
                foreach (InstanceStore.Record item in connection.Store.All(className))
                {
                    if (keys.Contains(ValueText.Format(item.Get("InstanceKey")))
                        && Wql.Compare(item.Get("ContainerNodeID"), parameters["ContainerNodeID"]) == 0
                        && Wql.Compare(item.Get("ObjectType"), parameters["ObjectType"]) == 0)
                    {
                        lock (connection.Store)
                        {
                            item.Values["ContainerNodeID"] = parameters["TargetContainerNodeID"];
                        }
                    }
                }
            }
            else if (className == "SMS_Role" && methodName == "ImportRole")
            {
                return ImportRoles(connection, Convert.ToString(parameters["RolesXml"], CultureInfo.InvariantCulture),
                    !parameters.TryGetValue("OverwrittenExisted", out object overwrite) || Convert.ToBoolean(overwrite, CultureInfo.InvariantCulture));
            }

            var result = new WqlArrayItems(connection);
            result.Values["ReturnValue"] = 0;
            if (className == "SMS_Identification" && methodName == "GetSiteId")
            {
                result.Values["SiteID"] = connection.NamedValueDictionary["SupportID"];
            }

            return result;
        }

        /// <summary>
        /// Stores each SMS_Role of the roles XML that the site doesn't hold by name, with the RoleID the site gives it
        /// (its site code and a five-digit number). When one is held already and OverwrittenExisted is false, nothing is
        /// stored and the answer is ReturnValue 1; an overwritten role keeps its RoleID.
        /// </summary>
        private static IResultObject ImportRoles(WqlConnectionManager connection, string rolesXml, bool overwrite)
        {
            List<string> names = XDocument.Parse(rolesXml).Root.Elements("SMS_Role").Select(r => (string)r.Attribute("RoleName")).ToList();
            List<InstanceStore.Record> roles = connection.Store.All("SMS_Role");
            bool Held(string name) => roles.Any(r => Wql.Compare(r.Get("RoleName"), name) == 0);
            var result = new WqlArrayItems(connection);
            result.Values["ReturnValue"] = 1;
            if (overwrite || !names.Any(Held))
            {
                foreach (string name in names.Where(n => !Held(n)))
                {
                    roles.Add(connection.Store.Put("SMS_Role", null, new Dictionary<string, object>
                    {
                        ["RoleName"] = name,
                        ["RoleID"] = connection.NamedValueDictionary["ConnectedSiteCode"] + (roles.Count + 1).ToString("D5", CultureInfo.InvariantCulture)
                    }, new Dictionary<string, IResultObject>()));
                }

                result.Values["ReturnValue"] = 0;
            }

            return result;
        }
    }
}
