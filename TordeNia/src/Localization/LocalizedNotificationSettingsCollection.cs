/*
 * Keeps per-language notification texts in a list and reads and writes them as one XML file. The
 * file constructor parses a Languages root whose default attribute names the default language and
 * whose children each give a culture name and Install, Uninstall and Update text groups. Lookup by
 * two-letter language code falls back to the entry flagged as default. The default entry cannot be
 * taken out through Remove or RemoveAt. Save writes the same layout back, or deletes the file when
 * the list is empty.
 */
using evlaDex.Shared.Models;
namespace TordeNia.Localization {

    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Xml;
    using System.Xml.Linq;

    /// <summary>
    /// Wraps a private list and exposes it through IList, adding language lookup, default
    /// protection on removal, cloning and XML persistence.
    /// </summary>
    public class LocalizedNotificationSettingsCollection : Model<LocalizedNotificationSettingsCollection>, IList<LocalizedNotificationSettings>

    {

        #region Private Fields

        /// <summary>
        /// Replaced only by the file constructor, which is allowed to assign this readonly field;
        /// every other member works on this one list.
        /// </summary>
        private readonly List<LocalizedNotificationSettings> _settingsCollection = new List<LocalizedNotificationSettings>();

        #endregion

        #region Constructors

        public LocalizedNotificationSettingsCollection() {
        }

