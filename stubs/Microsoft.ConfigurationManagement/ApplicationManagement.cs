// Stand-in written for this project for the ConfigMgr SDK (Microsoft.ConfigurationManagement.ApplicationManagement
// and .MsiInstaller): the application model as plain objects in memory, with the members the callers use.
// Not the vendor's code.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules;

namespace Microsoft.ConfigurationManagement.ApplicationManagement
{
    public class ObjectId
    {
        public ObjectId(string scope, string name)
        {
            Scope = scope;
            Name = name;
        }

        public string Scope { get; }

        public string Name { get; }
    }

    /// <summary>An object with an id: scope (set from DefaultScope when it is made) and a new unique name.</summary>
    public abstract class NamedObject
    {
        private readonly string _namePrefix;

        protected NamedObject(string namePrefix)
        {
            _namePrefix = namePrefix;
            Scope = DefaultScope;
            Name = namePrefix + "_" + Guid.NewGuid().ToString("D");
        }

        public static string DefaultScope { get; set; }

        public string Scope { get; set; }

        public string Name { get; set; }

        public ObjectId Id => new ObjectId(Scope, Name);

        /// <summary>A deep copy under a new unique name.</summary>
        public NamedObject Copy()
        {
            var copy = (NamedObject)DeepCopy.Of(this);
            copy.Name = _namePrefix + "_" + Guid.NewGuid().ToString("D");
            return copy;
        }
    }

    public class Application : NamedObject
    {
        public Application() : base("Application")
        {
        }

        public string Title { get; set; }

        public string Description { get; set; }

        public string Publisher { get; set; }

        public string SoftwareVersion { get; set; }

        public string ReleaseDate { get; set; }

        public bool AutoInstall { get; set; }

        public bool IsMigratable { get; set; } = true;

        public AppDisplayInfoCollection DisplayInfo { get; } = new AppDisplayInfoCollection();

        public List<DeploymentType> DeploymentTypes { get; } = new List<DeploymentType>();

        /// <summary>Throws when the application has no title, or a deployment type has no installer.</summary>
        public void Validate()
        {
            if (string.IsNullOrEmpty(Title))
            {
                throw new InvalidOperationException("The application " + Name + " has no title.");
            }

            DeploymentType incomplete = DeploymentTypes.FirstOrDefault(d => d.Installer == null);
            if (incomplete != null)
            {
                throw new InvalidOperationException("The deployment type " + incomplete.Title + " has no installer.");
            }
        }
    }

    public class AppDisplayInfoCollection : List<AppDisplayInfo>
    {
        public string DefaultLanguage { get; set; }
    }

    public class AppDisplayInfo
    {
        public string Title { get; set; }

        public string Description { get; set; }

        public string Publisher { get; set; }

        public string Version { get; set; }

        public string ReleaseDate { get; set; }

        public string Language { get; set; }

        public List<string> UserCategories { get; set; } = new List<string>();

        public List<string> Tags { get; } = new List<string>();

        public Icon Icon { get; set; }

        public Uri InfoUrl { get; set; }

        public Uri PrivacyUrl { get; set; }
    }

    /// <summary>An application icon, kept as PNG bytes.</summary>
    public class Icon
    {
        public Icon(byte[] data)
        {
            Data = data;
        }

        public byte[] Data { get; }

        public static implicit operator Icon(System.Drawing.Image image)
        {
            if (image == null)
            {
                return null;
            }

            using (var stream = new MemoryStream())
            {
                image.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                return new Icon(stream.ToArray());
            }
        }
    }

    public class DeploymentType : NamedObject
    {
        public DeploymentType(Installer installer, string technology, string hostType) : base("DeploymentType")
        {
            Installer = installer;
            Technology = technology;
            HostType = hostType;
        }

        public string Technology { get; }

        public string HostType { get; }

        public string Title { get; set; }

        public Installer Installer { get; set; }

        public List<Rule> Requirements { get; } = new List<Rule>();

        public List<DeploymentTypeRule> Dependencies { get; } = new List<DeploymentTypeRule>();

        public List<DeploymentTypeRule> Supersedes { get; } = new List<DeploymentTypeRule>();

        public NonMigratableReasons NonMigratableReason { get; } = new NonMigratableReasons();
    }

    public class NonMigratableReasons : Dictionary<ApplicationExternalErrorType, string>
    {
    }

    public enum ApplicationExternalErrorType
    {
        InvalidPackageDocument
    }

    public abstract class Installer
    {
        public List<Content> Contents { get; } = new List<Content>();

        public ContentRef InstallContent { get; set; }

        public ContentRef UninstallContent { get; set; }

        public IList<ExitCode> ExitCodes
        {
            get => _exitCodes;
            set => _exitCodes = new List<ExitCode>(value ?? Enumerable.Empty<ExitCode>());
        }

        private List<ExitCode> _exitCodes = new List<ExitCode>();
    }

    public class ScriptInstaller : Installer
    {
        public string InstallCommandLine { get; set; }

        public string UninstallCommandLine { get; set; }

        public string RepairCommandLine { get; set; }

