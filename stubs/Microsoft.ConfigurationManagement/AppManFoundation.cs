// Stand-in written for this project for the ConfigMgr SDK (Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation):
// the wrapper that joins an application object to its provider instance. PrepareResultObject writes the
// application, its title, publisher, version and model name, its category ids and Featured onto the instance, with
// the values the site records for a stored revision (CIVersion, CI_UniqueID, IsLatest, IsExpired, DateCreated); Put() stores it
// through the connection, and WrapExisting reads the application back from a stored instance. Not the vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;
using Microsoft.ConfigurationManagement.ApplicationManagement;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;

namespace Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
{
    public class ApplicationFactory
    {
        /// <summary>The scope of the objects authored through the connection: the connected site's id, without braces.</summary>
        public static string GetAuthoringScope(WqlConnectionManager connection)
        {
            return "ScopeId_" + ((string)connection.NamedValueDictionary["SupportID"]).Trim('{', '}');
        }

        public void PrepareResultObject(AppManWrapper wrapper)
        {
            IResultObject instance = wrapper.InnerResultObject;
            Application application = wrapper.InnerAppManObject as Application;
            instance["Application"].ObjectArrayValue = new object[] { wrapper.InnerAppManObject };
            instance["ModelName"].StringValue = wrapper.InnerAppManObject == null ? null : wrapper.InnerAppManObject.Scope + "/" + wrapper.InnerAppManObject.Name;
            instance["LocalizedDisplayName"].StringValue = application?.Title;
            instance["Manufacturer"].StringValue = application?.Publisher;
            instance["SoftwareVersion"].StringValue = application?.SoftwareVersion;
            // What the site records for each revision it stores: its version (1, then one more at each new revision) and
            // its unique id "<ModelName>/<CIVersion>", the latest one, not expired, and when it was first stored.
            instance["CIVersion"].IntegerValue = instance["CIVersion"].IntegerValue + 1;
            instance["CI_UniqueID"].StringValue = instance["ModelName"].StringValue + "/" + instance["CIVersion"].IntegerValue;
            instance["IsLatest"].BooleanValue = true;
            if (instance.PropertyList["IsExpired"] == null)
            {
                instance["IsExpired"].BooleanValue = false;
            }

            if (instance.PropertyList["DateCreated"] == null)
            {
                instance["DateCreated"].DateTimeValue = DateTime.Now;
            }
            instance["CategoryIds"].ObjectArrayValue = wrapper.CategoryIds;
            instance["Featured"].IntegerValue = wrapper.Featured;
        }
    }

    public class AppManWrapper : IResultObject
    {
        private AppManWrapper(IResultObject instance, ApplicationFactory factory)
        {
            InnerResultObject = instance;
            Factory = factory;
        }

        public IResultObject InnerResultObject { get; }

        public NamedObject InnerAppManObject { get; set; }

        public string[] CategoryIds { get; set; } = new string[0];

        public int Featured { get; set; }

        private ApplicationFactory Factory { get; }

        public static IResultObject Create(ConnectionManagerBase connection, ApplicationFactory factory)
        {
            return new AppManWrapper(connection.CreateInstance("SMS_Application"), factory);
        }

        public static IResultObject WrapExisting(IResultObject instance, ApplicationFactory factory)
        {
            instance.Get();
            var wrapper = new AppManWrapper(instance, factory);
            object[] application = instance["Application"].ObjectArrayValue;
            wrapper.InnerAppManObject = application == null ? null : (NamedObject)DeepCopy.Of(application[0]);

            object[] categories = instance["CategoryIds"].ObjectArrayValue;
            wrapper.CategoryIds = categories == null ? new string[0] : Array.ConvertAll(categories, c => (string)c);
            wrapper.Featured = instance.PropertyList["Featured"] == null ? 0 : instance["Featured"].IntegerValue;
            return wrapper;
        }

        public void Put()
        {
            Factory.PrepareResultObject(this);
            InnerResultObject.Put();
        }

        public IResultObject this[string propertyName] => InnerResultObject[propertyName];

        public IResultObject Properties => InnerResultObject.Properties;

        public PropertyList PropertyList => InnerResultObject.PropertyList;

        public Dictionary<string, IResultObject> EmbeddedProperties => InnerResultObject.EmbeddedProperties;

        public object ManagedObject => InnerResultObject.ManagedObject;

        public int Count => InnerResultObject.Count;

        public string StringValue { get => InnerResultObject.StringValue; set => InnerResultObject.StringValue = value; }

        public int IntegerValue { get => InnerResultObject.IntegerValue; set => InnerResultObject.IntegerValue = value; }

        public bool BooleanValue { get => InnerResultObject.BooleanValue; set => InnerResultObject.BooleanValue = value; }

        public DateTime DateTimeValue { get => InnerResultObject.DateTimeValue; set => InnerResultObject.DateTimeValue = value; }

        public object[] ObjectArrayValue { get => InnerResultObject.ObjectArrayValue; set => InnerResultObject.ObjectArrayValue = value; }

        public void Get() => InnerResultObject.Get();

        public void Delete() => InnerResultObject.Delete();

        public IResultObject ExecuteMethod(string methodName, Dictionary<string, object> parameters) => InnerResultObject.ExecuteMethod(methodName, parameters);

        public IEnumerator GetEnumerator() => InnerResultObject.GetEnumerator();

        public void Dispose() => InnerResultObject.Dispose();
    }
}
