/*
 * Holds the result of one publishing task and renders it for notifications. A task can be based on
 * a software distribution package, a package, or just a title. Constructors set the task kind,
 * status, cause and error text. SetInfoFromSdp then copies title, version, update id, CVE ids, an
 * info link, severity and classification from the package, and the package overloads add product
 * and icon data. Two static tables pair online-content and local-content task kinds; they drive
 * both switching the content source and the local-content test. Output helpers build HTML or
 * markdown CVE links, a category description cached per task kind for all instances, a task label,
 * and Intune assignment text grouped by intent.
 */
using Microsoft.UpdateServices.Administration;
using PelbeFen;
using TordeNia;
using TordeNia.Intune;
using TorriLor;
using evlaDex.Shared.Models;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using static PelbeFen.Enums;

namespace AlroRex.Notifications;

public class Notification : Model<Notification>, IComparable
{
    #region Fields

    /// <summary>
    /// Link value that the MoreInfoURL setter treats as "no link"; a match, ignoring case, is
    /// stored as empty.
    /// </summary>
    private const string DEFAULT_PATCH_URL = "https://updates-vendor.example/";
    private readonly char[] _trimChars = [' ', ','];
    private string _moreInfoUrl = string.Empty;
    /// <summary>
    /// Shared by every instance and thread: one description per task kind, filled lazily by
    /// GetNotificationCategoryDescription, including empty strings for kinds whose lookup failed.
    /// </summary>
    private static readonly ConcurrentDictionary<TaskKind, string> _categoryDescriptionCache = new();

    /// <summary>
    /// Maps each online-content task kind to its local-content twin; ChangeContentSource reads it
    /// when switching to local. Kinds not listed, such as revisions or pauses, have no twin and are
    /// left as they are.
    /// </summary>
    private static readonly Dictionary<TaskKind, TaskKind> _localContentMapping = new()
    {
        { TaskKind.PackageCreationWithOnlineContent, TaskKind.PackageCreationWithLocalContent },
        { TaskKind.PackageUpdateWithOnlineContent, TaskKind.PackageUpdateWithLocalContent },
        { TaskKind.UpdateFullPublicationWithOnlineContent, TaskKind.UpdateFullPublicationWithLocalContent },
        { TaskKind.IntuneAppCreationWithOnlineContent, TaskKind.IntuneAppCreationWithLocalContent },
        { TaskKind.IntuneAppUpdateWithOnlineContent, TaskKind.IntuneAppUpdateWithLocalContent },
        { TaskKind.IntuneUpdateCreationWithOnlineContent, TaskKind.IntuneUpdateCreationWithLocalContent },
        { TaskKind.IntuneUpdateUpdateWithOnlineContent, TaskKind.IntuneUpdateUpdateWithLocalContent }
    };

    /// <summary>
    /// Inverse of the table above, keyed by local kinds. Its keys also define IsLocalContent, so a
    /// new local kind must be added to both tables to be both recognised and switchable.
    /// </summary>
    private static readonly Dictionary<TaskKind, TaskKind> _onlineContentMapping = new()
    {
        { TaskKind.PackageCreationWithLocalContent, TaskKind.PackageCreationWithOnlineContent },
        { TaskKind.PackageUpdateWithLocalContent, TaskKind.PackageUpdateWithOnlineContent },
        { TaskKind.UpdateFullPublicationWithLocalContent, TaskKind.UpdateFullPublicationWithOnlineContent },
        { TaskKind.IntuneAppCreationWithLocalContent, TaskKind.IntuneAppCreationWithOnlineContent },
        { TaskKind.IntuneAppUpdateWithLocalContent, TaskKind.IntuneAppUpdateWithOnlineContent },
        { TaskKind.IntuneUpdateCreationWithLocalContent, TaskKind.IntuneUpdateCreationWithOnlineContent },
        { TaskKind.IntuneUpdateUpdateWithLocalContent, TaskKind.IntuneUpdateUpdateWithOnlineContent }
    };

    #endregion Fields

    #region Constructors

    /// <summary>
    /// Minimal construction: only the task kind is set; status and cause keep their type defaults
    /// and the text fields stay empty.
    /// </summary>
    public Notification(TaskKind taskType)
    {
        this.TaskType = taskType;
    }

    /// <summary>
    /// Failure-style construction from a package; the package-derived fields are filled last by
    /// SetInfoFromSdp, which leaves them at their defaults when sdp is null.
    /// </summary>
    public Notification(TaskKind taskType, SoftwareDistributionPackage sdp, PublishingResult operationStatus, Causes failCause, string errMsg)
    {
        this.TaskType = taskType;
        Cause = failCause;
        Status = operationStatus;
        ErrorMessage = errMsg;
        this.SetInfoFromSdp(sdp);
    }

