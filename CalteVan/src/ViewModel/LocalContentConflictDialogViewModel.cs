using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using AlroRex.ConfigApi.DTOs;
using CalteVan.UIResources;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Modal dialog shown when a file being uploaded to Local (Staged) Content has the same name as
    /// an existing one from a different product. It shows the incoming file's details alongside the
    /// matching existing file(s) with version/size/hash so the user can decide what to do.
    /// </summary>
    public class LocalContentConflictDialogViewModel : InformationDialogViewModelBase<LocalContentFileInfo>
    {
        private readonly List<LocalContentFileInfo> _existingMatches;

        public override string FeatureUsageKey => "LocalContentConflict";

        /// <summary>The resolution the user picked, once the dialog has closed.</summary>
        public LocalContentConflictResolution Resolution { get; private set; } = LocalContentConflictResolution.Skip;

        public LocalContentConflictDialogViewModel(string fileName, string incomingVersion, long incomingSizeBytes,
            string incomingDigest, List<LocalContentFileInfo> existingMatches, bool hasRootMatch)
            : base(null)
        {
            _existingMatches = existingMatches ?? new List<LocalContentFileInfo>();

            WindowTitle = "Staged Content - Duplicate File Name";
            ItemType = "Files";
            Target = "A file named '" + fileName + "' already exists in the Staged Content Repository.";

            Notes.Add("File you are uploading:");
            Notes.Add("    Name: " + fileName);
            Notes.Add("    Version: " + (string.IsNullOrWhiteSpace(incomingVersion) ? "(none)" : incomingVersion));
            Notes.Add("    Size: " + LocalContentFileInfo.FormatBytes(incomingSizeBytes));
            Notes.Add("    Hash (SHA1): " + (string.IsNullOrWhiteSpace(incomingDigest) ? "(unknown)" : incomingDigest));
            Notes.Add(string.Empty);

            if (hasRootMatch)
            {
                OkButtonText = "Overwrite";
                Notes.Add("Choose Overwrite to replace the copy at the repository root, or Keep Both to store this file alongside the existing one(s) (used when a product ships multiple editions with the same installer name).");
            }
            else
            {
                OkButtonText = "Add to Root";
                Notes.Add("The matching file(s) below are in subfolders, so there is no root copy to replace. Choose Add to Root to store this file as the root copy (the existing subfolder edition(s) are kept), or Keep Both to store it in a new subfolder.");
            }
            Documentation = "https://vendor.example/ui-doc-licensed-applications";
            SecondaryButtonText = "Keep Both (new copy)";
            ShowSecondaryButton = true;
            SecondaryCommand = new DelegateCommand(OnKeepBothExecute);
            CancelButtonText = "Skip";
            ShowCancelButton = true;
            IsRowSelectable = false;

            // Existing match details: a left-aligned "Location" plus version/size/hash to compare with the incoming file.
            ColumnConfig.Columns.Add(new Column { Header = "Location", DataField = "RelativePath", StartingWidth = 240, CellPadding = new Thickness(8, 0, 0, 0) });
            ColumnConfig.Columns.Add(new Column { Header = "Version", DataField = "FileVersion", StartingWidth = 120 });
            ColumnConfig.Columns.Add(new Column { Header = "Size", DataField = "SizeDisplay", StartingWidth = 110 });
            ColumnConfig.Columns.Add(new Column { Header = "Hash (SHA1)", DataField = "Digest", StartingWidth = 260 });

            // Size the columns to fit the existing-file rows; the thin note lines wrap with the dialog width.
            AutoSizeWidth(minWidth: 640, maxWidth: 1000, horizontalOverhead: 50);

            View.SortDescriptions.Add(new SortDescription("RelativePath", ListSortDirection.Ascending));

            // The rows are added in the constructor, not in a load method, so the table is filled
            // as soon as the dialog is built.
            foreach (var match in _existingMatches)
            {
                Items.Add(match);
            }
        }

        /// <summary>
        /// OK is labelled Overwrite or Add to Root depending on hasRootMatch, but both record
        /// Overwrite; the caller tells them apart by whether a root copy exists.
        /// </summary>
        protected override void OnOkExecute()
        {
            Resolution = LocalContentConflictResolution.Overwrite;
            base.OnOkExecute();
        }

        /// <summary>
        /// Sets DialogResult directly instead of going through the base OK path, so Resolution
        /// stays KeepBoth.
        /// </summary>
        private void OnKeepBothExecute()
        {
            Resolution = LocalContentConflictResolution.KeepBoth;
            DialogResult = true;
        }

        protected override bool ItemFilterCheck(LocalContentFileInfo item)
        {
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            // Filters on the location only; version, size and hash are not searched.
            return !string.IsNullOrWhiteSpace(item.RelativePath) &&
                   item.RelativePath.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }
    }
}
