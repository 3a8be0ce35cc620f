/*
 * Inspects a content folder for a vendor and product. It checks for a package settings file,
 * whether the main file named by its command line is present, the folder's GUID name, and whether
 * it sits under a Retained Apps folder. If the folder is missing, nothing is set, not even Vendor
 * or Product.
 */
using System;
using System.IO;
using evlaDex.Shared.Models;

namespace TordeNia.ConfigMgr {
    public class DirectoryContentInfo {
        public DirectoryContentInfo() { }

        public DirectoryContentInfo(string folder, string vendor, string product) {
            if (Directory.Exists(folder)) {
                try {
                    DirInfo = new DirectoryInfo(folder);

                    if (File.Exists(Path.Combine(folder, "package.xml"))) {
                        AppSettingsinstance = new AppSettings(folder);
                    }

                    // A folder name that is not a GUID gives Guid.Empty instead of throwing.
                    UpdateId = Guid.TryParse(Path.GetFileName(folder), out Guid updateIdGuid) ? updateIdGuid : Guid.Empty;
                    MainFileExists = AppSettingsinstance != null && File.Exists(Path.Combine(folder, AppSettings.GetMainFile(AppSettingsinstance.CommandLine)));
                    RetainedApp = DirInfo.Exists && DirInfo.Parent.Name.Equals("Retained Apps", StringComparison.OrdinalIgnoreCase);

                    if (RetainedApp) {
                        // Nested means both the parent and the grandparent are named Retained
                        // Apps, compared case-insensitively.
                        NestedRetainedApp = DirInfo.Parent.Parent != null && DirInfo.Parent.Parent.Name.Equals("Retained Apps", StringComparison.OrdinalIgnoreCase);
                    }
                } catch (Exception Ex) {
                    // A failure is logged and leaves the later flags at their defaults; Vendor and
                    // Product are still set afterwards.
                    ModelsLog.Exception?.Invoke($"while processing directory content info for folder {folder}", Ex);
                }

                Vendor = vendor;

                Product = product;
            }
        }

        public Guid Id { get; } = Guid.NewGuid();
        public DirectoryInfo DirInfo { get; set; }
        public AppSettings AppSettingsinstance { get; set; }
        public bool MainFileExists { get; set; }
        public Guid UpdateId { get; set; }
        public string Vendor { get; set; }
        public string Product { get; set; }
        public bool InProductRoot => !RetainedApp && !NestedRetainedApp;
        public bool RetainedApp { get; set; }
        public bool NestedRetainedApp { get; set; }
    }
}
