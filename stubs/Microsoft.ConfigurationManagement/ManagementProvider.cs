// Stand-in written for this project for the ConfigMgr SDK (Microsoft.ConfigurationManagement.ManagementProvider):
// the provider connection and its result objects. The connection keeps, in memory and per server name, the
// instances that were Put() through it and answers queries from them. Not the vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.ConfigurationManagement.ManagementProvider
{
    public abstract class ConnectionManagerBase : IDisposable
    {
        public enum EscapeQuoteType
        {
            SingleQuote,
            DoubleQuote
        }

        public abstract IQueryProcessor QueryProcessor { get; }

        public abstract IResultObject CreateInstance(string className);

        public abstract void Dispose();
    }

    public interface IQueryProcessor
    {
        IResultObject ExecuteQuery(string query);
    }

    /// <summary>
    /// An instance, a set of query results or one property of an instance (what the indexer returns).
    /// </summary>
    public interface IResultObject : IEnumerable, IDisposable
    {
        IResultObject this[string propertyName] { get; }

        IResultObject Properties { get; }

        PropertyList PropertyList { get; }

        Dictionary<string, IResultObject> EmbeddedProperties { get; }

        object ManagedObject { get; }

        int Count { get; }

        string StringValue { get; set; }

        int IntegerValue { get; set; }

        bool BooleanValue { get; set; }

        DateTime DateTimeValue { get; set; }

        object[] ObjectArrayValue { get; set; }

        void Get();

        void Put();

        void Delete();

        IResultObject ExecuteMethod(string methodName, Dictionary<string, object> parameters);
    }

    /// <summary>The properties of an object as strings; a missing property reads as null.</summary>
    public class PropertyList : IEnumerable<KeyValuePair<string, string>>
    {
        private readonly IDictionary<string, object> _values;

        internal PropertyList(IDictionary<string, object> values)
        {
            _values = values;
        }

        public string this[string name]
        {
            get => _values.TryGetValue(name, out object value) ? ValueText.Format(value) : null;
            set => _values[name] = value;
        }

        public IEnumerator<KeyValuePair<string, string>> GetEnumerator()
        {
            foreach (KeyValuePair<string, object> pair in _values)
            {
                yield return new KeyValuePair<string, string>(pair.Key, ValueText.Format(pair.Value));
            }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class SmsException : Exception
    {
        public SmsException(string message) : base(message)
        {
        }

        public SmsException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }

    public class QueryProcessorObjectEventArgs : EventArgs
    {
        public QueryProcessorObjectEventArgs(IResultObject resultObject)
        {
            ResultObject = resultObject;
        }

        public IResultObject ResultObject { get; }
    }

    internal static class ValueText
    {
        public static string Format(object value)
        {
            switch (value)
            {
                case null:
                    return null;
                case IFormattable formattable:
                    return formattable.ToString(null, System.Globalization.CultureInfo.InvariantCulture);
                default:
                    return value.ToString();
            }
        }
    }
}
