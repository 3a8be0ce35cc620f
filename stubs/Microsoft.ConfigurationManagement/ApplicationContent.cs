// Stand-in written for this project for the ConfigMgr SDK: what a site records of a stored application's content.
// When an SMS_Application revision is stored, the application gets its content package (SMS_CIContentPackage with its
// PackageID, the site code and five hex digits, and ModelName; the application's PackageID names it), and each content
// of its deployment types that the package doesn't hold yet gets an SMS_Content (ContentID, the store's next key, see
// InstanceStore; ContentSource, the content's location; ContentUniqueID, its id; ContentVersion; PackageID) and an
// SMS_PackageToContent (PackageID, ContentID). Deleting the application's last stored revision removes them.
// Not the vendor's code.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.ConfigurationManagement.ApplicationManagement;

namespace Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
{
    internal static class ApplicationContent
    {
        public static void Record(WqlConnectionManager connection, InstanceStore store, InstanceStore.Record application)
        {
            lock (store)
            {
                object modelName = application.Get("ModelName");
                InstanceStore.Record package = store.All("SMS_CIContentPackage").FirstOrDefault(p => Wql.Compare(p.Get("ModelName"), modelName) == 0);
                if (package == null)
                {
                    string siteCode = connection.NamedValueDictionary.TryGetValue("ConnectedSiteCode", out object code) ? ValueText.Format(code) : string.Empty;
                    int number = store.All("SMS_CIContentPackage").Select(p => ValueText.Format(p.Get("PackageID")))
                        .Where(id => id != null && id.StartsWith(siteCode, StringComparison.OrdinalIgnoreCase))
                        .Select(id => int.TryParse(id.Substring(siteCode.Length), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out int n) ? n : 0)
                        .DefaultIfEmpty().Max() + 1;
                    package = Put(store, "SMS_CIContentPackage", ("PackageID", siteCode + number.ToString("X5", CultureInfo.InvariantCulture)), ("ModelName", modelName));
                }

                object packageId = package.Get("PackageID");
                application.Values["PackageID"] = packageId;
                IEnumerable<Content> contents = ((application.Get("Application") as object[])?.FirstOrDefault() as Application)?.DeploymentTypes
                    .Where(d => d.Installer != null).SelectMany(d => d.Installer.Contents) ?? Enumerable.Empty<Content>();
                foreach (Content content in contents)
                {
                    List<InstanceStore.Record> stored = store.All("SMS_Content");
                    if (!stored.Any(c => Wql.Compare(c.Get("PackageID"), packageId) == 0 && Wql.Compare(c.Get("ContentUniqueID"), content.Id) == 0))
                    {
                        object contentId = Put(store, "SMS_Content", ("ContentSource", content.Location), ("ContentUniqueID", content.Id), ("ContentVersion", 1), ("PackageID", packageId)).Get("ContentID");
                        Put(store, "SMS_PackageToContent", ("PackageID", packageId), ("ContentID", contentId));
                    }
                }
            }
        }

        public static void Remove(InstanceStore store, InstanceStore.Record application)
        {
            lock (store)
            {
                object modelName = application.Get("ModelName");
                if (store.All("SMS_Application").Any(a => Wql.Compare(a.Get("ModelName"), modelName) == 0))
                {
                    return;
                }

                foreach (InstanceStore.Record package in store.All("SMS_CIContentPackage").Where(p => Wql.Compare(p.Get("ModelName"), modelName) == 0))
                {
                    foreach (InstanceStore.Record record in store.All("SMS_Content").Concat(store.All("SMS_PackageToContent")).Append(package)
                        .Where(r => Wql.Compare(r.Get("PackageID"), package.Get("PackageID")) == 0))
                    {
                        store.Remove(record);
                    }
                }
            }
        }

        private static InstanceStore.Record Put(InstanceStore store, string className, params (string Name, object Value)[] values)
        {
            return store.Put(className, null, values.ToDictionary(v => v.Name, v => v.Value), new Dictionary<string, IResultObject>());
        }
    }
}
