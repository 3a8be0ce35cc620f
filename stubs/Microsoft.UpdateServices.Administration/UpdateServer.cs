// Stand-in written for this project for the WSUS administration API (Microsoft.UpdateServices.Administration):
// the published updates, their categories and the category subscription. The server folder (see AdminProxy) keeps
// each published update as Updates/<update id>.xml (the package metadata) beside Updates/<update id>.state
// (Revision, Declined, Approved, ArrivalDate lines), its content under WsusContent/UpdateServicesPackages/<update id>,
// the enabled categories in EnabledCategories.txt and the reporting computers in Computers.txt (one a line).
// Categories are read off the published packages: the vendor is the company, its product names the products.
// No SQL database stands behind it. Not the vendor's code.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Microsoft.UpdateServices.Administration
{
    public partial interface IUpdateServer
    {
        string Name { get; }

        int PortNumber { get; }

        bool UseSecureConnection { get; }

        Version Version { get; }

        IDatabaseConfiguration GetDatabaseConfiguration();

        IList<IUpdate> GetUpdates();

        IUpdate GetUpdate(UpdateRevisionId id);

        void DeleteUpdate(Guid updateId);

        IList<IUpdateCategory> GetUpdateCategories();

        ISubscription GetSubscription();

        int GetComputerTargetCount();

        IPublisher GetPublisher(string sdpFile);
    }

    public partial interface IUpdateServerConfiguration
    {
        string LocalContentCachePath { get; }
    }

    public partial interface IUpdate
    {
        UpdateRevisionId Id { get; }

        string Title { get; }

        IList<string> CompanyTitles { get; }

        IList<string> ProductTitles { get; }

        DateTime ArrivalDate { get; }

        DateTime CreationDate { get; }

        bool IsDeclined { get; }

        bool IsApproved { get; }

        bool IsSuperseded { get; }

        void Decline();

        void Undecline();
    }

    public partial class UpdateRevisionId
    {
        public UpdateRevisionId(Guid updateId, int revisionNumber) : this(updateId)
        {
            RevisionNumber = revisionNumber;
        }

        public int RevisionNumber { get; }
    }

    public interface IDatabaseConfiguration
    {
        string ServerName { get; }

        string DatabaseName { get; }

        bool IsUsingWindowsInternalDatabase { get; }
    }

    public interface IUpdateCategory
    {
        Guid Id { get; }

        string Title { get; }

        string Description { get; }

        UpdateCategoryType Type { get; }

        IUpdateCategory GetParentUpdateCategory();
    }

    public interface ISubscription
    {
        IList<IUpdateCategory> GetUpdateCategories();

        void SetUpdateCategories(IList<IUpdateCategory> categories);

        void Save();
    }

    public interface IPublisher
    {
        void MetadataOnlyPublishPackage();

        void PublishSignedPackage(string signedCabFile, string packageDirectoryName);

        void ResignPackage();
    }

    public class WsusObjectNotFoundException : Exception
    {
        public WsusObjectNotFoundException(string message) : base(message)
        {
        }
    }

    internal partial class FolderUpdateServer
    {
        private string UpdatesFolder => Directory.CreateDirectory(Path.Combine(_folder, "Updates")).FullName;

        public string Name => Environment.MachineName;

        public int PortNumber => 8530;

        public bool UseSecureConnection => false;

        public Version Version => typeof(FolderUpdateServer).Assembly.GetName().Version;

        public IDatabaseConfiguration GetDatabaseConfiguration() => new FolderDatabaseConfiguration();

        public IList<IUpdate> GetUpdates()
        {
            return Directory.GetFiles(UpdatesFolder, "*.xml").Select(f => (IUpdate)new FolderUpdate(this, f)).ToList();
        }

        public IUpdate GetUpdate(UpdateRevisionId id)
        {
            string file = Path.Combine(UpdatesFolder, id.UpdateId.ToString("D") + ".xml");
            if (!File.Exists(file))
            {
                throw new WsusObjectNotFoundException($"The update {id.UpdateId:D} was not found on the update server.");
            }

            return new FolderUpdate(this, file);
        }

        public void DeleteUpdate(Guid updateId)
        {
            string file = Path.Combine(UpdatesFolder, updateId.ToString("D") + ".xml");
            if (!File.Exists(file))
            {
                throw new WsusObjectNotFoundException($"The update {updateId:D} was not found on the update server.");
            }

            File.Delete(file);
            File.Delete(Path.ChangeExtension(file, ".state"));
        }

        public IList<IUpdateCategory> GetUpdateCategories()
        {
            var categories = new Dictionary<Guid, IUpdateCategory>();
            foreach (string file in Directory.GetFiles(UpdatesFolder, "*.xml"))
            {
                var package = new SoftwareDistributionPackage(file);
                var company = new FolderCategory(package.VendorName ?? string.Empty, null);
                categories[company.Id] = company;
                foreach (string product in package.ProductNames)
                {
                    var category = new FolderCategory(product, company);
                    categories[category.Id] = category;
                }
            }

            return categories.Values.ToList();
        }

        public ISubscription GetSubscription() => new FolderSubscription(this, Path.Combine(_folder, "EnabledCategories.txt"));

        public int GetComputerTargetCount()
        {
            string file = Path.Combine(_folder, "Computers.txt");
            return File.Exists(file) ? File.ReadAllLines(file).Count(l => !string.IsNullOrWhiteSpace(l)) : 0;
        }

        /// <summary>The package file is the metadata of an update that is already published here.</summary>
        public IPublisher GetPublisher(string sdpFile) => new FolderPublisher(this, sdpFile);

        internal string StoredFile(Guid updateId) => Path.Combine(UpdatesFolder, updateId.ToString("D") + ".xml");

        internal string CertificateFile => Path.Combine(_folder, "SigningCertificate.cer");

        internal string ContentFolder => Path.Combine(_folder, "WsusContent");
    }

    internal partial class FolderUpdateServerConfiguration
    {
        public string LocalContentCachePath => Path.Combine(Path.GetDirectoryName(_certificateFile), "WsusContent");
    }

    internal class FolderDatabaseConfiguration : IDatabaseConfiguration
    {
        public string ServerName => "MICROSOFT##WID";

        public string DatabaseName => "SUSDB";

        public bool IsUsingWindowsInternalDatabase => true;
    }

    internal class FolderCategory : IUpdateCategory
    {
        private readonly IUpdateCategory _parent;

        public FolderCategory(string title, IUpdateCategory parent)
        {
            Title = title;
            _parent = parent;
            // The same name under the same company always gives the same id.
            using (var md5 = MD5.Create())
            {
                Id = new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes((parent?.Title ?? string.Empty) + "/" + title)));
            }
        }

        public Guid Id { get; }

        public string Title { get; }

        public string Description => string.Empty;

        public UpdateCategoryType Type => _parent == null ? UpdateCategoryType.Company : UpdateCategoryType.Product;

        public IUpdateCategory GetParentUpdateCategory() => _parent;
    }

    internal class FolderSubscription : ISubscription
    {
        private readonly FolderUpdateServer _server;
        private readonly string _file;
        private List<Guid> _pending;

        public FolderSubscription(FolderUpdateServer server, string file)
        {
            _server = server;
            _file = file;
        }

        public IList<IUpdateCategory> GetUpdateCategories()
        {
            var enabled = new HashSet<Guid>(File.Exists(_file) ? File.ReadAllLines(_file).Where(l => l.Length > 0).Select(Guid.Parse) : Enumerable.Empty<Guid>());
            return _server.GetUpdateCategories().Where(c => enabled.Contains(c.Id)).ToList();
        }

        public void SetUpdateCategories(IList<IUpdateCategory> categories)
        {
            _pending = categories.Select(c => c.Id).Distinct().ToList();
        }

        public void Save()
        {
            if (_pending != null)
            {
                File.WriteAllLines(_file, _pending.Select(g => g.ToString("D")));
                _pending = null;
            }
        }
    }

    internal class FolderUpdate : IUpdate
    {
        private readonly FolderUpdateServer _server;
        private readonly string _file;
        private readonly SoftwareDistributionPackage _package;
        private readonly Dictionary<string, string> _state;

        public FolderUpdate(FolderUpdateServer server, string file)
        {
            _server = server;
            _file = file;
            _package = new SoftwareDistributionPackage(file);
            _state = ReadState(StateFile);
            if (!_state.ContainsKey("ArrivalDate"))
            {
                _state["ArrivalDate"] = File.GetCreationTimeUtc(file).ToString("o");
            }
        }

        private string StateFile => Path.ChangeExtension(_file, ".state");

        public UpdateRevisionId Id => new UpdateRevisionId(_package.PackageId, int.TryParse(Get("Revision"), out int revision) ? revision : 1);

        public string Title => _package.Title;

        public IList<string> CompanyTitles => new List<string> { _package.VendorName };

        public IList<string> ProductTitles => _package.ProductNames.ToList();

        public DateTime ArrivalDate => DateTime.Parse(Get("ArrivalDate"), null, System.Globalization.DateTimeStyles.RoundtripKind);

        public DateTime CreationDate => _package.CreationDate;

        public bool IsDeclined => Get("Declined") == "True";

        public bool IsApproved => Get("Approved") == "True";

        /// <summary>An update is superseded when another published package names it as superseded.</summary>
        public bool IsSuperseded => _server.GetUpdates().Any(u => u.Id.UpdateId != _package.PackageId && ((FolderUpdate)u)._package.SupersededPackages.Contains(_package.PackageId));

        public IList<Uri> AdditionalInformationUrls => _package.AdditionalInformationUrls;

        public PublicationState PublicationState => _package.PublicationState == PackagePublicationState.Expired ? PublicationState.Expired : PublicationState.Published;

        public UpdateState State => IsDeclined ? UpdateState.Declined : UpdateState.Active;

        public MsrcSeverity MsrcSeverity => Enum.TryParse(_package.SecurityRating.ToString(), out MsrcSeverity severity) ? severity : MsrcSeverity.Unspecified;

        /// <summary>The classification's title as WSUS names it ("Security Updates"); any other value has none.</summary>
        public string UpdateClassificationTitle => _package.PackageUpdateClassification switch
        {
            PackageUpdateClassification.Update => "Updates",
            PackageUpdateClassification.Critical => "Critical Updates",
            PackageUpdateClassification.Security => "Security Updates",
            PackageUpdateClassification.UpdateRollup => "Update Rollups",
            PackageUpdateClassification.FeaturePack => "Feature Packs",
            PackageUpdateClassification.ServicePack => "Service Packs",
            PackageUpdateClassification.Driver => "Drivers",
            PackageUpdateClassification.Tool => "Tools",
            PackageUpdateClassification.Definition => "Definition Updates",
            _ => string.Empty,
        };

        public void ExportPackageMetadata(string path) => File.Copy(_file, path, true);

        public void Decline() => Set("Declined", "True");

        public void Undecline() => Set("Declined", "False");

        private string Get(string key) => _state.TryGetValue(key, out string value) ? value : null;

        private void Set(string key, string value)
        {
            _state[key] = value;
            File.WriteAllLines(StateFile, _state.Select(p => p.Key + "=" + p.Value));
        }

        internal static Dictionary<string, string> ReadState(string file)
        {
            var state = new Dictionary<string, string>();
            if (File.Exists(file))
            {
                foreach (string line in File.ReadAllLines(file))
                {
                    int equals = line.IndexOf('=');
                    if (equals > 0)
                    {
                        state[line.Substring(0, equals)] = line.Substring(equals + 1);
                    }
                }
            }

            return state;
        }
    }

    internal class FolderPublisher : IPublisher
    {
        private readonly FolderUpdateServer _server;
        private readonly SoftwareDistributionPackage _package;
        private readonly string _sdpFile;

        public FolderPublisher(FolderUpdateServer server, string sdpFile)
        {
            _server = server;
            _sdpFile = sdpFile;
            _package = new SoftwareDistributionPackage(sdpFile);
        }

        /// <summary>Replaces the stored metadata of the published update and counts up its revision.</summary>
        public void MetadataOnlyPublishPackage()
        {
            string stored = StoredFile();
            string stateFile = Path.ChangeExtension(stored, ".state");
            Dictionary<string, string> state = FolderUpdate.ReadState(stateFile);
            state["Revision"] = ((int.TryParse(state.TryGetValue("Revision", out string r) ? r : null, out int revision) ? revision : 1) + 1).ToString();
            File.Copy(_sdpFile, stored, true);
            File.WriteAllLines(stateFile, state.Select(p => p.Key + "=" + p.Value));
        }

        /// <summary>
        /// Publishes a new update: its metadata is stored at revision 1 (a known update gets the next revision) and the
        /// CAB, which WsusCabSigning must have signed with the current signing certificate, under
        /// WsusContent/UpdateServicesPackages/packageDirectoryName.
        /// </summary>
        public void PublishSignedPackage(string signedCabFile, string packageDirectoryName)
        {
            WsusCabSigning.Verify(_server.CertificateFile, signedCabFile);
            string contentFolder = Directory.CreateDirectory(Path.Combine(_server.ContentFolder, "UpdateServicesPackages", packageDirectoryName)).FullName;
            File.Copy(signedCabFile, Path.Combine(contentFolder, Path.GetFileName(signedCabFile)), true);
            string stored = _server.StoredFile(_package.PackageId);
            string stateFile = Path.ChangeExtension(stored, ".state");
            Dictionary<string, string> state = FolderUpdate.ReadState(stateFile);
            state["Revision"] = File.Exists(stored) && int.TryParse(state.TryGetValue("Revision", out string r) ? r : null, out int revision) ? (revision + 1).ToString() : "1";
            File.Copy(_sdpFile, stored, true);
            File.WriteAllLines(stateFile, state.Select(p => p.Key + "=" + p.Value));
        }

        /// <summary>Records the current signing certificate for the published update; there must be one.</summary>
        public void ResignPackage()
        {
            string stored = StoredFile();
            if (!File.Exists(_server.CertificateFile))
            {
                throw new InvalidOperationException("No signing certificate is configured on the update server.");
            }

            string stateFile = Path.ChangeExtension(stored, ".state");
            Dictionary<string, string> state = FolderUpdate.ReadState(stateFile);
            using (var sha1 = SHA1.Create())
            {
                state["SigningCertificate"] = BitConverter.ToString(sha1.ComputeHash(File.ReadAllBytes(_server.CertificateFile))).Replace("-", string.Empty);
            }

            File.WriteAllLines(stateFile, state.Select(p => p.Key + "=" + p.Value));
        }

        private string StoredFile()
        {
            string stored = _server.StoredFile(_package.PackageId);
            if (!File.Exists(stored))
            {
                throw new WsusObjectNotFoundException($"The update {_package.PackageId:D} is not published on the update server.");
            }

            return stored;
        }
    }
}
