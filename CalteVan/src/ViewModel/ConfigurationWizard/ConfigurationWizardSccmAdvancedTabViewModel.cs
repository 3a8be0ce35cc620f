/*
 * Builds the ConfigMgr part of a configuration wizard from a RightClickOptions source. It copies
 * the folder, admin and user categories, role scope tag IDs and enforce flag as fallback values.
 * It then creates a folder browser, two picker sections and a content distribution view model
 * through the sub-form factory. ApplyToRightClickOptions writes these to a target, preferring live
 * picker state once a section has loaded. The content distribution override always comes from its
 * view model. GetPreloadSteps yields deferred loads, ending with content distribution's own steps.
 * GetStateSignature joins the same values into a semicolon-separated string.
 */
using TordeNia;
using CalteVan.DI;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.Wrapper.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

namespace CalteVan.ViewModel.ConfigurationWizard
{
    public class ConfigurationWizardSccmAdvancedTabViewModel : ViewModelBase
    {
        /// <summary>
        /// Fallback values for parts the user never loaded or changed; a null source folder is held
        /// as an empty string.
        /// </summary>
        private readonly string _sccmFolder;
        private readonly List<string> _sccmAdminCategories;
        private readonly List<string> _sccmUserCategories;
        private readonly List<string> _sccmRoleScopeTagIds;
        private readonly bool _sccmEnforceRoleScopeTags;

        public ConfigurationWizardSccmAdvancedTabViewModel(ISubFormFactory subFormFactory, string targetDisplayName, RightClickOptions sourceRco)
            : base(null)
        {
            if (subFormFactory == null)
                throw new ArgumentNullException(nameof(subFormFactory));

            if (sourceRco == null)
                throw new ArgumentNullException(nameof(sourceRco));

            _sccmFolder = sourceRco.SccmFolder ?? string.Empty;
            _sccmAdminCategories = new List<string>(sourceRco.SccmAdminCategories ?? new List<string>());
            _sccmUserCategories = new List<string>(sourceRco.SccmUserCategories ?? new List<string>());
            _sccmRoleScopeTagIds = new List<string>(sourceRco.SccmRoleScopeTagIDs ?? new List<string>());
            _sccmEnforceRoleScopeTags = sourceRco.SccmEnforceRoleScopeTags;

            ConsoleFolderBrowser = (ConsoleFolderBrowserViewModel)subFormFactory
                .CreateConsoleFolderBrowserView(_sccmFolder)
                .DataContext;

            // The selector gets separate list copies, so its edits cannot reach the fallback
            // lists.
            var categorySelector = (ConfigMgrCategorySelectorViewModel)subFormFactory
                .CreateConfigMgrCategorySelectorView(
                    targetDisplayName,
                    new List<string>(sourceRco.SccmAdminCategories ?? new List<string>()),
                    new List<string>(sourceRco.SccmUserCategories ?? new List<string>()))
                .DataContext;

            SccmCategoriesSection = new WizardPickerSection(categorySelector, categorySelector?.OkCommand);

            var smsSecuredCategory = (SmsSecuredCategoryViewModel)subFormFactory
                .CreateSmsSecuredCategoryView(
                    targetDisplayName,
                    new List<string>(sourceRco.SccmRoleScopeTagIDs ?? new List<string>()),
                    sourceRco.SccmEnforceRoleScopeTags)
                .DataContext;

            SccmRoleScopeTagsSection = new WizardPickerSection(smsSecuredCategory, smsSecuredCategory?.OkCommand);

            // The source distribution override goes straight to this view model.
            // ApplyToRightClickOptions has no fallback for it and always writes
            // BuildDistributionOverride's result.
            ContentDistribution = new ManageSccmContentDistributionViewModel(
                subFormFactory,
                targetDisplayName,
                sourceRco.DistributionOverride);
        }

        public ConsoleFolderBrowserViewModel ConsoleFolderBrowser { get; }

        public WizardPickerSection SccmCategoriesSection { get; }

        public WizardPickerSection SccmRoleScopeTagsSection { get; }

        public ManageSccmContentDistributionViewModel ContentDistribution { get; }