        /// <summary>
        /// A missing or unreadable file gives an empty collection rather than an exception, and
        /// OrganizationName is set as a side effect of parsing.
        /// </summary>
        public LocalizedNotificationSettingsCollection(string filename) {
            _settingsCollection = InitializeFromFile(filename);
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// The setter does no default check, so it can replace or null out the default entry.
        /// </summary>
        public LocalizedNotificationSettings this[int index] {
            get { return _settingsCollection[index]; }
            set { _settingsCollection[index] = value; }
        }

        /// <summary>
        /// Read from the root's OrganizationName attribute and written back by Save only when it is
        /// not null.
        /// </summary>
        public string OrganizationName { get; set; }

        #endregion

        #region Public Methods

        /// <summary>
        /// Compares case-insensitively, so "EN" matches a culture whose two-letter name is "en".
        /// </summary>
        public bool Exists(string twoLetterISOLanguageName) {
            return _settingsCollection.Any(s => string.Compare(s.Culture.TwoLetterISOLanguageName, twoLetterISOLanguageName, StringComparison.OrdinalIgnoreCase) == 0);
        }

        /// <summary>
        /// Matches by the culture's two-letter language name, so "de" finds a "de-DE" entry; unlike
        /// Exists, this comparison is case-sensitive.
        /// </summary>
        public LocalizedNotificationSettings GetItem(string twoLetterISOLanguageName) {
            LocalizedNotificationSettings item = _settingsCollection.FirstOrDefault(s => s.Culture.TwoLetterISOLanguageName == twoLetterISOLanguageName);
            // With entries "en-US" (default) and "de-DE", asking for "fr" finds nothing and
            // returns the "en-US" entry; with no default entry the result is null.
            if (item == null) {
                item = _settingsCollection.FirstOrDefault(s => s.IsDefault);
            }
            return item;
        }

        #endregion

        #region IList<T> Members

        public int Count {
            get { return _settingsCollection.Count; }
        }

        public bool IsReadOnly {
            get { return false; }
        }

        public void Insert(int index, LocalizedNotificationSettings item) {
            _settingsCollection.Insert(index, item);
        }

        /// <summary>
        /// An index that is in range and points at the default entry is ignored silently.
        /// </summary>
        public void RemoveAt(int index) {
            if (index >= 0 && index < _settingsCollection.Count) {
                var settings = _settingsCollection[index];
                if (settings != null && settings.IsDefault) {
                    return;
                }
            }

            // An out-of-range index reaches this call unchecked, so List throws
            // ArgumentOutOfRangeException here.
            _settingsCollection.RemoveAt(index);
        }

        public void Add(LocalizedNotificationSettings item) {
            _settingsCollection.Add(item);
        }

        /// <summary>
        /// Adds items one by one with no check on defaults or duplicates; a null sequence throws
        /// when foreach starts.
        /// </summary>
        public void AddRange(IEnumerable<LocalizedNotificationSettings> items) {
            foreach (LocalizedNotificationSettings item in items) {
                _settingsCollection.Add(item);
            }
        }

        /// <summary>
        /// Unlike Remove and RemoveAt, this also removes the default entry.
        /// </summary>
        public void Clear() {
            _settingsCollection.Clear();
        }

        public void CopyTo(LocalizedNotificationSettings[] array, int arrayIndex) {
            _settingsCollection.CopyTo(array, arrayIndex);
        }

        public int IndexOf(LocalizedNotificationSettings item) {
            return _settingsCollection.IndexOf(item);
        }

        public bool Contains(LocalizedNotificationSettings item) {
            return _settingsCollection.Contains(item);
        }

        /// <summary>
        /// Returns false and keeps the item when it is the default entry, the same result as an
        /// item that is not in the list.
        /// </summary>
        public bool Remove(LocalizedNotificationSettings item) {
            if (item != null && item.IsDefault) {
                return false;
            }

            return _settingsCollection.Remove(item);
        }

        public IEnumerator<LocalizedNotificationSettings> GetEnumerator() {
            return _settingsCollection.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() {
            return _settingsCollection.GetEnumerator();
        }

        #endregion

        #region IModel<LocalizedNotificationSettingsCollection> Members

        /// <summary>
        /// Builds a new collection from each item's own Clone; OrganizationName is not carried over
        /// to the copy.
        /// </summary>
        public override LocalizedNotificationSettingsCollection Clone() {
            LocalizedNotificationSettingsCollection clone = new LocalizedNotificationSettingsCollection();
            foreach (LocalizedNotificationSettings item in _settingsCollection) {
                clone.Add(item.Clone());
            }
            return clone;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// A bad document stops the whole parse, but a bad language element only skips that one
        /// language.
        /// </summary>
        private List<LocalizedNotificationSettings> InitializeFromFile(string filename) {
            List<LocalizedNotificationSettings> list = new List<LocalizedNotificationSettings>();

            // A missing file skips parsing and the method returns an empty list.
            if (File.Exists(filename)) {
                try {
                    XmlReaderSettings readerSettings = new XmlReaderSettings();
                    // A document with a DTD makes the reader throw, which the outer catch turns
                    // into an empty or partial list.
                    readerSettings.DtdProcessing = DtdProcessing.Prohibit;
                    // With no resolver, the reader does not load any external resource the file
                    // refers to.
                    readerSettings.XmlResolver = null;
                    readerSettings.IgnoreWhitespace = true;

                    XDocument document;
                    using (XmlReader reader = XmlReader.Create(filename, readerSettings)) {
                        document = XDocument.Load(reader);
                    }
                    // A missing default attribute throws NullReferenceException here, which the
                    // outer catch swallows, so nothing is loaded.
                    string defaultLanguage = document.Root.Attribute("default").Value;
                    // The null-conditional leaves OrganizationName null when the attribute is
                    // absent.
                    OrganizationName = document.Root.Attribute("OrganizationName")?.Value;
                    // The child element names are not checked; every child of the root is read as
                    // a language.
                    var languageElements = document.Root.Elements();
                    foreach (XElement languageElement in languageElements) {
                        // Any failure below skips only the current language, since list.Add is
                        // reached only on success.
                        try {
                            // A language element without a name attribute throws here and is
                            // skipped.
                            string languageProperty = languageElement.Attribute("name").Value;

                            // An unknown culture name makes CultureInfo throw and the language is
                            // skipped. The default flag is an exact, case-sensitive string match
                            // with the root's default attribute, so "en-us" does not match
                            // "en-US".
                            LocalizedNotificationSettings settings = new LocalizedNotificationSettings(new CultureInfo(languageProperty), languageProperty == defaultLanguage);
                            var intentElements = languageElement.Elements();
                            foreach (var intentElement in intentElements) {
                                // A repeated intent element replaces the strings read from the
                                // earlier one.
                                switch (intentElement.Name.LocalName) {
                                    case "Install":
                                        settings.InstallStrings = ReadStrings(intentElement);
                                        break;

                                    case "Uninstall":
                                        settings.UninstallStrings = ReadStrings(intentElement);
                                        break;

                                    case "Update":
                                        settings.UpdateStrings = ReadStrings(intentElement);
                                        break;

                                    // Any unexpected child name drops the whole language through
                                    // the inner catch.
                                    default:
                                        throw new InvalidOperationException("Unknown intent: " + intentElement.Name.LocalName);
                                }
                            }
                            list.Add(settings);
                        }
                        catch (Exception) {
                        }
                    }
                }
                catch (Exception) {
                }
            }
            // Holds the languages parsed before any error, or none.
            return list;
        }

        /// <summary>
        /// Fills a fresh strings object from the child elements. Tokens that do not appear keep
        /// their empty-string defaults, and an unknown token throws to the caller, which drops the
        /// language.
        /// </summary>
        private LocalizedNotificationStrings ReadStrings(XElement intentElement) {
            LocalizedNotificationStrings strings = new LocalizedNotificationStrings();

            var elements = intentElement.Elements();
            foreach (XElement element in elements) {
                // Repeated tokens overwrite each other, so the last occurrence wins.
                switch (element.Name.LocalName) {
                    case "Header":
                        strings.Header = element.Value;
                        break;

                    case "MainText":
                        strings.MainText = element.Value;
                        break;

                    // Item1 comes from Count or Defer and Item2 from Date or Proceed, so the field
                    // each value lands in depends only on this outer element.
                    case "PolicyDefer":
                        Tuple<string, string> tuple1 = ReadStringTuple(element);
                        strings.DeferralPolicyCount = tuple1.Item1;
                        strings.DeferralPolicyDate = tuple1.Item2;
                        break;

                    // Pairs the Defer and Proceed children into the two default-action texts.
                    case "DefaultAction":
                        Tuple<string, string> tuple2 = ReadStringTuple(element);
                        strings.DefaultActionDefer = tuple2.Item1;
                        strings.DefaultActionProceed = tuple2.Item2;
                        break;

                    default:
                        throw new InvalidOperationException("Unknown token: " + element.Name.LocalName);
                }
            }

            return strings;
        }

        /// <summary>
        /// Turns a two-child element into a pair. Count and Defer both fill the first value; Date
        /// and Proceed both fill the second.
        /// </summary>
        private Tuple<string, string> ReadStringTuple(XElement policyElement) {
            string val1 = string.Empty;
            string val2 = string.Empty;
            var policyElements = policyElement.Elements();
            foreach (XElement element in policyElements) {
                switch (element.Name.LocalName) {
                    // Each case only overwrites a local value, so children may come in any order
                    // and missing ones give an empty string.
                    case "Count":
                        val1 = element.Value;
                        break;

                    case "Date":
                        val2 = element.Value;
                        break;

                    // Mapped to the same slot as Count, so a PolicyDefer holding Defer and Proceed
                    // still fills the count and date texts.
                    case "Defer":
                        val1 = element.Value;
                        break;

                    case "Proceed":
                        val2 = element.Value;
                        break;

                    default:
                        throw new InvalidOperationException("Unknown token: " + element.Name.LocalName);
                }
            }
            // For example, a Count of "3" with no Date gives ("3", "").
            return Tuple.Create(val1, val2);
        }

        #endregion

        #region Save Method

        /// <summary>
        /// Checks the filename first, then requires a default entry before the file is touched, so
        /// a failed check leaves any existing file as it was.
        /// </summary>
        public void Save(string filename) {
            if (filename == null) {
                throw new ArgumentNullException("filename");
            }

            if (filename.Length == 0) {
                throw new ArgumentException("Filename cannot be empty.", "filename");
            }

            // An empty collection takes the else branch and removes the file instead of writing an
            // empty root.
            if (_settingsCollection.Count != 0) {
                // Only the first entry flagged as default is written as the root default. On
                // reload, every entry with that culture name is flagged default.
                var defaultLanguage = _settingsCollection.FirstOrDefault(l => l.IsDefault);

                if (defaultLanguage == null) {
                    throw new InvalidOperationException("No default language defined.");
                }

                XmlWriterSettings writerSettings = new XmlWriterSettings();
                writerSettings.Encoding = System.Text.Encoding.UTF8;
                writerSettings.Indent = true;

                // Parent directories are created when missing, so a path into a new folder works.
                FileInfo fileInfo = new FileInfo(filename);
                if (!fileInfo.Directory.Exists) {
                    fileInfo.Directory.Create();
                }

                // FileMode.Create truncates an existing file, and FileShare.None keeps other
                // handles out while writing.
                using (FileStream fileStream = new FileStream(filename, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                using (XmlWriter xmlWriter = XmlWriter.Create(fileStream, writerSettings)) {
                    // True writes standalone="yes" in the XML declaration.
                    xmlWriter.WriteStartDocument(true);

                    xmlWriter.WriteStartElement("Languages");
                    // Writes Culture.Name, the same form written to each name attribute, so the
                    // exact match on reload finds the default again.
                    xmlWriter.WriteAttributeString("default", defaultLanguage.Culture.Name);
                    if (OrganizationName != null) {
                        xmlWriter.WriteAttributeString("OrganizationName", OrganizationName);
                    }
                    // Writes all three intents with every token for each language, even when their
                    // texts are empty, matching the layout the reader expects.
                    foreach (LocalizedNotificationSettings item in _settingsCollection) {
                        xmlWriter.WriteStartElement("Language");
                        xmlWriter.WriteAttributeString("name", item.Culture.Name);

                        // Each intent holds Header, MainText, PolicyDefer with Count and Date, and
                        // DefaultAction with Defer and Proceed, the same tokens the reader maps
                        // back.
                        xmlWriter.WriteStartElement("Install");
                        xmlWriter.WriteElementString("Header", item.InstallStrings.Header);
                        xmlWriter.WriteElementString("MainText", item.InstallStrings.MainText);
                        xmlWriter.WriteStartElement("PolicyDefer");
                        xmlWriter.WriteElementString("Count", item.InstallStrings.DeferralPolicyCount);
                        xmlWriter.WriteElementString("Date", item.InstallStrings.DeferralPolicyDate);
                        xmlWriter.WriteEndElement();
                        xmlWriter.WriteStartElement("DefaultAction");
                        xmlWriter.WriteElementString("Defer", item.InstallStrings.DefaultActionDefer);
                        xmlWriter.WriteElementString("Proceed", item.InstallStrings.DefaultActionProceed);
                        xmlWriter.WriteEndElement();
                        xmlWriter.WriteEndElement();

                        xmlWriter.WriteStartElement("Uninstall");
                        xmlWriter.WriteElementString("Header", item.UninstallStrings.Header);
                        xmlWriter.WriteElementString("MainText", item.UninstallStrings.MainText);
                        xmlWriter.WriteStartElement("PolicyDefer");
                        xmlWriter.WriteElementString("Count", item.UninstallStrings.DeferralPolicyCount);
                        xmlWriter.WriteElementString("Date", item.UninstallStrings.DeferralPolicyDate);
                        xmlWriter.WriteEndElement();
                        xmlWriter.WriteStartElement("DefaultAction");
                        xmlWriter.WriteElementString("Defer", item.UninstallStrings.DefaultActionDefer);
                        xmlWriter.WriteElementString("Proceed", item.UninstallStrings.DefaultActionProceed);
                        xmlWriter.WriteEndElement();
                        xmlWriter.WriteEndElement();

                        xmlWriter.WriteStartElement("Update");
                        xmlWriter.WriteElementString("Header", item.UpdateStrings.Header);
                        xmlWriter.WriteElementString("MainText", item.UpdateStrings.MainText);
                        xmlWriter.WriteStartElement("PolicyDefer");
                        xmlWriter.WriteElementString("Count", item.UpdateStrings.DeferralPolicyCount);
                        xmlWriter.WriteElementString("Date", item.UpdateStrings.DeferralPolicyDate);
                        xmlWriter.WriteEndElement();
                        xmlWriter.WriteStartElement("DefaultAction");
                        xmlWriter.WriteElementString("Defer", item.UpdateStrings.DefaultActionDefer);
                        xmlWriter.WriteElementString("Proceed", item.UpdateStrings.DefaultActionProceed);
                        xmlWriter.WriteEndElement();
                        xmlWriter.WriteEndElement();

                        xmlWriter.WriteEndElement();
                    }
                    // Closes the Languages root.
                    xmlWriter.WriteEndElement();

                    xmlWriter.WriteEndDocument();
                    xmlWriter.Flush();
                    // The writer is also disposed by the using block; the file stream is disposed
                    // after it.
                    xmlWriter.Close();
                }
            }
            else {
                // Only the empty-collection case deletes the file; a path with no file does
                // nothing.
                if (File.Exists(filename)) {
                    File.Delete(filename);
                }
            }
        }

        #endregion Save Method

    }

}