        public Script DetectionScript { get; set; }

        public ExecutionContext ExecutionContext { get; set; }

        public UserInteractionMode UserInteractionMode { get; set; }

        public PostExecutionBehavior PostInstallBehavior { get; set; }

        public bool? RequiresLogOn { get; set; }

        public bool RequiresUserInteraction { get; set; }

        public bool RedirectCommandLine { get; set; }

        public int ExecuteTime { get; set; }

        public int MaxExecuteTime { get; set; }

        public ProcessDetection InstallProcessDetection { get; } = new ProcessDetection();
    }

    public class ProcessDetection
    {
        public List<ProcessInformation> ProcessList { get; } = new List<ProcessInformation>();
    }

    public class ProcessInformation
    {
        public string Name { get; set; }

        public List<ProcessDisplayName> DisplayInfo { get; } = new List<ProcessDisplayName>();
    }

    public class ProcessDisplayName
    {
        public string DisplayName { get; set; }

        public string Language { get; set; }
    }

    public class ExitCode
    {
        public int Code { get; set; }

        public ExitCodeClass Class { get; set; }

        public string Description { get; set; }
    }

    public enum ExitCodeClass
    {
        Success,
        Failure,
        SoftReboot,
        HardReboot,
        FastRetry
    }

    public class Script
    {
        public string Text { get; set; }

        public string Language { get; set; }
    }

    public enum ScriptLanguage
    {
        PowerShell
    }

    /// <summary>The callers parse these by the names of their own installation behaviors.</summary>
    public enum ExecutionContext
    {
        User,
        System,
        Any
    }

    /// <summary>The callers parse these by the names of their own program visibilities.</summary>
    public enum UserInteractionMode
    {
        Maximized,
        Normal,
        Minimized,
        Hidden
    }

    /// <summary>The callers parse these by the names of their own restart behaviors.</summary>
    public enum PostExecutionBehavior
    {
        BasedOnExitCode,
        NoAction,
        ProgramReboot,
        ForceReboot
    }

    public class Content
    {
        public string Id { get; set; } = "Content_" + Guid.NewGuid().ToString("D");

        public string Location { get; set; }

        public ContentHandlingMode OnSlowNetwork { get; set; }

        public bool FallbackToUnprotectedDP { get; set; }

        public List<ContentFile> Files { get; } = new List<ContentFile>();

        public Content Copy()
        {
            return (Content)DeepCopy.Of(this);
        }
    }

    public enum ContentHandlingMode
    {
        DoNothing,
        Download
    }

    public class ContentFile
    {
        public string Name { get; set; }

        public long Size { get; set; }
    }

    public class ContentRef
    {
        public ContentRef(Content content)
        {
            Content = content;
        }

        public Content Content { get; }
    }

    public static class ContentImporter
    {
        /// <summary>Content at the folder, listing each file by its path under the folder and its size.</summary>
        public static Content CreateContentFromFolder(string folder)
        {
            var root = new DirectoryInfo(folder);
            var content = new Content { Location = root.FullName };
            foreach (FileInfo file in root.EnumerateFiles("*", SearchOption.AllDirectories))
            {
                content.Files.Add(new ContentFile { Name = file.FullName.Substring(root.FullName.Length).TrimStart(Path.DirectorySeparatorChar), Size = file.Length });
            }

            return content;
        }
    }

    public class EmptyListException : Exception
    {
        public EmptyListException(string listName) : base("The list " + listName + " is empty.")
        {
        }
    }

    /// <summary>Copies an object graph of this model: lists and model objects are copied, other values shared.</summary>
    internal static class DeepCopy
    {
        public static object Of(object source)
        {
            return Of(source, new Dictionary<object, object>(ReferenceComparer.Instance));
        }

        private static object Of(object source, Dictionary<object, object> copies)
        {
            if (source == null || source is string || source.GetType().IsValueType || source is Uri)
            {
                return source;
            }

            if (copies.TryGetValue(source, out object done))
            {
                return done;
            }

            if (source is Array array)
            {
                var items = (Array)array.Clone();
                copies[source] = items;
                for (int i = 0; i < items.Length; i++)
                {
                    items.SetValue(Of(array.GetValue(i), copies), i);
                }

                return items;
            }

            Type type = source.GetType();
            object copy = System.Runtime.Serialization.FormatterServices.GetUninitializedObject(type);
            copies[source] = copy;
            for (Type t = type; t != null && t != typeof(object); t = t.BaseType)
            {
                foreach (FieldInfo field in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    field.SetValue(copy, Of(field.GetValue(source), copies));
                }
            }

            return copy;
        }

        private sealed class ReferenceComparer : IEqualityComparer<object>
        {
            public static readonly ReferenceComparer Instance = new ReferenceComparer();

            public new bool Equals(object x, object y) => ReferenceEquals(x, y);

            public int GetHashCode(object obj) => System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj);
        }
    }
}

namespace Microsoft.ConfigurationManagement.ApplicationManagement.MsiInstaller
{
    public class MsiInstaller : ScriptInstaller
    {
    }
}
