/*
 * Builds the Intune part of a configuration wizard from a RightClickOptions source. It first
 * copies the source's category, ESP and role scope tag IDs, assignments, enforce flag and
 * publishing override as fallback values. When a tenant is given, it wraps picker view models from
 * the sub-form factory in WizardPickerSection objects and creates an assignment manager.
 * GetPreloadSteps hands out deferred loads for those parts. ApplyToRightClickOptions writes each
 * value to a target, using the picker's state once its section has loaded and the fallback copy
 * otherwise. GetStateSignature joins the selection signatures of the three ID sections.
 */
using evlaDex.Shared.Models;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.ViewModel.Intune;
using CalteVan.ViewModel.Intune.AssignmentManager;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace CalteVan.ViewModel.ConfigurationWizard
{
    public class ConfigurationWizardIntuneAdvancedTabViewModel : ViewModelBase
    {
        /// <summary>
        /// The options object handed to the overrides picker; it is assigned only when a tenant is
        /// given and is written back only when the picker reports customisation.
        /// </summary>
        private readonly PublishingOptions _win32PublishingOptions;
        private readonly PublishingOptions _sourcePublishingOptionsOverride;
        /// <summary>
        /// These lists are copies, so later changes to the source or target lists cannot alter the
        /// fallback values written back for sections that never loaded.
        /// </summary>
        private readonly List<string> _intuneCategoryIds;
        private readonly List<string> _intuneAppEspIds;
        private readonly List<string> _intuneAppRoleScopeTagIds;
        private readonly MobileAppAssignmentCollection _intuneAssignments;
        private readonly bool _enforceIntuneAssignments;

        public ConfigurationWizardIntuneAdvancedTabViewModel(
            ISubFormFactory subFormFactory,
            Tenant tenant,
            string targetDisplayName,
            string productName,
            SupportedProductTarget supportedProductTarget,
            RightClickOptions sourceRco,
            bool hideAssignmentsAvailableTab = false,
            bool showAssignmentsAzureFilters = false)
            : base(null)
        {
            if (subFormFactory == null)
                throw new ArgumentNullException(nameof(subFormFactory));

            if (sourceRco == null)
                throw new ArgumentNullException(nameof(sourceRco));

            _intuneCategoryIds = new List<string>(sourceRco.IntuneCategoryIDs ?? new List<string>());
            _intuneAppEspIds = new List<string>(sourceRco.IntuneAppEspIDs ?? new List<string>());
            _intuneAppRoleScopeTagIds = new List<string>(sourceRco.IntuneAppRoleScopeTagIds ?? new List<string>());
            // The clone gives this view model its own collection; a source with no assignments
            // falls back to an empty collection rather than null.
            _intuneAssignments = sourceRco.IntuneAssignments?.Clone() ?? new MobileAppAssignmentCollection();
            _enforceIntuneAssignments = sourceRco.EnforceIntuneAssignments;
            _sourcePublishingOptionsOverride = sourceRco.PublishingOptionsOverride;

            if (tenant != null)
            {
                // Each picker gets a second, separate copy of the source IDs, so its edits never
                // reach the fallback lists; the null-conditional OkCommand read tolerates a null
                // DataContext.
                var appCategory = (IntuneAppCategoryViewModel)subFormFactory
                    .CreateIntuneAppCategoryView(
                        tenant,
                        targetDisplayName,
                        new List<string>(sourceRco.IntuneCategoryIDs ?? new List<string>()))
                    .DataContext;

                IntuneCategoriesSection = new WizardPickerSection(appCategory, appCategory?.OkCommand);

                var enrollmentConfiguration = (DeviceEnrollmentConfigurationViewModel)subFormFactory
                    .CreateDeviceEnrollmentConfigurationView(
                        tenant,
                        targetDisplayName,
                        new List<string>(sourceRco.IntuneAppEspIDs ?? new List<string>()),
                        false)
                    .DataContext;

                IntuneEspSection = new WizardPickerSection(enrollmentConfiguration, enrollmentConfiguration?.OkCommand);

                var roleScopeTag = (IntuneScopeViewModel)subFormFactory
                    .CreateIntuneScopeView(
                        tenant,
                        targetDisplayName,
                        new List<string>(sourceRco.IntuneAppRoleScopeTagIds ?? new List<string>()))
                    .DataContext;

                IntuneRoleScopeTagSection = new WizardPickerSection(roleScopeTag, roleScopeTag?.OkCommand);

                // With no source override, a clone of the tenant defaults is used, so the tenant's
                // own settings object is not passed in; with an override, that same instance is
                // passed, not a copy.
                _win32PublishingOptions =
                    sourceRco.PublishingOptionsOverride == null
                        ? tenant.PublishingSettings?.Clone()
                        : sourceRco.PublishingOptionsOverride;

                // The fourth argument is a separate clone of the tenant defaults, distinct from
                // the options object passed third.
                var win32Options = (IntuneAppOptionsViewModel)subFormFactory
                    .CreateIntuneAppOptionsView(
                        productName,
                        supportedProductTarget,
                        _win32PublishingOptions,
                        tenant.PublishingSettings?.Clone())
                    .DataContext;

                Win32OverridesSection = new WizardPickerSection(win32Options, win32Options?.OkCommand);

                // The manager gets the items of a fresh clone, so edits made in it stay out of
                // both the source and _intuneAssignments.
                AssignmentsViewModel = (ManageAssignmentsViewModel)subFormFactory
                    .CreateIntuneAssignmentManagerView(
                        tenant,
                        mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none,
                        (sourceRco.IntuneAssignments?.Clone() ?? new MobileAppAssignmentCollection()).Items,
                        targetDisplayName,
                        hideAssignmentsAvailableTab,
                        sourceRco.EnforceIntuneAssignments,
                        false,
                        showAssignmentsAzureFilters,
                        hideAssignmentsAvailableTab,
                        false,
                        true)
                    .DataContext;
                // Returning here keeps the empty sections below from replacing the ones just
                // built.
                return;
            }

            // With no tenant, every section has a null picker, so the type patterns in
            // ApplyToRightClickOptions fail and the fallback copies are written.
            // AssignmentsViewModel stays null, so no assignments preload step is yielded.
            IntuneCategoriesSection = new WizardPickerSection(null, null);
            IntuneEspSection = new WizardPickerSection(null, null);
            IntuneRoleScopeTagSection = new WizardPickerSection(null, null);
            Win32OverridesSection = new WizardPickerSection(null, null);
            AssignmentsViewModel = null;
        }

        public WizardPickerSection IntuneCategoriesSection { get; }

        public WizardPickerSection IntuneEspSection { get; }

        public WizardPickerSection IntuneRoleScopeTagSection { get; }

        public WizardPickerSection Win32OverridesSection { get; }

        public ManageAssignmentsViewModel AssignmentsViewModel { get; }

        public void ApplyToRightClickOptions(RightClickOptions target)
        {
            if (target == null)
                throw new ArgumentNullException(nameof(target));

            // ApplyIfNeeded runs before HasLoaded and Picker are read. Both branches produce a new
            // list, so the target never shares a list with the picker or the fallback copy.
            IntuneCategoriesSection.ApplyIfNeeded();
            target.IntuneCategoryIDs =
                IntuneCategoriesSection.HasLoaded &&
                IntuneCategoriesSection.Picker is IntuneAppCategoryViewModel intuneCategoryPicker
                    ? intuneCategoryPicker.GetSelectedItemIds().ToList()
                    : new List<string>(_intuneCategoryIds);

            IntuneEspSection.ApplyIfNeeded();
            target.IntuneAppEspIDs =
                IntuneEspSection.HasLoaded &&
                IntuneEspSection.Picker is DeviceEnrollmentConfigurationViewModel espPicker
                    ? espPicker.GetSelectedItemIds().ToList()
                    : new List<string>(_intuneAppEspIds);

            IntuneRoleScopeTagSection.ApplyIfNeeded();
            target.IntuneAppRoleScopeTagIds =
                IntuneRoleScopeTagSection.HasLoaded &&
                IntuneRoleScopeTagSection.Picker is IntuneScopeViewModel roleScopePicker
                    ? roleScopePicker.GetSelectedItemIds().ToList()
                    : new List<string>(_intuneAppRoleScopeTagIds);

            Win32OverridesSection.ApplyIfNeeded();
            // The override is saved only when the picker reports customisation; otherwise null is
            // saved, so the tenant defaults apply. Without a loaded picker the source override is
            // written back as it was.
            target.PublishingOptionsOverride =
                Win32OverridesSection.HasLoaded &&
                Win32OverridesSection.Picker is IntuneAppOptionsViewModel overridesPicker
                    ? (overridesPicker.IsCustomized ? _win32PublishingOptions : null)
                    : _sourcePublishingOptionsOverride;

            // When the manager is loaded, a null Assignments becomes an empty collection. In the
            // fallback branch the _intuneAssignments instance itself is assigned, so the target
            // and this view model share it.
            if (AssignmentsViewModel != null && AssignmentsViewModel.IsLoaded)
            {
                target.IntuneAssignments = AssignmentsViewModel.Assignments ?? new MobileAppAssignmentCollection();
                target.EnforceIntuneAssignments = AssignmentsViewModel.EnforceIntuneAssignments;
            }
            else
            {
                target.IntuneAssignments = _intuneAssignments;
                target.EnforceIntuneAssignments = _enforceIntuneAssignments;
            }
        }

        /// <summary>
        /// Each step is a lambda, and the sequence is lazy, so no load starts until the caller
        /// enumerates the steps and invokes them. The order is categories, ESP, role scope tags,
        /// overrides, then assignments. Without a tenant, four steps are yielded, over the empty
        /// sections.
        /// </summary>
        public IEnumerable<Func<Task>> GetPreloadSteps()
        {
            yield return () => IntuneCategoriesSection.EnsureLoadedAsync(true);
            yield return () => IntuneEspSection.EnsureLoadedAsync(true);
            yield return () => IntuneRoleScopeTagSection.EnsureLoadedAsync(true);
            yield return () => Win32OverridesSection.EnsureLoadedAsync(true);

            if (AssignmentsViewModel != null)
            {
                yield return () => AssignmentsViewModel.EnsureLoadedAsync(true);
            }
        }

        /// <summary>
        /// Only the three ID sections are covered; publishing overrides and assignments never
        /// change the result. Section signatures "a", "b" and "c" give "a;b;c".
        /// </summary>
        public string GetStateSignature()
        {
            return string.Join(";",
                IntuneCategoriesSection.GetSelectionSignature(),
                IntuneEspSection.GetSelectionSignature(),
                IntuneRoleScopeTagSection.GetSelectionSignature());
        }
    }
}