        public void ApplyToRightClickOptions(RightClickOptions target)
        {
            if (target == null)
                throw new ArgumentNullException(nameof(target));

            // A selected folder is written back only when a node is chosen. Choosing the root
            // saves an empty string: a selected path equal to RootFolderPath, ignoring case, gives
            // "".
            if (ConsoleFolderBrowser?.SelectedNode != null)
            {
                target.SccmFolder =
                    string.Compare(
                        ConsoleFolderBrowser.SelectedFolderPath,
                        ConsoleFolderBrowser.RootFolderPath,
                        StringComparison.OrdinalIgnoreCase) == 0
                        ? string.Empty
                        : ConsoleFolderBrowser.SelectedFolderPath;
            }
            else
            {
                target.SccmFolder = _sccmFolder;
            }

            SccmCategoriesSection.ApplyIfNeeded();
            // Null selected-ID lists from a loaded selector become empty lists, so the target
            // never receives null here.
            if (SccmCategoriesSection.HasLoaded &&
                SccmCategoriesSection.Picker is ConfigMgrCategorySelectorViewModel categorySelector)
            {
                target.SccmAdminCategories =
                    new List<string>(categorySelector.SelectedAdminCategoryIds ?? new List<string>());

                target.SccmUserCategories =
                    new List<string>(categorySelector.SelectedUserCategoryIds ?? new List<string>());
            }
            else
            {
                target.SccmAdminCategories = new List<string>(_sccmAdminCategories);
                target.SccmUserCategories = new List<string>(_sccmUserCategories);
            }

            SccmRoleScopeTagsSection.ApplyIfNeeded();
            if (SccmRoleScopeTagsSection.HasLoaded &&
                SccmRoleScopeTagsSection.Picker is SmsSecuredCategoryViewModel smsSecuredCategory)
            {
                // The IDs and the enforce flag are taken together from the same picker, or
                // together from the fallback values.
                target.SccmRoleScopeTagIDs = smsSecuredCategory.GetSelectedItemIds().ToList();
                target.SccmEnforceRoleScopeTags = smsSecuredCategory.Enforce;
            }
            else
            {
                target.SccmRoleScopeTagIDs = new List<string>(_sccmRoleScopeTagIds);
                target.SccmEnforceRoleScopeTags = _sccmEnforceRoleScopeTags;
            }

            target.DistributionOverride = ContentDistribution.BuildDistributionOverride();
        }

        /// <summary>
        /// The folder browser step is yielded only when the factory supplied a browser. Category
        /// and role scope tag steps always follow, then each content distribution step in its own
        /// order.
        /// </summary>
        public IEnumerable<Func<Task>> GetPreloadSteps()
        {
            if (ConsoleFolderBrowser != null)
            {
                yield return () => ConsoleFolderBrowser.EnsureLoadedAsync(true);
            }

            yield return () => SccmCategoriesSection.EnsureLoadedAsync(true);
            yield return () => SccmRoleScopeTagsSection.EnsureLoadedAsync(true);

            foreach (var step in ContentDistribution.GetPreloadSteps())
            {
                yield return step;
            }
        }

        /// <summary>
        /// Unlike ApplyToRightClickOptions, a selected root folder is not mapped to an empty string
        /// here. The signature holds the folder, admin IDs, user IDs, role scope tags, enforce flag
        /// and distribution signature, in that order and separated by semicolons.
        /// </summary>
        public string GetStateSignature()
        {
            var signature = new StringBuilder();
            signature.Append(
                ConsoleFolderBrowser?.SelectedNode != null
                    ? ConsoleFolderBrowser.SelectedFolderPath
                    : _sccmFolder)
                .Append(';');

            // A loaded selector contributes the IDs of its items marked selected. Sorting in
            // JoinIds makes selection order irrelevant: selecting "b" and then "a" gives "a|b".
            if (SccmCategoriesSection.HasLoaded &&
                SccmCategoriesSection.Picker is ConfigMgrCategorySelectorViewModel categorySelector)
            {
                signature.Append(JoinSelectedIds(categorySelector.AdminCategories)).Append(';');
                signature.Append(JoinSelectedIds(categorySelector.UserCategories)).Append(';');
            }
            else
            {
                signature.Append(JoinIds(_sccmAdminCategories)).Append(';');
                signature.Append(JoinIds(_sccmUserCategories)).Append(';');
            }

            // If a loaded picker is not an SmsSecuredCategoryViewModel, the null Enforce value
            // appends nothing. A bool appends as "True" or "False".
            if (SccmRoleScopeTagsSection.HasLoaded)
            {
                signature.Append(SccmRoleScopeTagsSection.GetSelectionSignature()).Append(';');
                signature.Append((SccmRoleScopeTagsSection.Picker as SmsSecuredCategoryViewModel)?.Enforce);
            }
            else
            {
                signature.Append(JoinIds(_sccmRoleScopeTagIds)).Append(';');
                signature.Append(_sccmEnforceRoleScopeTags);
            }

            signature.Append(';').Append(ContentDistribution.GetStateSignature());
            return signature.ToString();
        }

        /// <summary>
        /// Null items give an empty string through JoinIds.
        /// </summary>
        private static string JoinSelectedIds(IEnumerable<ISelectable> items)
        {
            return JoinIds(items?
                .Where(item => item.IsSelected)
                .Select(item => item.Id));
        }

        /// <summary>
        /// Null entries become empty strings before the ordinal sort, and the results are joined
        /// with "|". For example, {"b", null, "a"} gives "|a|b".
        /// </summary>
        private static string JoinIds(IEnumerable<string> ids)
        {
            return ids == null
                ? string.Empty
                : string.Join("|", ids.Select(id => id ?? string.Empty).OrderBy(id => id, StringComparer.Ordinal));
        }
    }
}