    /// <summary>
    /// Runs the package-based constructor on package.Sdp first, then adds product data from the
    /// matching search pattern. The icon is taken only from the first display entry and only when
    /// it is non-empty; otherwise IconUrl stays empty.
    /// </summary>
    public Notification(TaskKind taskType, Package package, PublishingResult operationStatus, Causes failCause, string errMsg)
        : this(taskType, package.Sdp, operationStatus, failCause, errMsg)
    {
        Product = package.MatchingSearchPattern.Product;
        ProductId = package.MatchingSearchPattern.ProductId;
        if (package.MatchingSearchPattern.DisplayInfoCollection.Any()
            && !string.IsNullOrEmpty(package.MatchingSearchPattern.DisplayInfoCollection[0].IconURL))
        {
            IconUrl = package.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
        }
    }

    /// <summary>
    /// Success-style twin of the overload above: the chained constructor sets Cause to Success and
    /// clears the error, then the same product and icon rules apply.
    /// </summary>
    public Notification(TaskKind taskType, Package package, PublishingResult operationStatus)
        : this(taskType, package.Sdp, operationStatus)
    {
        Product = package.MatchingSearchPattern.Product;
        ProductId = package.MatchingSearchPattern.ProductId;
        if (package.MatchingSearchPattern.DisplayInfoCollection.Any()
            && !string.IsNullOrEmpty(package.MatchingSearchPattern.DisplayInfoCollection[0].IconURL))
        {
            IconUrl = package.MatchingSearchPattern.DisplayInfoCollection[0].IconURL;
        }
    }

    /// <summary>
    /// Success-style construction: Cause is Success and the error text is empty.
    /// </summary>
    public Notification(TaskKind taskType, SoftwareDistributionPackage sdp, PublishingResult operationStatus)
    {
        this.TaskType = taskType;
        Cause = Causes.Success;
        Status = operationStatus;
        ErrorMessage = string.Empty;
        this.SetInfoFromSdp(sdp);
    }

    /// <summary>
    /// Title-only failure construction; no version, update id, CVE or link fields are filled.
    /// </summary>
    public Notification(TaskKind taskType, string title, PublishingResult operationStatus, Causes failCause, string errMsg)
    {
        this.TaskType = taskType;
        Title = title;
        Status = operationStatus;
        Cause = failCause;
        ErrorMessage = errMsg;
    }

    /// <summary>
    /// Title-only counterpart of the package success constructor; package-derived fields stay
    /// empty.
    /// </summary>
    public Notification(TaskKind taskType, string updateTitle, PublishingResult operationStatus)
    {
        this.TaskType = taskType;
        Title = updateTitle;
        Status = operationStatus;
        Cause = Causes.Success;
        ErrorMessage = string.Empty;
    }

    #endregion Constructors

    #region Properties

    public string Classification { get; set; } = string.Empty;
    /// <summary>
    /// Filled by SetInfoFromSdp with blank ids skipped; both CVE link builders read it and return
    /// empty when it has no entries.
    /// </summary>
    public List<string> CVEids { get; } = [];
    public Causes Cause { get; set; }
    public string ErrorMessage { get; set; } = string.Empty;
    public string IconUrl { get; set; } = string.Empty;
    /// <summary>
    /// Read by GetTextFormatedIntuneAssignments; having no setter, it is filled by adding to the
    /// list.
    /// </summary>
    public List<IntuneAssignment> IntuneAssignments { get; } = [];

    public string MoreInfoURL
    {
        get => this._moreInfoUrl;
        // Null, empty or the default patch link are stored as empty, so readers need only an
        // emptiness test to know whether a real link exists. Example: assigning the default link
        // in upper case still yields empty.
        set => this._moreInfoUrl = !string.IsNullOrEmpty(value) && !string.Equals(value, DEFAULT_PATCH_URL, StringComparison.OrdinalIgnoreCase) ? value : string.Empty;
    }

