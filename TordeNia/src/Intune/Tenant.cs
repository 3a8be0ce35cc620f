/*
 * Holds one tenant's settings for publishing applications and updates, and derives lists and flags
 * from them. Clone starts from a shallow copy, then gives the copy new lists, dictionaries and
 * settings objects built from each element's own Clone. GetReferencedFilesAndFolders and
 * GetScriptList walk only EnabledApplications and EnabledUpdates, and flatten each entry into one
 * text record joined with the current culture's list separator. ShouldProcess and ShouldPersist
 * decide from the authentication settings and the six pattern lists whether the tenant counts as
 * in use or worth saving.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Xml.Serialization;
using static PelbeFen.Enums;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace TordeNia.Intune
{
    public class Tenant : Model<Tenant>
    {
        public int ApplicationThresholdBasedOnScan { get; set; } = 1;
        public bool AutoEnrollApplicationsBasedOnScan { get; set; } = false;
        public bool AutoEnrollUpdatesBasedOnScan { get; set; } = false;
        public TenantAuth AuthenticationSettings { get; set; } = new TenantAuth();
        public List<IntuneDynamicAssignmentRule> AutomaticDeploymentRules { get; set; } = new List<IntuneDynamicAssignmentRule>();
        public string CompanyLogoPath { get; set; }
        /// <summary>
        /// These six dictionaries are keyed by string, and Clone rebuilds each one entry by entry
        /// with cloned values.
        /// </summary>
        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForCustomIntuneApps { get; set; } = new Dictionary<string, RightClickOptions>();
        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForCustomIntuneUpdates { get; set; } = new Dictionary<string, RightClickOptions>();
        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForIntuneApps { get; set; } = new Dictionary<string, RightClickOptions>();
        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForIntuneUpdates { get; set; } = new Dictionary<string, RightClickOptions>();
        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForWinGetIntuneApps { get; set; } = new Dictionary<string, RightClickOptions>();
        public Dictionary<string, RightClickOptions> DefaultRightClickOptionsForWinGetIntuneUpdates { get; set; } = new Dictionary<string, RightClickOptions>();
        public bool EnableApplicationsPublishing { get; set; }
        /// <summary>
        /// All six SearchPattern lists count toward ShouldProcess, but only EnabledApplications and
        /// EnabledUpdates feed SelectiveSync, GetReferencedFilesAndFolders and GetScriptList.
        /// </summary>
        public List<SearchPattern> EnabledApplications { get; set; } = new List<SearchPattern>();
        public List<SearchPattern> EnabledCustomApplications { get; set; } = new List<SearchPattern>();
        public bool EnableUpdatesPublishing { get; set; }
        public List<SearchPattern> EnabledUpdates { get; set; } = new List<SearchPattern>();
        public List<SearchPattern> EnabledCustomUpdates { get; set; } = new List<SearchPattern>();
        public List<SearchPattern> EnabledWinGetApplications { get; set; } = new List<SearchPattern>();
        public List<SearchPattern> EnabledWinGetUpdates { get; set; } = new List<SearchPattern>();
        public Guid EntraTenantId { get; set; }
        /// <summary>
        /// Excluded from XML serialization, so a load error exists only at run time and is never
        /// written back with the tenant.
        /// </summary>
        [XmlIgnore]
        public string LoadErrorMessage { get; set; }
        /// <summary>
        /// True for any non-null, non-empty message; an empty string counts as no error.
        /// </summary>
        [XmlIgnore]
        public bool HasLoadError => !string.IsNullOrEmpty(LoadErrorMessage);
        /// <summary>
        /// A fresh Guid is made on construction, but XmlSerializer assigns the stored value after
        /// construction, so a loaded tenant keeps its saved Id.
        /// </summary>
        public Guid Id { get; set; } = Guid.NewGuid();
        public bool IsFavorite { get; set; }
        public string IconRelativePath { get; set; }
        public string OrganizationName { get; set; }
        public bool OverrideCompanyLogoPath { get; set; }
        public bool OverrideEnduserNotificationLocalization { get; set; }
        public string LastSelectedNotificationLanguage { get; set; }
        public ScriptRunnerEnums.NotificationIntent LastSelectedNotificationIntent { get; set; }
        public PublishingOptions PublishingSettings { get; set; } = new PublishingOptions();
        /// <summary>
        /// Rebuilt on every read, so changes to the returned dictionary or its lists are not kept.
        /// Each entry holds the Product of every pattern whose PublishNow is true; with patterns A
        /// (true) and B (false) in EnabledApplications, IntuneApp maps to a list holding only A's
        /// product.
        /// </summary>
        public Dictionary<ProductType, List<string>> SelectiveSync => new Dictionary<ProductType, List<string>>
        {
            {
                ProductType.IntuneApp, EnabledApplications.Where(x => x.PublishNow == true).Select(x => x.Product).ToList() ?? new List<string>()
            },
            {
                ProductType.IntuneUpdate, EnabledUpdates.Where(x => x.PublishNow == true).Select(x => x.Product).ToList() ?? new List<string>()
            }
        };
        public int UpdateThresholdBasedOnScan { get; set; } = 1;

        /// <summary>
        /// MemberwiseClone copies every field shallowly, so until the steps below replace them,
        /// reference-typed members of the copy point at the original's objects. Strings, Guids,
        /// enums and numbers can stay shared. A new reference-typed property needs its own copy
        /// step here, or the clone and the original will share it.
        /// </summary>
        public override Tenant Clone()
        {
            var clone = (Tenant)MemberwiseClone();
            // The clone keeps the same Id, so it still identifies the same tenant rather than a
            // new one.
            clone.Id = Id;
            clone.AuthenticationSettings = AuthenticationSettings.Clone();
            // A new list is needed because the shallow copy still points at the original list;
            // adding clones in order keeps the rule order.
            clone.AutomaticDeploymentRules = new List<IntuneDynamicAssignmentRule>();

            foreach (var submodel in AutomaticDeploymentRules)
            {
                clone.AutomaticDeploymentRules.Add(submodel.Clone());
            }

            // Each dictionary is replaced with a new one holding the same keys and cloned values,
            // so editing an option on the copy leaves the original unchanged.
            clone.DefaultRightClickOptionsForIntuneApps = new Dictionary<string, RightClickOptions>();

            foreach (var key in DefaultRightClickOptionsForIntuneApps.Keys)
            {
                clone.DefaultRightClickOptionsForIntuneApps.Add(key, DefaultRightClickOptionsForIntuneApps[key].Clone());
            }

            clone.DefaultRightClickOptionsForCustomIntuneApps = new Dictionary<string, RightClickOptions>();

            foreach (var key in DefaultRightClickOptionsForCustomIntuneApps.Keys)
            {
                clone.DefaultRightClickOptionsForCustomIntuneApps.Add(key, DefaultRightClickOptionsForCustomIntuneApps[key].Clone());
            }

            clone.DefaultRightClickOptionsForIntuneUpdates = new Dictionary<string, RightClickOptions>();

            foreach (var key in DefaultRightClickOptionsForIntuneUpdates.Keys)
            {
                clone.DefaultRightClickOptionsForIntuneUpdates.Add(key, DefaultRightClickOptionsForIntuneUpdates[key].Clone());
            }

            clone.DefaultRightClickOptionsForCustomIntuneUpdates = new Dictionary<string, RightClickOptions>();

            foreach (var key in DefaultRightClickOptionsForCustomIntuneUpdates.Keys)
            {
                clone.DefaultRightClickOptionsForCustomIntuneUpdates.Add(key, DefaultRightClickOptionsForCustomIntuneUpdates[key].Clone());
            }

            clone.DefaultRightClickOptionsForWinGetIntuneApps = new Dictionary<string, RightClickOptions>();

            foreach (var key in DefaultRightClickOptionsForWinGetIntuneApps.Keys)
            {
                clone.DefaultRightClickOptionsForWinGetIntuneApps.Add(key, DefaultRightClickOptionsForWinGetIntuneApps[key].Clone());
            }

            clone.DefaultRightClickOptionsForWinGetIntuneUpdates = new Dictionary<string, RightClickOptions>();

            foreach (var key in DefaultRightClickOptionsForWinGetIntuneUpdates.Keys)
            {
                clone.DefaultRightClickOptionsForWinGetIntuneUpdates.Add(key, DefaultRightClickOptionsForWinGetIntuneUpdates[key].Clone());
            }

            clone.EnabledApplications = new List<SearchPattern>();
            foreach (var submodel in EnabledApplications)
            {
                clone.EnabledApplications.Add(submodel.Clone());
            }

            clone.EnabledUpdates = new List<SearchPattern>();
            foreach (var submodel in EnabledUpdates)
            {
                clone.EnabledUpdates.Add(submodel.Clone());
            }

            // These LINQ projections do the same element-wise cloning as the loops above, and they
            // also keep the element order.
            clone.EnabledCustomApplications = EnabledCustomApplications.Select(submodel => submodel.Clone()).ToList();
            clone.EnabledCustomUpdates = EnabledCustomUpdates.Select(submodel => submodel.Clone()).ToList();
            clone.EnabledWinGetApplications = EnabledWinGetApplications.Select(submodel => submodel.Clone()).ToList();
            clone.EnabledWinGetUpdates = EnabledWinGetUpdates.Select(submodel => submodel.Clone()).ToList();
            // The publishing settings get their own copy through their Clone, like the
            // authentication settings.
            clone.PublishingSettings = PublishingSettings.Clone();

            return clone;
        }

        /// <summary>
        /// Each record reads kind, vendor, product, File or Folder, then the path. With "," as the
        /// separator, an application whose vendor is V and product is P, with one extra file x.ini,
        /// gives "Application,V,P,File,x.ini". string.Join writes a null vendor or product as an
        /// empty field.
        /// </summary>
        public List<string> GetReferencedFilesAndFolders()
        {
            var referenced = new List<string>();
            // The separator comes from the thread's culture, so the same tenant can give "," in
            // one culture and ";" in another, such as de-DE. Code that splits these records must
            // use the same culture.
            var delimiter = Thread.CurrentThread.CurrentCulture.TextInfo.ListSeparator;
            // Any exception stops the walk; it is logged and the records gathered up to that point
            // are still returned.
            try
            {
                foreach (var app in EnabledApplications)
                {
                    // A null AdditionalFiles or AdditionalFolders list makes Any throw, which ends
                    // up in the catch below.
                    if (app.AdditionalFiles.Any())
                    {
                        foreach (var file in app.AdditionalFiles)
                        {
                            referenced.Add(string.Join(delimiter, new List<string> { "Application", app.Vendor, app.Product, "File", file }));
                        }
                    }

                    if (app.AdditionalFolders.Any())
                    {
                        foreach (var folder in app.AdditionalFolders)
                        {
                            referenced.Add(string.Join(delimiter, new List<string> { "Application", app.Vendor, app.Product, "Folder", folder }));
                        }
                    }
                }

                // Updates follow the same layout as applications, with "Update" as the first
                // field, and come after all application records.
                foreach (var update in EnabledUpdates)
                {
                    if (update.AdditionalFiles.Any())
                    {
                        foreach (var file in update.AdditionalFiles)
                        {
                            referenced.Add(string.Join(delimiter, new List<string> { "Update", update.Vendor, update.Product, "File", file }));
                        }
                    }

                    if (update.AdditionalFolders.Any())
                    {
                        foreach (var folder in update.AdditionalFolders)
                        {
                            referenced.Add(string.Join(delimiter, new List<string> { "Update", update.Vendor, update.Product, "Folder", folder }));
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                // Logging is skipped if no handler is attached to ModelsLog.Exception.
                ModelsLog.Exception?.Invoke($"while listing additional files and folders", exception);
            }

            return referenced;
        }

        /// <summary>
        /// Each pattern gives up to four records, in the order install pre, install post, uninstall
        /// pre, uninstall post. A command is listed only when it is non-empty. An application V/P
        /// whose only command is a PostCommand of "run.cmd" gives
        /// "Application,V,P,Install,Post,run.cmd" with a "," separator.
        /// </summary>
        public List<string> GetScriptList()
        {
            var scripts = new List<string>();
            var delimiter = Thread.CurrentThread.CurrentCulture.TextInfo.ListSeparator;
            try
            {
                foreach (var app in EnabledApplications)
                {
                    if (!string.IsNullOrEmpty(app.PreCommand))
                    {
                        scripts.Add(string.Join(delimiter, new List<string> { "Application", app.Vendor, app.Product, "Install", "Pre", app.PreCommand }));
                    }

                    if (!string.IsNullOrEmpty(app.PostCommand))
                    {
                        scripts.Add(string.Join(delimiter, new List<string> { "Application", app.Vendor, app.Product, "Install", "Post", app.PostCommand }));
                    }

                    if (!string.IsNullOrEmpty(app.PreCommandUninstall))
                    {
                        scripts.Add(string.Join(delimiter, new List<string> { "Application", app.Vendor, app.Product, "Uninstall", "Pre", app.PreCommandUninstall }));
                    }

                    if (!string.IsNullOrEmpty(app.PostCommandUninstall))
                    {
                        scripts.Add(string.Join(delimiter, new List<string> { "Application", app.Vendor, app.Product, "Uninstall", "Post", app.PostCommandUninstall }));
                    }
                }

                // Updates are listed after all applications, using the same four checks and
                // "Update" as the first field.
                foreach (var update in EnabledUpdates)
                {
                    if (!string.IsNullOrEmpty(update.PreCommand))
                    {
                        scripts.Add(string.Join(delimiter, new List<string> { "Update", update.Vendor, update.Product, "Install", "Pre", update.PreCommand }));
                    }

                    if (!string.IsNullOrEmpty(update.PostCommand))
                    {
                        scripts.Add(string.Join(delimiter, new List<string> { "Update", update.Vendor, update.Product, "Install", "Post", update.PostCommand }));
                    }

                    if (!string.IsNullOrEmpty(update.PreCommandUninstall))
                    {
                        scripts.Add(string.Join(delimiter, new List<string> { "Update", update.Vendor, update.Product, "Uninstall", "Pre", update.PreCommandUninstall }));
                    }

                    if (!string.IsNullOrEmpty(update.PostCommandUninstall))
                    {
                        scripts.Add(string.Join(delimiter, new List<string> { "Update", update.Vendor, update.Product, "Uninstall", "Post", update.PostCommandUninstall }));
                    }
                }
            }
            catch (Exception exception)
            {
                // As with the file listing, a failure is logged and the partial list is returned
                // instead of an exception.
                ModelsLog.Exception?.Invoke($"while listing pre/post scripts", exception);
            }

            return scripts;
        }

        /// <summary>
        /// True when authentication is fully configured or any of the six pattern lists has at
        /// least one entry. The checks run left to right and stop at the first true one, so the
        /// lists are not read once authentication passes.
        /// </summary>
        public bool ShouldProcess()
        {
            return AuthenticationSettings.IsProperlyConfigured() ||
                   EnabledApplications.Any() ||
                   EnabledUpdates.Any() ||
                   EnabledCustomApplications.Any() ||
                   EnabledCustomUpdates.Any() ||
                   EnabledWinGetApplications.Any() ||
                   EnabledWinGetUpdates.Any();
        }

        /// <summary>
        /// This is looser than ShouldProcess: a tenant with only partly entered authentication data
        /// is still kept, so the user's input is not lost before setup is finished.
        /// </summary>
        public bool ShouldPersist()
        {
            return ShouldProcess() ||
                   AuthenticationSettings.HasUserEnteredData;
        }

        /// <summary>
        /// The display text comes entirely from the authentication settings' FriendlyName, so two
        /// tenants with the same friendly name look the same.
        /// </summary>
        public override string ToString()
        {
            return AuthenticationSettings.FriendlyName;
        }
    }
}
