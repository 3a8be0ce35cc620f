/*
 * Keeps an editable list of per-culture notification texts, each with install, uninstall and
 * update strings. The list is stored in an XML file whose root holds the default culture and an
 * optional organization name. The file constructor reads that file through InitializeFromFile,
 * ReadStrings and ReadStringTuple and skips any language it cannot parse. Save writes the same
 * element layout back, so reader and writer must change together. The entry marked IsDefault is
 * the fallback in GetItem, cannot be removed through Remove or RemoveAt, and must exist before a
 * non-empty list can be saved.
 */
using System.Collections.Generic;
using System.Linq;
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace evlaDex.Shared.Models
{
    public class LocalizedNotificationSettingsCollection : Model<LocalizedNotificationSettingsCollection>, IList<LocalizedNotificationSettings>
    {
        /// <summary>
        /// The file constructor replaces this list as a whole, and every list operation goes
        /// directly to this field.
        /// </summary>
        private readonly List<LocalizedNotificationSettings> _settingsCollection = new List<LocalizedNotificationSettings>();

        public LocalizedNotificationSettingsCollection()
        {
        }

        public LocalizedNotificationSettingsCollection(string filename)
        {
            // InitializeFromFile also sets OrganizationName from the file's root attribute as a
            // side effect.
            _settingsCollection = InitializeFromFile(filename);
        }

        public int Count => _settingsCollection.Count;

        public bool IsReadOnly => false;

        public string OrganizationName { get; set; }

        public LocalizedNotificationSettings this[int index]
        {
            get => _settingsCollection[index];
            set => _settingsCollection[index] = value;
        }

        public void Add(LocalizedNotificationSettings item)
        {
            _settingsCollection.Add(item);
        }

        public void AddRange(IEnumerable<LocalizedNotificationSettings> items)
        {
            foreach (var item in items)
            {
                _settingsCollection.Add(item);
            }
        }

        public void Clear()
        {
            _settingsCollection.Clear();
        }

        /// <summary>
        /// Builds a new collection and adds each item's own Clone in the same order.
        /// </summary>
        public override LocalizedNotificationSettingsCollection Clone()
        {
            var clone = new LocalizedNotificationSettingsCollection();

            foreach (var settings in _settingsCollection)
            {
                clone.Add(settings.Clone());
            }

            return clone;
        }

        public bool Contains(LocalizedNotificationSettings item)
        {
            return _settingsCollection.Contains(item);
        }

        public void CopyTo(LocalizedNotificationSettings[] array, int arrayIndex)
        {
            _settingsCollection.CopyTo(array, arrayIndex);
        }

        /// <summary>
        /// Matches the culture's two-letter language name without regard to case, so "EN" finds an
        /// en-US entry. Unlike GetItem, it does not fall back to the default entry.
        /// </summary>
        public bool Exists(string twoLetterISOLanguageName)
        {
            return _settingsCollection.Any(s => 
                          string.Compare(s.Culture.TwoLetterISOLanguageName, twoLetterISOLanguageName, StringComparison.OrdinalIgnoreCase) == 0);
        }

        public IEnumerator<LocalizedNotificationSettings> GetEnumerator()
        {
            return _settingsCollection.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return _settingsCollection.GetEnumerator();
        }

        /// <summary>
        /// The first lookup is an exact, case-sensitive match on the two-letter name, so the first
        /// entry of that language wins. With en-US as default and nl-NL present, "nl" returns
        /// nl-NL, while "de" or "NL" returns en-US. With no default entry, a miss returns null.
        /// </summary>
        public LocalizedNotificationSettings GetItem(string twoLetterISOLanguageName)
        {
            var localizedSettings = _settingsCollection.FirstOrDefault(s => s.Culture.TwoLetterISOLanguageName == twoLetterISOLanguageName);

            // when no exact 2-letter match (i.e. 'nl'), use default
            if (localizedSettings == null)
            {
                localizedSettings = _settingsCollection.FirstOrDefault(s => s.IsDefault);
            }

            return localizedSettings;
        }

        public int IndexOf(LocalizedNotificationSettings item)
        {
            return _settingsCollection.IndexOf(item);
        }

        public void Insert(int index, LocalizedNotificationSettings item)
        {
            _settingsCollection.Insert(index, item);
        }

        /// <summary>
        /// The default entry is kept: a request to remove it returns false and leaves the list
        /// unchanged.
        /// </summary>
        public bool Remove(LocalizedNotificationSettings item)
        {
            if ((item != null) && item.IsDefault)
            {
                return false;
            }

            return _settingsCollection.Remove(item);
        }

        public void RemoveAt(int index)
        {
            // The default-entry check applies only to an in-range index, and removing the default
            // entry returns quietly without a change. An out-of-range index goes on to
            // List.RemoveAt, which throws ArgumentOutOfRangeException.
            if (index >= 0 && index < _settingsCollection.Count)
            {
                var item = _settingsCollection[index];

                if ((item != null) && item.IsDefault)
                {
                    return;
                }
            }

            _settingsCollection.RemoveAt(index);
        }

        public void Save(string filename)
        {
            if (filename == null)
            {
                throw new ArgumentNullException("filename");
            }

            if (filename.Length == 0)
            {
                throw new ArgumentException("Filename cannot be empty.", "filename");
            }

            // An empty collection produces no empty document. Any existing file is deleted
            // instead, so a later load finds no file and returns an empty list.
            if (_settingsCollection.Count != 0)
            {
                var defaultSettings = _settingsCollection.FirstOrDefault(l => l.IsDefault);

                // InitializeFromFile needs the root's default attribute, so saving without a
                // default entry fails before the file is touched.
                if (defaultSettings == null)
                {
                    throw new InvalidOperationException("No default language defined.");
                }
                var xmlWriterSettings = new XmlWriterSettings
                {
                    Encoding = Encoding.UTF8,
                    Indent = true
                };

                var fileInfo = new FileInfo(filename);

                if (!fileInfo.Directory.Exists)
                {
                    fileInfo.Directory.Create();
                }

                // FileMode.Create truncates an existing file, and FileShare.None shuts out other
                // readers and writers until the writer is disposed.
                using (var fileStream = new FileStream(filename, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                using (var writer = XmlWriter.Create(fileStream, xmlWriterSettings))
                {
                    // Passing true writes standalone="yes" in the XML declaration.
                    writer.WriteStartDocument(true);
                    writer.WriteStartElement("Languages");
                    // Stores the full culture name, for example en-US. InitializeFromFile marks a
                    // language as default by comparing its name attribute to this exact string.
                    writer.WriteAttributeString("default", defaultSettings.Culture.Name);
                    if (OrganizationName != null)
                    {
                        writer.WriteAttributeString("OrganizationName", OrganizationName);
                    }

                    // Each Language element holds Install, Uninstall and Update. Each of these
                    // holds Header, MainText, PolicyDefer (Count, Date) and DefaultAction (Defer,
                    // Proceed), the same names that ReadStrings and ReadStringTuple expect.
                    foreach (var settings in _settingsCollection)
                    {
                        writer.WriteStartElement("Language");
                        writer.WriteAttributeString("name", settings.Culture.Name);

                        writer.WriteStartElement("Install");
                        {
                            writer.WriteElementString("Header", settings.InstallStrings.Header);
                            writer.WriteElementString("MainText", settings.InstallStrings.MainText);

                            writer.WriteStartElement("PolicyDefer");
                            writer.WriteElementString("Count", settings.InstallStrings.DeferralPolicyCount);
                            writer.WriteElementString("Date", settings.InstallStrings.DeferralPolicyDate);
                            writer.WriteEndElement();

                            writer.WriteStartElement("DefaultAction");
                            writer.WriteElementString("Defer", settings.InstallStrings.DefaultActionDefer);
                            writer.WriteElementString("Proceed", settings.InstallStrings.DefaultActionProceed);
                            writer.WriteEndElement();
                        }
                        writer.WriteEndElement();

                        writer.WriteStartElement("Uninstall");
                        {
                            writer.WriteElementString("Header", settings.UninstallStrings.Header);
                            writer.WriteElementString("MainText", settings.UninstallStrings.MainText);

                            writer.WriteStartElement("PolicyDefer");
                            writer.WriteElementString("Count", settings.UninstallStrings.DeferralPolicyCount);
                            writer.WriteElementString("Date", settings.UninstallStrings.DeferralPolicyDate);
                            writer.WriteEndElement();

                            writer.WriteStartElement("DefaultAction");
                            writer.WriteElementString("Defer", settings.UninstallStrings.DefaultActionDefer);
                            writer.WriteElementString("Proceed", settings.UninstallStrings.DefaultActionProceed);
                            writer.WriteEndElement();
                        }
                        writer.WriteEndElement();

                        writer.WriteStartElement("Update");
                        {
                            writer.WriteElementString("Header", settings.UpdateStrings.Header);
                            writer.WriteElementString("MainText", settings.UpdateStrings.MainText);

                            writer.WriteStartElement("PolicyDefer");
                            writer.WriteElementString("Count", settings.UpdateStrings.DeferralPolicyCount);
                            writer.WriteElementString("Date", settings.UpdateStrings.DeferralPolicyDate);
                            writer.WriteEndElement();

                            writer.WriteStartElement("DefaultAction");
                            writer.WriteElementString("Defer", settings.UpdateStrings.DefaultActionDefer);
                            writer.WriteElementString("Proceed", settings.UpdateStrings.DefaultActionProceed);
                            writer.WriteEndElement();
                        }
                        writer.WriteEndElement();

                        writer.WriteEndElement();
                    }

                    writer.WriteEndElement();
                    writer.WriteEndDocument();
                    writer.Flush();
                    writer.Close();
                }
            }
            else
            {
                if (File.Exists(filename))
                {
                    File.Delete(filename);
                }
            }
        }

        /// <summary>
        /// Fills a new LocalizedNotificationStrings from one intent element. Children that are left
        /// out keep their empty-string defaults. An unknown child name throws, and
        /// InitializeFromFile then drops the whole language.
        /// </summary>
        private static LocalizedNotificationStrings ReadStrings(XElement intentElement)
        {
            var intentStrings = new LocalizedNotificationStrings();

            foreach (var element in intentElement.Elements())
            {
                switch (element.Name.LocalName)
                {
                    case "Header":
                        intentStrings.Header = element.Value;
                        break;
                    case "MainText":
                        intentStrings.MainText = element.Value;
                        break;
                    case "PolicyDefer":
                        var policyTuple = ReadStringTuple(element);

                        intentStrings.DeferralPolicyCount = policyTuple.Item1;
                        intentStrings.DeferralPolicyDate = policyTuple.Item2;
                        break;
                    case "DefaultAction":
                        var actionTuple = ReadStringTuple(element);

                        intentStrings.DefaultActionDefer = actionTuple.Item1;
                        intentStrings.DefaultActionProceed = actionTuple.Item2;
                        break;
                    default:
                        throw new InvalidOperationException("Unknown token: " + element.Name.LocalName);
                }
            }

            return intentStrings;
        }

        /// <summary>
        /// Count or Defer fills the first item and Date or Proceed fills the second, and a missing
        /// child leaves an empty string. All four names are accepted in either parent element, and
        /// a repeated name keeps its last value.
        /// </summary>
        private static Tuple<string, string> ReadStringTuple(XElement policyElement)
        {
            var first = string.Empty;
            var second = string.Empty;

            foreach (var element in policyElement.Elements())
            {
                switch (element.Name.LocalName)
                {
                    case "Count":
                        first = element.Value;
                        break;
                    case "Date":
                        second = element.Value;
                        break;
                    case "Defer":
                        first = element.Value;
                        break;
                    case "Proceed":
                        second = element.Value;
                        break;
                    default:
                        throw new InvalidOperationException("Unknown token: " + element.Name.LocalName);
                }
            }

            return Tuple.Create<string, string>(first, second);
        }

        /// <summary>
        /// A missing file returns an empty list. A document-level failure, such as malformed XML,
        /// is caught by the outer catch, and the method returns the languages added so far. A
        /// failure inside one Language element skips only that language.
        /// </summary>
        private List<LocalizedNotificationSettings> InitializeFromFile(string filename)
        {
            var list = new List<LocalizedNotificationSettings>();

            if (File.Exists(filename))
            {
                try
                {
                    var document = XDocument.Load(filename);
                    // Reading .Value of a missing default attribute throws a
                    // NullReferenceException, which the outer catch takes, so the result is an
                    // empty list.
                    var defaultLanguage = document.Root.Attribute("default").Value;

                    var organizationNameAttribute = document.Root.Attribute("OrganizationName");
                    OrganizationName = organizationNameAttribute?.Value;

                    // Every child of the root is treated as a language, whatever its element name.
                    foreach (var languageElement in document.Root.Elements())
                    {
                        try
                        {
                            // A missing name attribute, or a name that CultureInfo rejects, throws
                            // here and drops this entry. If no name equals the default attribute,
                            // the list has no default entry, and Save throws until one is set.
                            var name = languageElement.Attribute("name").Value;
                            var isDefault = name == defaultLanguage;
                            var settings = new LocalizedNotificationSettings(new CultureInfo(name), isDefault);

                            foreach (var intentElement in languageElement.Elements())
                            {
                                switch (intentElement.Name.LocalName)
                                {
                                    case "Install":
                                        settings.InstallStrings = ReadStrings(intentElement);
                                        break;
                                    case "Uninstall":
                                        settings.UninstallStrings = ReadStrings(intentElement);
                                        break;
                                    case "Update":
                                        settings.UpdateStrings = ReadStrings(intentElement);
                                        break;
                                    default:
                                        throw new InvalidOperationException("Unknown intent: " + intentElement.Name.LocalName);
                                }
                            }

                            list.Add(settings);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

            return list;
        }
    }
}