    public string Product { get; set; } = string.Empty;
    public string ReleaseNotes { get; set; } = string.Empty;
    public DateTime ResumeDate { get; set; }
    public long Size { get; set; }
    public PublishingResult Status { get; set; }
    public string Severity { get; set; } = string.Empty;
    public TaskKind TaskType { get; set; }
    public string TenantFriendlyName { get; set; } = string.Empty;
    public string Title { get; set; } = string.Empty;
    public Guid UpdateId { get; set; } = Guid.Empty;
    public string Vendor { get; set; } = string.Empty;
    public string Version { get; set; } = string.Empty;
    /// <summary>
    /// Captured as local time when the object is created, not when the task ran, unless a caller
    /// overwrites it.
    /// </summary>
    public DateTime WhenHappened { get; set; } = DateTime.Now;

    public Guid TenantId { get; set; }

    public string Win32AppId { get; set; } = string.Empty;

    public string ConfigMgrPackageId { get; set; } = string.Empty;

    public string ConfigMgrModelName { get; set; } = string.Empty;

    /// <summary>
    /// True only for the seven local-content kinds, which are the keys of the online mapping;
    /// revisions, pauses and other kinds report false.
    /// </summary>
    public bool IsLocalContent => _onlineContentMapping.ContainsKey(TaskType);

    public Guid? ProductId { get; set; }

    #endregion Properties

    #region Methods

    /// <summary>
    /// Returns an HTML anchor element linking to the CVE record on cve.org.
    /// </summary>
    public static string GetCveLink(string cveId) => $"<a href=\"https://www.cve.org/CVERecord?id={cveId}\">{cveId}</a>";

    /// <summary>
    /// Swaps the TaskKind between online and local equivalents using a dictionary lookup.
    /// </summary>
    public void ChangeContentSource(ContentSource newSource)
    {
        // Switching to Local looks the current kind up among online kinds; any other value looks
        // it up among local kinds. Example: PackageUpdateWithOnlineContent with Local becomes
        // PackageUpdateWithLocalContent; calling again with Local finds no key and leaves it
        // unchanged.
        var mapping = newSource == ContentSource.Local ? _localContentMapping : _onlineContentMapping;
        if (mapping.TryGetValue(TaskType, out var mapped))
        {
            TaskType = mapped;
        }
    }

    /// <summary>
    /// Implements the IComparable interface.
    /// </summary>
    public int CompareTo(object obj)
    {
        // A null or non-Notification argument gives 1, placing this instance after it; otherwise
        // the order is by Title ignoring case.
        var notification = obj as Notification;
        if (notification is null)
        {
            return 1;
        }

        return string.Compare(Title, notification.Title, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Concatenates CVE IDs as HTML anchor links separated by ', '.
    /// </summary>
    public string GetCveLink()
    {
        // An empty list yields an empty string; only a populated list is rendered.
        if (CVEids?.Count == 0)
        {
            return string.Empty;
        }

        var sb = new StringBuilder();
        foreach (var cveId in this.CVEids)
        {
            // An id whose link cannot be built is skipped silently, so the result can hold fewer
            // links than there are ids.
            try
            {
                sb.Append(GetCveLink(cveId)).Append(", ");
            }
            catch
            {
                // no-op
            }
        }

        // Drops the trailing separator. Example: ids A and B give "linkA, linkB, " which becomes
        // "linkA, linkB". If every id failed, the builder is empty and nothing is trimmed.
        if (sb.Length > 2)
        {
            sb.Length -= 2;
        }

        return sb.ToString();
    }

    public string GetCveMarkdownLink(IMarkdownConverter converter)
    {
        if (CVEids?.Count == 0)
        {
            return string.Empty;
        }

        var sb = new StringBuilder();
        foreach (var cveId in CVEids)
        {
            try
            {
                var link = new MarkdownLink(cveId, $"https://www.cve.org/CVERecord?id={cveId}", converter);
                // Each link is written with a leading space and a trailing comma, so links X and Y
                // give " X, Y" once the last comma is removed below; the result keeps its leading
                // space.
                sb.Append(' ').Append(link).Append(',');
            }
            catch
            {
                // no-op
            }
        }

        // Removes only the final comma; if every link failed, the empty builder is returned as an
        // empty string.
        if (sb.Length > 0 && sb[sb.Length - 1] == ',')
        {
            sb.Length--;
        }

        return sb.ToString();
    }

    /// <summary>
    /// Gets the description for the notification category (cached via ConcurrentDictionary).
    /// </summary>
    public string GetNotificationCategoryDescription()
    {
        // The factory is static so it captures no instance state. ConcurrentDictionary may run it
        // more than once for the same key under contention, so it must stay free of side effects.
        return _categoryDescriptionCache.GetOrAdd(TaskType, static taskType =>
        {
            try
            {
                var attr = taskType.GetAttribute<NotificationTagAttribute>();
                return attr?.Category.GetDescription() ?? string.Empty;
            }
            catch
            {
                // A failed attribute lookup is cached as an empty string, so that kind is never
                // looked up again for the life of the process.
                return string.Empty;
            }
        });
    }

    /// <summary>
    /// Gets the formatted Intune assignments as a text block.
    /// </summary>
    public string GetTextFormatedIntuneAssignments(MessagingSystem provider)
    {
        // An empty list gives an empty string; otherwise one line per intent is produced, joined
        // with CRLF.
        if (IntuneAssignments == null || IntuneAssignments.Count == 0)
        {
            return string.Empty;
        }

        var sections = new List<string>();

        // Assignments with a blank GroupName are dropped before labeling, except All Users or
        // All Devices targets, which need no group name. A null intent is grouped with the empty
        // intent, and groups are ordered by intent ignoring case.
        foreach (var intentGroup in IntuneAssignments
            .Where(a => !string.IsNullOrWhiteSpace(a.GroupName)
                || a.Mode == deviceAndAppManagementAssignmentTarget.GroupType.AllUsers
                || a.Mode == deviceAndAppManagementAssignmentTarget.GroupType.AllDevices)
            .GroupBy(a => a.Intent ?? string.Empty)
            .OrderBy(g => g.Key, StringComparer.OrdinalIgnoreCase))
        {
            var groupNames = intentGroup
                .Select(GetAssignmentTargetLabel)
                .Where(name => !string.IsNullOrWhiteSpace(name))
                .ToList();

            if (groupNames.Count == 0)
            {
                continue;
            }

            // A blank intent is shown as "Assigned" and sorts first; other intents are title-cased
            // with the current culture. Example: Sales (required), an All Devices target
            // (available) and an excluded Temp group (required) give "Available: All Devices" then
            // "Required: Sales, Temp (Excluded)".
            var sectionName = string.IsNullOrWhiteSpace(intentGroup.Key)
                ? "Assigned"
                : CultureInfo.CurrentCulture.TextInfo.ToTitleCase(intentGroup.Key);

            sections.Add($"{sectionName}: {string.Join(", ", groupNames)}");
        }

        return string.Join("\r\n", sections);
    }

    private static string GetAssignmentTargetLabel(IntuneAssignment assignment)
    {
        // All Users and All Devices get fixed labels that ignore GroupName, and excluded groups
        // get a suffix; every other mode shows the group name unchanged.
        return assignment.Mode switch
        {
            deviceAndAppManagementAssignmentTarget.GroupType.AllUsers => "All Users",
            deviceAndAppManagementAssignmentTarget.GroupType.AllDevices => "All Devices",
            deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup => $"{assignment.GroupName} (Excluded)",
            _ => assignment.GroupName
        };
    }

    /// <summary>
    /// Returns a display string for this notification's task type.
    /// </summary>
    public string TaskKindToString()
    {
        // Online and local variants of a task share one label, so the text does not reveal the
        // content source; kinds not listed fall back to the enum member name.
        return TaskType switch
        {
            TaskKind.PackageCreationWithOnlineContent or TaskKind.PackageCreationWithLocalContent => "ConfigMgr Application Created",
            TaskKind.PackageRevision => "ConfigMgr Application Revised",
            TaskKind.PackageUpdateWithOnlineContent or TaskKind.PackageUpdateWithLocalContent => "ConfigMgr Application Updated",
            TaskKind.UpdateExpiration => "WSUS Update Expired",
            TaskKind.UpdateFullPublicationWithOnlineContent or TaskKind.UpdateFullPublicationWithLocalContent or TaskKind.UpdateMetaPublication => "WSUS Update Published",
            TaskKind.UpdateRevision => "WSUS Update Revised",
            TaskKind.DiskSpaceChecking => "Disk Space Checking",
            TaskKind.IntuneAppCreationWithOnlineContent or TaskKind.IntuneAppCreationWithLocalContent => "Intune Application Created",
            TaskKind.IntuneAppUpdateWithOnlineContent or TaskKind.IntuneAppUpdateWithLocalContent => "Intune Application Updated",
            TaskKind.IntuneUpdateCreationWithOnlineContent or TaskKind.IntuneUpdateCreationWithLocalContent => "Intune Update Created",
            TaskKind.IntuneUpdateUpdateWithOnlineContent or TaskKind.IntuneUpdateUpdateWithLocalContent => "Intune Update Updated",
            TaskKind.IntuneAppPaused => "Intune Application Paused",
            TaskKind.IntuneUpdatePaused => "Intune Update Paused",
            TaskKind.UpdatePaused => "WSUS Update Paused",
            TaskKind.PackagePaused => "ConfigMgr Application Paused",
            _ => TaskType.ToString(),
        };
    }

    /// <summary>
    /// Determines if this notification is a member of the specified category.
    /// </summary>
    public bool TestNotificationCategory(TaskCategory category)
    {
        // Starts false, so a missing attribute, a different category or an exception all report no
        // match.
        bool bMatch = false;
        try
        {
            var attribute = TaskType.GetAttribute<NotificationTagAttribute>();
            bMatch = attribute?.Category == category;
        }
        catch
        {
            // no-op
        }
        return bMatch;
    }

    #endregion Methods

    #region Private Methods

    private void SetInfoFromSdp(SoftwareDistributionPackage sdp)
    {
        if (sdp is null)
        {
            return;
        }

        // Version is derived from the cleaned title text, not from a separate package field.
        var cleanTitle = sdp.GetCleanTitle();
        Title = cleanTitle;
        Version = cleanTitle.ExtractReleaseNumber();

        // Without a package this step is never reached and UpdateId stays Guid.Empty.
        UpdateId = sdp.PackageId;

        // Ids are appended to the existing list, not replaced, and blank ones are skipped.
        if (sdp.CommonVulnerabilitiesIds is not null && sdp.CommonVulnerabilitiesIds.Count > 0)
        {
            foreach (var cveId in sdp.CommonVulnerabilitiesIds)
            {
                if (!string.IsNullOrWhiteSpace(cveId))
                {
                    CVEids.Add(cveId);
                }
            }
        }

        if (sdp.AdditionalInformationUrls is not null && sdp.AdditionalInformationUrls.Count > 0)
        {
            // Only the first additional link is used, and it goes through the MoreInfoURL setter,
            // so the default patch link ends up as empty.
            MoreInfoURL = sdp.AdditionalInformationUrls[0].ToString();
        }

        // An Unknown rating leaves Severity empty rather than storing the word Unknown;
        // Classification below follows the same rule.
        if (sdp.SecurityRating != SecurityRating.Unknown)
        {
            Severity = sdp.SecurityRating.ToString();
        }

        if (sdp.PackageUpdateClassification != PackageUpdateClassification.Unknown)
        {
            // Critical and Security use their member names; every other value uses the enum's
            // ToString.
            Classification = sdp.PackageUpdateClassification switch
            {
                PackageUpdateClassification.Critical => nameof(PackageUpdateClassification.Critical),
                PackageUpdateClassification.Security => nameof(PackageUpdateClassification.Security),
                _ => sdp.PackageUpdateClassification.ToString()
            };
        }
    }


    #endregion Private Methods

    #region Nested Types

    /// <summary>
    /// One Intune target of an app or update. Because this is a struct, an element read from
    /// IntuneAssignments is a copy, so changing it means writing the changed value back into the
    /// list.
    /// </summary>
    public struct IntuneAssignment : IComparable
    {
        #region Fields

        private string _groupName;
        private string _intent;
        private deviceAndAppManagementAssignmentTarget.GroupType _mode;
        private Enums.IntuneAssignmentSource _source;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Defaults to an included group with the default source, so only group name and intent are
        /// needed for the common case.
        /// </summary>
        public IntuneAssignment(string groupName, string intent, Enums.IntuneAssignmentSource source = default, deviceAndAppManagementAssignmentTarget.GroupType mode = deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup)
        {
            _groupName = groupName;
            _intent = intent;
            _source = source;
            _mode = mode;
        }

        #endregion Constructors

        #region Properties

        public string GroupName
        {
            readonly get => this._groupName;
            set => this._groupName = value;
        }

        public string Intent
        {
            readonly get => this._intent;
            set => this._intent = value;
        }

        public deviceAndAppManagementAssignmentTarget.GroupType Mode
        {
            readonly get => this._mode;
            set => this._mode = value;
        }

        public Enums.IntuneAssignmentSource Source
        {
            readonly get => this._source;
            set => this._source = value;
        }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Orders by Intent ignoring case; group name, mode and source play no part, so assignments
        /// with equal intents compare as equal.
        /// </summary>
        public readonly int CompareTo(object obj)
        {
            var other = (IntuneAssignment)obj;
            return string.Compare(this.Intent, other.Intent, StringComparison.OrdinalIgnoreCase);
        }

        #endregion Methods
    }

    #endregion Nested Types
}
