/*
 * Builds one fixed list of product-tree context-menu items, reconfigures it on each right-click,
 * and raises ActionRequested when an item's command runs. The constructor creates every item,
 * separator and command once. BuildContextMenu unwraps the clicked node and stores the target,
 * product type, package source, tenant, resolver and overlay in fields. It then resets visibility
 * for the target and sets visibility, enabled state, ticks and counted headers for a product,
 * configuration, vendor or all-vendors node. Option values come from the resolver when one is
 * given, otherwise from core settings. ExecuteAction reads the stored fields, so it reports the
 * context of the latest build.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using AlroRex.Services.Interfaces;
using PelbeFen;
using static PelbeFen.Enums;
using AlroRex.Settings;
using TordeNia;
using TordeNia.Intune;
using CalteVan.Helpers;
using CalteVan.UIResources;
using CalteVan.ViewModel.ProductTree;
using CalteVan.Wrapper;
using evlaDex.Shared.Enums;

namespace CalteVan.Services
{
    /// <summary>
    /// Factory for building and managing product tree context menus.
    /// Encapsulates all menu item creation, visibility configuration, and event handling.
    /// </summary>
    public class ProductTreeContextMenuFactory : IProductTreeContextMenuFactory
    {
        #region Fields

        /// <summary>
        /// Holds every item and separator in display order. CleanupSeparators relies on this order
        /// to find leading, trailing and adjacent separators, so the order of the Add calls in
        /// InitializeMenuItems is the order the menu shows.
        /// </summary>
        private readonly List<ProductTreeContextMenuItemViewModel> _menuItems;
        /// <summary>
        /// Maps each action to its item for GetMenuItem and the Set helpers. Separators have no
        /// action and are never added here, so they are reached only through the list.
        /// </summary>
        private readonly Dictionary<ProductTreeContextMenuAction, ProductTreeContextMenuItemViewModel> _menuItemLookup;

        // Current context for configuring menu items
        private object _currentSelectedItem;
        /// <summary>
        /// These fields are the build context. BuildContextMenu overwrites all of them on every
        /// call, and ExecuteAction and the option lookups read them afterwards. Before the first
        /// build they hold default values, so an action run then reports a null selection and a
        /// null tenant id.
        /// </summary>
        private SupportedProductTarget _currentProductTarget;
        private ProductType _currentProductType;
        /// <summary>
        /// Compared with PackageSource.VELVEREN to set isDependencyPayload in the product, vendor
        /// and all-vendors steps. It is also part of every product-flag lookup key.
        /// </summary>
        private PackageSource _currentPackageSource;
        /// <summary>
        /// Its Id scopes product flags, resolver calls and the tenant lookup in core settings. A
        /// null tenant gives a null id throughout through the null-conditional reads. The
        /// all-vendors step for Intune updates also reads its AutomaticDeploymentRules.
        /// </summary>
        private Tenant _currentTenant;
        /// <summary>
        /// Supplies product flags on every product and configuration build. It also supplies the
        /// core settings dictionaries, which are read only when no resolver was passed.
        /// </summary>
        private ICoreSettingsService _coreSettingsService;
        /// <summary>
        /// Drives both visibility and enabled state of the configuration items on product and
        /// configuration nodes. Vendor and all-vendors nodes hide those items regardless of this
        /// value.
        /// </summary>
        private bool _currentAllowMultipleConfigurations;
        /// <summary>
        /// When non-null, product, vendor and all-vendors options come from this resolver and the
        /// core settings dictionaries are not read. When null, the display methods fall back to
        /// stored product options and core settings.
        /// </summary>
        private IRightClickOptionsResolver _currentResolver;
        /// <summary>
        /// Read only by ResolveConfigurationOptionsForDisplay. Product, vendor and all-vendors
        /// nodes never consult it.
        /// </summary>
        private AlroRex.Services.ProductTree.PendingRightClickOptionsOverlay _currentOverlay;

        // Icon resource keys for each menu action
        private static readonly Dictionary<ProductTreeContextMenuAction, string> ActionToIconKey = new Dictionary<ProductTreeContextMenuAction, string>
        {
            { ProductTreeContextMenuAction.LearnMoreAboutRightClick, "Icon_about-version-details" },
            { ProductTreeContextMenuAction.ShowPackageInfo, "Icon_list-of-packages-from-catalog" },
            { ProductTreeContextMenuAction.ProductPause, "Icon_product-pause" },
            { ProductTreeContextMenuAction.ManageBlockingProcesses, "Icon_MCP" },
            { ProductTreeContextMenuAction.SetApplicationRequirements, "Icon_cpu" },
            { ProductTreeContextMenuAction.AddCommand, "Icon_Add-Scripts" },
            { ProductTreeContextMenuAction.ManageCommand, "Icon_Add-Scripts" },
            { ProductTreeContextMenuAction.PredefinedScripts, "Icon_Add-Scripts" },
            { ProductTreeContextMenuAction.DeleteShortcut, "Icon_delete-desktop-shortcut-red" },
            { ProductTreeContextMenuAction.DisableSelfUpdater, "Icon_pause-product" },
            { ProductTreeContextMenuAction.ManageLogging, "Icon_manage_logging" },
            { ProductTreeContextMenuAction.ModifyCommandLine, "Icon_modify-command-line" },
            { ProductTreeContextMenuAction.ManageReturnCodes, "Icon_manage-return-codes" },
            { ProductTreeContextMenuAction.ManageMstFile, "Icon_mst-transforms-file" },
            { ProductTreeContextMenuAction.ManageAssignments, "Icon_Assign-to-group" },
            { ProductTreeContextMenuAction.ManageDynamicAssignments, "Icon_Assign-to-group" },
            { ProductTreeContextMenuAction.ManageIntuneCategories, "Icon_manage-categories" },
            { ProductTreeContextMenuAction.ManageSccmCategories, "Icon_manage-categories" },
            { ProductTreeContextMenuAction.ManageIntuneAppEsp, "Icon_Esp-Modify" },
            { ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag, "Icon_intune-scoping" },
            { ProductTreeContextMenuAction.ManageSccmRoleScopeTags, "Icon_intune-scoping" },
            { ProductTreeContextMenuAction.ManageSccmContentDistribution, "Icon_cloud-connect" },
            { ProductTreeContextMenuAction.OverrideWin32Options, "Icon_override-win32-options" },
            { ProductTreeContextMenuAction.CustomAppProperties, "Icon_custom_intune_apps" },
            { ProductTreeContextMenuAction.CustomIntuneAppProperties, "Icon_custom_intune_apps" },
            { ProductTreeContextMenuAction.IsFeaturedApp, "Icon_Featured-Application" },
            { ProductTreeContextMenuAction.ExcludeFromAutoEnroll, "Icon_Exclude-From-AutoEnroll" },
            { ProductTreeContextMenuAction.RepublishProduct, "Icon_republish-update" },
            { ProductTreeContextMenuAction.PublishNow, "Icon_publish-now" },
            { ProductTreeContextMenuAction.RecreateDetection, "Icon_recreate-sccm-detection-method" },
            { ProductTreeContextMenuAction.ShowLocalContentRepo, "Icon_Downloading_FullContent" },
            { ProductTreeContextMenuAction.ManageIntuneNamingConvention, "Icon_Naming-Convention" },
            { ProductTreeContextMenuAction.ManageWsusNamingConvention, "Icon_Naming-Convention" },
            { ProductTreeContextMenuAction.SwitchToFullContent, "Icon_Downloading_FullContent" },
            { ProductTreeContextMenuAction.SwitchToMetadataOnly, "Icon_metadata-only" },
            { ProductTreeContextMenuAction.ShowApplicabilityRules, "Icon_Show-Applicabilty-Icon" },
            { ProductTreeContextMenuAction.ManageAppExperience, "Icon_application-window" },
            { ProductTreeContextMenuAction.SetInstallBehavior, "Icon_search-process-names" },
            { ProductTreeContextMenuAction.MoveApplication, "Icon_move-application" },
            { ProductTreeContextMenuAction.SccmAppUpdateAndRetention, "Icon_override-win32-options" },
            { ProductTreeContextMenuAction.ShowDependencies, "Icon_Dependency" },
            { ProductTreeContextMenuAction.ManageConfigurations, "Icon_options" }
        };

        /// <summary>
        /// ApplyDisabledItemToolTips compares tooltips with this exact string to decide which ones
        /// it may clear. Changing the text leaves tooltips already assigned from the old text in
        /// place until the item is disabled and re-enabled.
        /// </summary>
        private const string DefaultDisabledToolTip = "This option is not available for the selected item.";

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="ProductTreeContextMenuFactory"/> class.
        /// </summary>
        public ProductTreeContextMenuFactory(ICoreSettingsService coreSettingsService)
        {
            // Stored before the items are built, although item creation does not read it. Its
            // first use is the flag and settings lookups of a build.
            _coreSettingsService = coreSettingsService;
            // Both collections must exist before InitializeMenuItems runs, because AddMenuItem and
            // AddSeparator write into them directly.
            _menuItems = new List<ProductTreeContextMenuItemViewModel>();
            _menuItemLookup = new Dictionary<ProductTreeContextMenuAction, ProductTreeContextMenuItemViewModel>();

            // Initialize all menu items
            InitializeMenuItems();
        }

        #endregion

        #region IProductTreeContextMenuFactory Implementation

        /// <inheritdoc/>
        public event EventHandler<ContextMenuActionEventArgs> ActionRequested;

        /// <inheritdoc/>
        public IReadOnlyList<ProductTreeContextMenuItemViewModel> MenuItems => _menuItems.AsReadOnly();

        /// <inheritdoc/>
        public void BuildContextMenu(object selectedItem, bool isNodeChecked, SupportedProductTarget productTarget, ProductType productType, PackageSource packageSource, Tenant tenant, IRightClickOptionsResolver resolver, AlroRex.Services.ProductTree.PendingRightClickOptionsOverlay overlay, bool allowMultipleConfigurations = false)
        {
            // Unwrap wrapper objects to get the underlying model
            selectedItem = UnwrapSelectedItem(selectedItem);

            // Store context for action handlers
            _currentSelectedItem = selectedItem;
            // These assignments happen before any configure step, because the configure and
            // resolve methods read the fields rather than their own parameters. For example,
            // ResolveForDisplay switches on _currentProductType and ConfigureForProduct keys its
            // flag lookup on _currentPackageSource.
            _currentProductTarget = productTarget;
            _currentProductType = productType;
            _currentPackageSource = packageSource;
            _currentTenant = tenant;
            _currentResolver = resolver;
            _currentOverlay = overlay;
            _currentAllowMultipleConfigurations = allowMultipleConfigurations;

            // Refresh icons (they're static resources, safe to call multiple times)
            RefreshIcons();

            // Reset all items to visible first, then configure visibility based on target
            UpdateVisibilityForProductTarget(productTarget);

            // Configure visibility based on selected item type
            if (selectedItem is Product product)
            {
                // On a product node, the tick of the tree node decides whether pause, publish now,
                // republish and recreate detection are enabled.
                ConfigureForProduct(product, isNodeChecked, productTarget);
            }
            else if (selectedItem is Vendor vendor)
            {
                // Vendor nodes show vendor-level options only. Per-product items such as scripts,
                // command line and return codes are hidden.
                ConfigureForVendor(vendor, productTarget);
            }
            else if (selectedItem is AllVendors allVendors)
            {
                // Reached for AllVendors models, including those just taken from an
                // AllVendorsWrapper whose vendor list was rebuilt during unwrapping.
                ConfigureForAllVendors(allVendors, productTarget);
            }
            else if (selectedItem is ProductConfigurationSelection configurationSelection)
            {
                // The pair built during unwrapping may carry a null parent product. The configure
                // method then returns early and only the target visibility applies. Any other node
                // type matches none of these branches and also gets only the target visibility.
                ConfigureForProductConfiguration(configurationSelection.Product, configurationSelection.Configuration, productTarget);
            }

            // Clean up consecutive and trailing separators
            CleanupSeparators();
            // Runs last because it reads each item's final IsVisible and IsEnabled. Run earlier, a
            // later configure step could enable an item that still carries the default tooltip, or
            // disable one that has none.
            ApplyDisabledItemToolTips();
        }

        /// <summary>
        /// Fills in a default tooltip for visible, disabled items that have none. It clears that
        /// default again once the item is enabled. Custom tooltips are never overwritten, because
        /// only an exact match to the default is removed.
        /// </summary>
        private void ApplyDisabledItemToolTips()
        {
            // Worked case: an item disabled in one build with no tooltip gets the default text. If
            // the next build enables it, the second branch clears that text, because it still
            // equals the constant exactly.
            foreach (var item in _menuItems)
            {
                // Hidden items and separators keep whatever tooltip they had, because the menu
                // does not show them.
                if (item.IsSeparator || !item.IsVisible)
                    continue;

                // An item with a custom tooltip keeps it whether disabled or not, because the
                // default is only written over null or empty text.
                if (!item.IsEnabled && string.IsNullOrEmpty(item.ToolTip))
                {
                    item.ToolTip = DefaultDisabledToolTip;
                }
                else if (item.IsEnabled && item.ToolTip == DefaultDisabledToolTip)
                {
                    item.ToolTip = null;
                }
            }
        }

        /// <summary>
        /// Unwraps wrapper objects (AllVendorsWrapper, VendorWrapper, ProductWrapper) to get the underlying model.
        /// This is necessary because the MouseEventArgs passed from TreeViewItem preview handlers contain
        /// the original tree node, not the wrapper.
        /// </summary>
        private static object UnwrapSelectedItem(object selectedItem)
        {
            // The order of cases matters only in that each wrapper type maps to its model. Unknown
            // objects, including already-unwrapped models, pass through unchanged.
            switch (selectedItem)
            {
                // Wrapper cases come first so that the default case sees only objects that are not
                // one of these wrapper types.
                case AllVendorsWrapper allVendorsWrapper:
                {
                    // The model itself is returned, not a copy, so the vendor list rebuilt below
                    // stays on the same object the all-vendors steps then read.
                    var model = allVendorsWrapper.Model;
                    // Rebuilds the model's vendor list from the wrapper's vendors, so later code
                    // that walks Vendors (the recreate-detection tick) sees the tree's current
                    // vendors. This only happens when Vendors is a concrete List<Vendor>;
                    // otherwise the model's list is left as is.
                    if (model.Vendors is List<Vendor> vendors)
                    {
                        // This clears the model's own list in place. Anything holding that list
                        // sees the rebuilt contents.
                        vendors.Clear();
                        // Vendors are added in wrapper order. A wrapper whose vendor list is empty
                        // leaves the model with an empty list, and the recreate-detection tick for
                        // all vendors then reads false.
                        foreach (var vendorWrapper in allVendorsWrapper.Vendors)
                            vendors.Add(vendorWrapper.Model);
                    }

                    // Returned even when Vendors is not a List<Vendor>. In that case the model
                    // keeps its previous vendor list unchanged.
                    return model;
                }
                // Vendor and product wrappers need no extra work. Their models are returned as
                // they are.
                case VendorWrapper vendorWrapper:
                    return vendorWrapper.Model;
                case ProductWrapper productWrapper:
                    return productWrapper.Model;
                // A fresh pairing object is built on each call, so nothing is kept between builds
                // for configuration nodes.
                case ProductConfigurationWrapper configWrapper:
                    // A configuration node is turned into a pair of parent product and
                    // configuration. The parent may be null, and ConfigureForProductConfiguration
                    // then returns without configuring anything.
                    return new ProductConfigurationSelection(configWrapper.ParentProduct?.Model, configWrapper.Model);
                // Models passed directly, and any other object, reach the type checks in
                // BuildContextMenu unchanged.
                default:
                    return selectedItem;
            }
        }

        /// <inheritdoc/>
        public void UpdateVisibilityForProductTarget(SupportedProductTarget productTarget)
        {
            // Reset ALL items to visible first, ensuring no stale state from previous runs
            foreach (var item in _menuItems)
            {
                // Separators are made visible again too. CleanupSeparators hides them afresh on
                // each build.
                item.IsVisible = true; // Reset to visible first
                // Separators keep their IsEnabled value. Only their visibility takes part in a
                // build.
                if (!item.IsSeparator)
                {
                    item.IsEnabled = true; // Reset to enabled first
                }
            }

            // A target not listed here leaves every item visible.
            switch (productTarget)
            {
                // Each target method only flips the items it names. Anything it does not mention
                // stays visible and enabled from the reset above.
                case SupportedProductTarget.IntuneApps:
                    ConfigureVisibilityForIntuneApps();
                    break;
                case SupportedProductTarget.IntuneUpdates:
                    ConfigureVisibilityForIntuneUpdates();
                    break;
                case SupportedProductTarget.SCCM:
                    ConfigureVisibilityForConfigMgrApps();
                    break;
                case SupportedProductTarget.WSUS:
                    ConfigureVisibilityForWsus();
                    break;
            }

            // The header is set for every target, so switching targets never leaves the wrong
            // label from an earlier open.
            SetHeader(ProductTreeContextMenuAction.RecreateDetection,
                productTarget == SupportedProductTarget.IntuneUpdates
                    ? "Recreate Detection and Requirement Scripts"
                    : "Recreate Detection Scripts");
        }

        /// <inheritdoc/>
        public void ExecuteAction(ProductTreeContextMenuAction action)
        {
            // The tenant is reduced to its id here. The event carries a null id when the last
            // build had no tenant.
            var eventArgs = new ContextMenuActionEventArgs(
                action,
                _currentSelectedItem,
                _currentProductTarget,
                _currentProductType,
                _currentPackageSource,
                _currentTenant?.Id);

            // With no subscriber the command does nothing. The null-conditional call avoids an
            // exception in that case.
            ActionRequested?.Invoke(this, eventArgs);
        }

        /// <inheritdoc/>
        public ProductTreeContextMenuItemViewModel GetMenuItem(ProductTreeContextMenuAction action)
        {
            // Returns null for an action that was never added, such as a separator's, instead of
            // throwing. The configure steps check that null before they write counts and ticks.
            _menuItemLookup.TryGetValue(action, out var item);
            return item;
        }

        /// <inheritdoc/>
        public void SetEnabled(ProductTreeContextMenuAction action, bool isEnabled)
        {
            // Like SetVisible, SetChecked and SetHeader, an action missing from the lookup is
            // ignored without error. A configure step that names an action never added therefore
            // changes nothing.
            if (_menuItemLookup.TryGetValue(action, out var item))
            {
                item.IsEnabled = isEnabled;
            }
        }

        /// <inheritdoc/>
        public void SetVisible(ProductTreeContextMenuAction action, bool isVisible)
        {
            if (_menuItemLookup.TryGetValue(action, out var item))
            {
                item.IsVisible = isVisible;
            }
        }

        /// <inheritdoc/>
        public void SetChecked(ProductTreeContextMenuAction action, bool isChecked)
        {
            if (_menuItemLookup.TryGetValue(action, out var item))
            {
                item.IsChecked = isChecked;
            }
        }

        /// <inheritdoc/>
        public void SetHeader(ProductTreeContextMenuAction action, string header)
        {
            if (_menuItemLookup.TryGetValue(action, out var item))
            {
                item.Header = header;
            }
        }

        #endregion

        #region Private Methods - Menu Item Creation

        /// <summary>
        /// Initializes all menu items in the correct order.
        /// </summary>
        private void InitializeMenuItems()
        {
            // Learn More About Right-Click Options
            AddMenuItem(ProductTreeContextMenuAction.LearnMoreAboutRightClick, "Learn More About Right-Click Options");

            // Information items
            AddMenuItem(ProductTreeContextMenuAction.ShowPackageInfo, "Show Package Info");
            // Items are added in the order they are shown. The three information items sit
            // together before the first separator.
            AddMenuItem(ProductTreeContextMenuAction.ShowApplicabilityRules, "Show Applicability Rules");
            AddMenuItem(ProductTreeContextMenuAction.ShowDependencies, "Show Dependencies");

            // Pause option
            AddMenuItem(ProductTreeContextMenuAction.ProductPause, "Pause Product");

            // Separators are added unconditionally. CleanupSeparators later hides any that end up
            // first, last or next to another visible separator.
            AddSeparator();

            // Content management
            AddMenuItem(ProductTreeContextMenuAction.SwitchToFullContent, "Switch to Full Content");
            AddMenuItem(ProductTreeContextMenuAction.SwitchToMetadataOnly, "Switch to Metadata Only");
            // Shares its header with ManageIntuneNamingConvention. For each of the four targets
            // with a visibility method, at most one of the two stays visible.
            AddMenuItem(ProductTreeContextMenuAction.ManageWsusNamingConvention, "Manage Naming Convention");

            AddSeparator();

            // Blocking Process Management
            AddMenuItem(ProductTreeContextMenuAction.ManageBlockingProcesses, "Manage Conflicting Processes");

            AddSeparator();

            // Configuration options
            AddMenuItem(ProductTreeContextMenuAction.SetApplicationRequirements, "Set Application Architecture Requirements");
            // AddCommand and ManageCommand both open script handling. Each configure step shows
            // exactly one of them, based on whether any script setting exists.
            AddMenuItem(ProductTreeContextMenuAction.AddCommand, "Add Pre/Post Scripts");
            AddMenuItem(ProductTreeContextMenuAction.ManageCommand, "Manage Pre/Post Scripts");
            AddMenuItem(ProductTreeContextMenuAction.PredefinedScripts, "Predefined Scripts");
            AddMenuItem(ProductTreeContextMenuAction.DeleteShortcut, "Delete Desktop Shortcut");
            AddMenuItem(ProductTreeContextMenuAction.DisableSelfUpdater, "Disable Self-Updater");
            AddMenuItem(ProductTreeContextMenuAction.ManageLogging, "Manage Logging");
            AddMenuItem(ProductTreeContextMenuAction.ModifyCommandLine, "Modify Command Line");
            AddMenuItem(ProductTreeContextMenuAction.ManageReturnCodes, "Manage Return Codes");
            AddMenuItem(ProductTreeContextMenuAction.ManageMstFile, "Manage MST File");
            AddMenuItem(ProductTreeContextMenuAction.ManageAssignments, "Manage Assignments");
            AddMenuItem(ProductTreeContextMenuAction.ManageDynamicAssignments, "Manage Automatic Deployment Rules");
            AddMenuItem(ProductTreeContextMenuAction.ManageIntuneCategories, "Manage Categories");
            // This header is replaced by SetHeaderWithCount on the Intune paths of the product,
            // configuration, vendor and all-vendors steps. On those paths the starting text is
            // overwritten.
            AddMenuItem(ProductTreeContextMenuAction.ManageIntuneAppEsp, "Manage ESPs");
            AddMenuItem(ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag, "Manage Role Scope Tags");
            AddMenuItem(ProductTreeContextMenuAction.ManageIntuneNamingConvention, "Manage Naming Convention");
            AddMenuItem(ProductTreeContextMenuAction.OverrideWin32Options, "Override Win32 Options");
            // Shares its header with ManageIntuneCategories. Intune targets hide this one,
            // ConfigMgr hides the Intune one, and WSUS hides both.
            AddMenuItem(ProductTreeContextMenuAction.ManageSccmCategories, "Manage Categories");
            AddMenuItem(ProductTreeContextMenuAction.ManageSccmRoleScopeTags, "Manage Security Scopes");
            AddMenuItem(ProductTreeContextMenuAction.ManageSccmContentDistribution, "Manage Content Distribution");
            AddMenuItem(ProductTreeContextMenuAction.ManageAppExperience, "Manage App Experience");
            AddMenuItem(ProductTreeContextMenuAction.SetInstallBehavior, "Set Install Behavior");
            AddMenuItem(ProductTreeContextMenuAction.MoveApplication, "Move Application");

            AddSeparator();

            // Feature flags
            AddMenuItem(ProductTreeContextMenuAction.CustomAppProperties, "Custom App Properties");
            AddMenuItem(ProductTreeContextMenuAction.CustomIntuneAppProperties, "Custom Intune App Properties");
            AddMenuItem(ProductTreeContextMenuAction.IsFeaturedApp, "Featured App");
            AddMenuItem(ProductTreeContextMenuAction.ExcludeFromAutoEnroll, "Exclude From Auto-Enrollment");
            AddMenuItem(ProductTreeContextMenuAction.RepublishProduct, "Republish Product");
            AddMenuItem(ProductTreeContextMenuAction.PublishNow, "Publish Now");
            // UpdateVisibilityForProductTarget rewrites this header on every build, so this text
            // is only the starting value.
            AddMenuItem(ProductTreeContextMenuAction.RecreateDetection, "Recreate Detection Scripts");
            AddMenuItem(ProductTreeContextMenuAction.SccmAppUpdateAndRetention, "App Update Mode & Retention");

            // Staged content location
            AddMenuItem(ProductTreeContextMenuAction.ShowLocalContentRepo, "Show Staged Content Repository");

            // On a product node with multiple configurations off, every item after this separator
            // is hidden. The separator then becomes the last visible entry, and CleanupSeparators
            // hides it.
            AddSeparator();

            // Configuration items (manage shared options)
            AddMenuItem(ProductTreeContextMenuAction.ManageConfigurations, "Manage Configurations...");
            // These three actions have no entry in ActionToIconKey, so CreateIconImage returns
            // null and they show no icon.
            AddMenuItem(ProductTreeContextMenuAction.NewConfiguration, "New Configuration...");
            AddMenuItem(ProductTreeContextMenuAction.DuplicateAsConfiguration, "Duplicate as New Configuration...");
            AddMenuItem(ProductTreeContextMenuAction.DeleteConfiguration, "Delete Configuration");

            // Wire up commands
            foreach (var item in _menuItems.Where(m => !m.IsSeparator))
            {
                // The foreach variable is a fresh variable in each iteration, so every lambda
                // captures its own item. Each command reads item.Action when it runs and raises
                // the event with the context of the latest build.
                item.Command = new DelegateCommand(() => ExecuteAction(item.Action));
            }
        }

        /// <summary>
        /// Adds a menu item to the collection and lookup.
        /// </summary>
        private void AddMenuItem(ProductTreeContextMenuAction action, string header)
        {
            // Header text is set here, and later calls to SetHeader or SetHeaderWithCount can
            // replace it.
            var item = new ProductTreeContextMenuItemViewModel(action, header);
            // Checkability is fixed once at creation. Actions not listed in IsActionCheckable are
            // never checkable.
            item.IsCheckable = IsActionCheckable(action);
            // The list keeps insertion order, which is the display order used by
            // CleanupSeparators.
            _menuItems.Add(item);
            // The indexer lets a repeated action replace the lookup entry, while the list keeps
            // both items. Each action should be added only once.
            _menuItemLookup[action] = item;
        }

        /// <summary>
        /// Adds a separator to the menu.
        /// </summary>
        private void AddSeparator()
        {
            // Separators go only into the list, never into the lookup, so the Set helpers cannot
            // address them.
            _menuItems.Add(ProductTreeContextMenuItemViewModel.CreateSeparator());
        }

        #endregion

        #region Private Methods - Visibility Configuration

        /// <summary>
        /// Configures visibility for Intune Apps (not Updates).
        /// </summary>
        private void ConfigureVisibilityForIntuneApps()
        {
            // Hides the content, WSUS and ConfigMgr items. Items not named here stay visible from
            // the reset in UpdateVisibilityForProductTarget.
            SetVisible(ProductTreeContextMenuAction.SwitchToFullContent, false);
            SetVisible(ProductTreeContextMenuAction.SwitchToMetadataOnly, false);
            SetVisible(ProductTreeContextMenuAction.ShowApplicabilityRules, false);
            SetVisible(ProductTreeContextMenuAction.ManageWsusNamingConvention, false);
            SetVisible(ProductTreeContextMenuAction.ManageSccmCategories, false);
            SetVisible(ProductTreeContextMenuAction.ManageSccmRoleScopeTags, false);
            SetVisible(ProductTreeContextMenuAction.ManageSccmContentDistribution, false);
            SetVisible(ProductTreeContextMenuAction.ManageAppExperience, false);
            SetVisible(ProductTreeContextMenuAction.SetInstallBehavior, false);
            SetVisible(ProductTreeContextMenuAction.MoveApplication, false);
            SetVisible(ProductTreeContextMenuAction.CustomAppProperties, false);
            SetVisible(ProductTreeContextMenuAction.SccmAppUpdateAndRetention, false);
            SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, false);

            // Intune-specific items
            SetVisible(ProductTreeContextMenuAction.ManageAssignments, true);
            // Every item is already visible after the reset. These calls keep the full Intune set
            // listed in one place.
            SetVisible(ProductTreeContextMenuAction.ManageIntuneCategories, true);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneAppEsp, true);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag, true);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneNamingConvention, true);
            SetVisible(ProductTreeContextMenuAction.CustomIntuneAppProperties, true);
            SetVisible(ProductTreeContextMenuAction.IsFeaturedApp, true);
        }

        /// <summary>
        /// Configures visibility for Intune Updates.
        /// </summary>
        private void ConfigureVisibilityForIntuneUpdates()
        {
            // Starts from the Intune Apps set and then changes four items. This call must stay
            // first so that the following calls override it.
            ConfigureVisibilityForIntuneApps();
            // Shown at target level, but the product and vendor steps hide it again. Only the
            // all-vendors step for Intune updates keeps it, and only when the tenant has automatic
            // deployment rules.
            SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, true);
            SetVisible(ProductTreeContextMenuAction.IsFeaturedApp, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneAppEsp, false);
            // ConfigureForProduct also hides this item for Intune updates. Vendor, all-vendors and
            // configuration nodes hide it for every target.
            SetVisible(ProductTreeContextMenuAction.SetApplicationRequirements, false);
        }

        /// <summary>
        /// Configures visibility for ConfigMgr Apps.
        /// </summary>
        private void ConfigureVisibilityForConfigMgrApps()
        {
            // Hides the WSUS content items and every Intune item. OverrideWin32Options is hidden
            // here as well.
            SetVisible(ProductTreeContextMenuAction.SwitchToFullContent, false);
            SetVisible(ProductTreeContextMenuAction.SwitchToMetadataOnly, false);
            SetVisible(ProductTreeContextMenuAction.ShowApplicabilityRules, false);
            SetVisible(ProductTreeContextMenuAction.ManageWsusNamingConvention, false);
            SetVisible(ProductTreeContextMenuAction.ManageAssignments, false);
            SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneCategories, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneAppEsp, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneNamingConvention, false);
            SetVisible(ProductTreeContextMenuAction.OverrideWin32Options, false);
            SetVisible(ProductTreeContextMenuAction.CustomIntuneAppProperties, false);

            // ConfigMgr-specific items
            SetVisible(ProductTreeContextMenuAction.ManageSccmCategories, true);
            SetVisible(ProductTreeContextMenuAction.ManageSccmRoleScopeTags, true);
            SetVisible(ProductTreeContextMenuAction.ManageSccmContentDistribution, true);
            SetVisible(ProductTreeContextMenuAction.ManageAppExperience, true);
            SetVisible(ProductTreeContextMenuAction.SetInstallBehavior, true);
            SetVisible(ProductTreeContextMenuAction.MoveApplication, true);
            SetVisible(ProductTreeContextMenuAction.CustomAppProperties, true);
            SetVisible(ProductTreeContextMenuAction.SccmAppUpdateAndRetention, true);
            SetVisible(ProductTreeContextMenuAction.IsFeaturedApp, true);
            // Visible here with the header "Recreate Detection Scripts", because only Intune
            // updates gets the longer header.
            SetVisible(ProductTreeContextMenuAction.RecreateDetection, true);
        }

        /// <summary>
        /// Configures visibility for WSUS.
        /// </summary>
        private void ConfigureVisibilityForWsus()
        {
            // Only WSUS shows the content pair and applicability rules at target level. The
            // configuration step hides applicability rules again.
            SetVisible(ProductTreeContextMenuAction.SwitchToFullContent, true);
            SetVisible(ProductTreeContextMenuAction.SwitchToMetadataOnly, true);
            SetVisible(ProductTreeContextMenuAction.ShowApplicabilityRules, true);
            SetVisible(ProductTreeContextMenuAction.ManageWsusNamingConvention, true);

            // Hide items not relevant to WSUS
            SetVisible(ProductTreeContextMenuAction.ManageAssignments, false);
            SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneCategories, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneAppEsp, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneNamingConvention, false);
            SetVisible(ProductTreeContextMenuAction.OverrideWin32Options, false);
            SetVisible(ProductTreeContextMenuAction.CustomIntuneAppProperties, false);
            SetVisible(ProductTreeContextMenuAction.IsFeaturedApp, false);
            SetVisible(ProductTreeContextMenuAction.ManageSccmCategories, false);
            SetVisible(ProductTreeContextMenuAction.ManageSccmRoleScopeTags, false);
            SetVisible(ProductTreeContextMenuAction.ManageSccmContentDistribution, false);
            SetVisible(ProductTreeContextMenuAction.ManageAppExperience, false);
            SetVisible(ProductTreeContextMenuAction.SetInstallBehavior, false);
            SetVisible(ProductTreeContextMenuAction.MoveApplication, false);
            SetVisible(ProductTreeContextMenuAction.CustomAppProperties, false);
            SetVisible(ProductTreeContextMenuAction.SccmAppUpdateAndRetention, false);
            SetVisible(ProductTreeContextMenuAction.RecreateDetection, false);
            // WSUS hides the architecture item too, matching the product step, which hides it for
            // WSUS and Intune updates.
            SetVisible(ProductTreeContextMenuAction.SetApplicationRequirements, false);
        }

        #endregion

        #region Private Methods - Selection-Based Configuration

        /// <summary>
        /// Configures the menu for a product selection.
        /// </summary>
        private void ConfigureForProduct(Product product, bool isNodeChecked, SupportedProductTarget productTarget)
        {
            // Resolved again inside ConfigureProductSpecificOptions. Each call returns its own
            // object, so ticks set here and there read the same values but not the same instance.
            var options = ResolveProductOptionsForDisplay(product);
            // Flags are keyed by product type, package source, product id and tenant id. A product
            // with a null id passes that null to the lookup.
            var storedFlags = _coreSettingsService.GetProductFlags(_currentProductType, _currentPackageSource, product.ProductId, _currentTenant?.Id);
            // With no stored flags, a new ProductFlags built from the product's identity supplies
            // the pause, publish, republish and recreate ticks. A null product id is replaced with
            // Guid.Empty there.
            var flags = storedFlags != null
                ? storedFlags
                : new ProductFlags(product.ProductId ?? Guid.Empty, _currentProductType, _currentPackageSource, _currentTenant?.Id, product.Name);

            // Update for Dependency Payloads
            var isDependencyPayload = _currentPackageSource != PackageSource.VELVEREN;
            // isDependencyPayload is true for every package source other than
            // PackageSource.VELVEREN. Package info is then both hidden and disabled.
            SetVisible(ProductTreeContextMenuAction.ShowPackageInfo, !isDependencyPayload);
            SetEnabled(ProductTreeContextMenuAction.ShowPackageInfo, !isDependencyPayload);
            SetChecked(ProductTreeContextMenuAction.ShowPackageInfo, false);
            // A null list and an empty list both count as no dependencies.
            var hasDependencies = product.DependencyIds != null && product.DependencyIds.Count > 0;
            SetVisible(ProductTreeContextMenuAction.ShowDependencies, !isDependencyPayload);
            // Shows Dependencies stays visible but is disabled when the product lists no
            // dependency ids.
            SetEnabled(ProductTreeContextMenuAction.ShowDependencies, !isDependencyPayload && hasDependencies);
            SetChecked(ProductTreeContextMenuAction.ShowDependencies, false);

            // Pause product
            SetVisible(ProductTreeContextMenuAction.ProductPause, true);
            // Pause, Publish Now, Republish and Recreate Detection are enabled only when the tree
            // node is checked.
            SetEnabled(ProductTreeContextMenuAction.ProductPause, isNodeChecked);
            // The pause tick comes from stored flags, not from the right-click options, so it
            // reflects the flag even while the item is disabled.
            SetChecked(ProductTreeContextMenuAction.ProductPause, flags.IsPaused);

            // Publish Now
            SetVisible(ProductTreeContextMenuAction.PublishNow, true);
            SetEnabled(ProductTreeContextMenuAction.PublishNow, isNodeChecked);
            SetChecked(ProductTreeContextMenuAction.PublishNow, flags.PublishNow);

            // Visibility is not set here. The item stays visible from the reset, because no target
            // hides it.
            SetEnabled(ProductTreeContextMenuAction.ManageBlockingProcesses, true);
            // Ticked whenever any policy other than NoBlockingProcesses is set. This includes the
            // MCP default written during option resolution.
            SetChecked(ProductTreeContextMenuAction.ManageBlockingProcesses, options.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None);

            // For WSUS and Intune updates this repeats the target-level hiding. For ConfigMgr,
            // Intune apps and unlisted targets the item is shown and ticked from the product's
            // architecture data.
            if (productTarget == SupportedProductTarget.WSUS || productTarget == SupportedProductTarget.IntuneUpdates)
            {
                // Hide for WSUS and Intune Updates
                SetVisible(ProductTreeContextMenuAction.SetApplicationRequirements, false);
            }
            else
            {
                // Any single architecture or OS requirement is enough to tick the item. A null
                // ApplicableArchitectures counts as no requirements.
                var hasArchitectureRequirements = product.ApplicableArchitectures != null &&
                    (product.ApplicableArchitectures.SupportsARM64 ||
                     product.ApplicableArchitectures.SupportsX86 ||
                     product.ApplicableArchitectures.SupportsX64 ||
                     product.ApplicableArchitectures.RequiresWorkstationOS ||
                     product.ApplicableArchitectures.RequiresServerOS);

                // The tick comes from the product model, not from right-click options. A resolver
                // does not change it.
                SetVisible(ProductTreeContextMenuAction.SetApplicationRequirements, true);
                SetChecked(ProductTreeContextMenuAction.SetApplicationRequirements, hasArchitectureRequirements);
            }

            // Pre/post scripts
            var hasPreCommand = !string.IsNullOrEmpty(options.PreCommand);
            var hasPostCommand = !string.IsNullOrEmpty(options.PostCommand);
            var hasPreCommandUninstall = !string.IsNullOrEmpty(options.PreCommandUninstall);
            var hasPostCommandUninstall = !string.IsNullOrEmpty(options.PostCommandUninstall);
            // A null list makes ?.Count > 0 false, because comparing a null int? with > yields
            // false. A missing list therefore counts as no files.
            var hasAdditionalFiles = options.AdditionalFiles?.Count > 0;
            var hasAdditionalFolders = options.AdditionalFolders?.Count > 0;
            // Add and Manage are mutually exclusive. Only one is visible, depending on whether any
            // script, extra file or extra folder is set.
            var hasCommandConfigured = hasPreCommand || hasPostCommand || hasPreCommandUninstall || hasPostCommandUninstall || hasAdditionalFiles || hasAdditionalFolders;

            // AddCommand gets the same tick value as ManageCommand, even though it is hidden
            // whenever that value is true.
            SetVisible(ProductTreeContextMenuAction.AddCommand, !hasCommandConfigured);
            SetChecked(ProductTreeContextMenuAction.AddCommand, hasCommandConfigured);
            SetVisible(ProductTreeContextMenuAction.ManageCommand, hasCommandConfigured);
            SetChecked(ProductTreeContextMenuAction.ManageCommand, hasCommandConfigured);


            // Check if product has predefined scripts available
            var hasPredefinedScripts = !string.IsNullOrEmpty(product.RecommendedPreScriptPath) ||
                                       !string.IsNullOrEmpty(product.RecommendedPostScriptPath) ||
                                       !string.IsNullOrEmpty(product.RequiredPreScriptPath) ||
                                       !string.IsNullOrEmpty(product.RequiredPostScriptPath);
            // The tick reflects only accepted recommended scripts. Required script paths make the
            // item visible but never tick it.
            var hasPredefinedScriptsChecked = (!string.IsNullOrEmpty(product.RecommendedPreScriptPath) && product.IsRecommendedPreScriptAccepted) ||
                                             (!string.IsNullOrEmpty(product.RecommendedPostScriptPath) && product.IsRecommendedPostScriptAccepted);

            // A product with only required script paths shows the item unticked. Worked case:
            // RequiredPreScriptPath set and no recommended paths gives visible true and checked
            // false.
            SetVisible(ProductTreeContextMenuAction.PredefinedScripts, hasPredefinedScripts);
            SetChecked(ProductTreeContextMenuAction.PredefinedScripts, hasPredefinedScriptsChecked);

            // Delete desktop shortcut
            var supportsDeleteShortcut = product.SupportDeleteDesktopShortcut();
            // Visibility stays as the reset left it, so an unsupported product shows the item
            // disabled rather than hidden.
            SetEnabled(ProductTreeContextMenuAction.DeleteShortcut, supportsDeleteShortcut);
            // Support is checked first, so a stored option on a product that cannot use it shows
            // unticked.
            SetChecked(ProductTreeContextMenuAction.DeleteShortcut, supportsDeleteShortcut && options.IsDeleteShortCutEnabled);

            // Disable self-updater
            var supportsDisableSelfUpdater = product.SupportDisableSelfUpdate();
            SetEnabled(ProductTreeContextMenuAction.DisableSelfUpdater, supportsDisableSelfUpdater);
            SetChecked(ProductTreeContextMenuAction.DisableSelfUpdater, supportsDisableSelfUpdater && options.IsDisableSelfUpdaterEnabled);

            // Logging
            SetEnabled(ProductTreeContextMenuAction.ManageLogging, product.SupportsLogging);
            // LoggingOptions is read only when SupportsLogging is true, because the && stops at a
            // false left side.
            SetChecked(ProductTreeContextMenuAction.ManageLogging, product.SupportsLogging && options.LoggingOptions.EnableLogging);

            // Command line
            SetVisible(ProductTreeContextMenuAction.ModifyCommandLine, true);
            SetEnabled(ProductTreeContextMenuAction.ModifyCommandLine, true);
            // Either additional arguments or a full command-line override ticks the item. Both
            // empty leaves it unticked.
            SetChecked(ProductTreeContextMenuAction.ModifyCommandLine, !string.IsNullOrEmpty(options.AdditionalArg) || !string.IsNullOrEmpty(options.CommandLineOverride));

            // Return codes
            SetVisible(ProductTreeContextMenuAction.ManageReturnCodes, true);
            // Without a resolver the tick reads product.RightClickOptions directly, not the vendor
            // fallback used by options. A product that only inherits vendor return codes therefore
            // shows unticked on that path.
            SetEnabled(ProductTreeContextMenuAction.ManageReturnCodes, true);
            // The return-codes tick uses the resolver when both a resolver and a product id exist.
            // Otherwise it uses the product's own options.
            SetChecked(ProductTreeContextMenuAction.ManageReturnCodes, _currentResolver != null && product.ProductId.HasValue
                        ? _currentResolver.ResolveForProduct(_currentProductType, _currentTenant?.Id, product.ProductId.Value,
                            product.VendorName ?? string.Empty, product.McpDefaultEnabled, product.VendorId).ReturnCodes?.Count > 0
                        : (product.RightClickOptions?.ReturnCodes?.Count > 0));

            // Transform files (MST or CAB)
            var isMsiProduct = product.InstallerType == Product.InstallerTypeOptions.MSI;
            // Shown for every installer type so that users see it exists. Enabled and ticked only
            // for MSI.
            SetVisible(ProductTreeContextMenuAction.ManageMstFile, true);
            // Transform files apply only to MSI installers. The item stays visible but is disabled
            // for other installer types.
            SetEnabled(ProductTreeContextMenuAction.ManageMstFile, isMsiProduct);
            // Either transform path ticks the item. A non-MSI product with a stored transform path
            // shows unticked.
            SetChecked(ProductTreeContextMenuAction.ManageMstFile, isMsiProduct &&
                       (!string.IsNullOrEmpty(options.TransformFile) || !string.IsNullOrEmpty(options.CabTransformFile)));

            // Exclude from Auto-Enrollment
            SetVisible(ProductTreeContextMenuAction.ExcludeFromAutoEnroll, !isDependencyPayload);
            // Hidden items can still carry a tick. For isDependencyPayload both visibility and
            // tick are false.
            SetChecked(ProductTreeContextMenuAction.ExcludeFromAutoEnroll, options.ExcludedFromAutoEnroll && !isDependencyPayload);

            // Product-specific options
            SetEnabled(ProductTreeContextMenuAction.RepublishProduct, isNodeChecked);
            // Like pause and publish, republish and recreate detection read stored flags. Their
            // enabled state follows the node check.
            SetChecked(ProductTreeContextMenuAction.RepublishProduct, flags.RepublishProduct);
            SetEnabled(ProductTreeContextMenuAction.RecreateDetection, isNodeChecked);
            SetChecked(ProductTreeContextMenuAction.RecreateDetection, flags.RecreateDetection);

            // Configuration items
            SetVisible(ProductTreeContextMenuAction.ManageConfigurations, _currentAllowMultipleConfigurations);
            // All three configuration items share the same flag for visibility and enabled state.
            SetEnabled(ProductTreeContextMenuAction.ManageConfigurations, _currentAllowMultipleConfigurations);
            SetVisible(ProductTreeContextMenuAction.NewConfiguration, _currentAllowMultipleConfigurations);
            SetEnabled(ProductTreeContextMenuAction.NewConfiguration, _currentAllowMultipleConfigurations);
            SetVisible(ProductTreeContextMenuAction.DuplicateAsConfiguration, _currentAllowMultipleConfigurations);
            SetEnabled(ProductTreeContextMenuAction.DuplicateAsConfiguration, _currentAllowMultipleConfigurations);
            // Delete Configuration is hidden on a product node. It appears only on a configuration
            // node.
            SetVisible(ProductTreeContextMenuAction.DeleteConfiguration, false);

            // Target-specific options
            ConfigureProductSpecificOptions(product, productTarget, isNodeChecked);
        }

        /// <summary>
        /// Configures the menu for a specific product configuration.
        /// This applies configuration-specific options while using the product for shared metadata.
        /// </summary>
        private void ConfigureForProductConfiguration(Product product, ProductConfiguration configuration, SupportedProductTarget productTarget)
        {
            // With no parent product or no configuration, the menu keeps only the target-based
            // visibility.
            if (product == null || configuration == null)
                return;

            // Overlay edits take precedence here, so a configuration with pending unsaved changes
            // shows those changes in its ticks.
            var options = ResolveConfigurationOptionsForDisplay(product, configuration);
            // These flags are keyed by configuration id as well as product, so each configuration
            // has its own pause, publish and republish state.
            var storedComputeFlags = _coreSettingsService.GetProductFlags(
                _currentProductType,
                _currentPackageSource,
                product.ProductId,
                _currentTenant?.Id,
                configuration.ConfigId);
            // The fallback flags carry no configuration id. The ticks then read whatever a new
            // ProductFlags holds.
            var flags = storedComputeFlags != null
                ? storedComputeFlags
                : new ProductFlags(
                    product.ProductId ?? Guid.Empty,
                    _currentProductType,
                    _currentPackageSource,
                    _currentTenant?.Id,
                    product.Name,
                    null);

            // Configuration items don't have package info or dependencies (shared with product)
            // These are disabled/hidden for configurations
            SetVisible(ProductTreeContextMenuAction.ShowPackageInfo, false);
            // These items are hidden for a configuration on every target, even where the target
            // visibility step showed them, because this step runs after it.
            SetVisible(ProductTreeContextMenuAction.ShowDependencies, false);
            SetVisible(ProductTreeContextMenuAction.ShowApplicabilityRules, false);
            SetVisible(ProductTreeContextMenuAction.ShowLocalContentRepo, false);
            SetVisible(ProductTreeContextMenuAction.SetApplicationRequirements, false);
            SetVisible(ProductTreeContextMenuAction.ExcludeFromAutoEnroll, false);
            SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, false);
            SetVisible(ProductTreeContextMenuAction.ManageIntuneNamingConvention, false);

            // Pause product (configuration-specific)
            SetVisible(ProductTreeContextMenuAction.ProductPause, true);
            // Configuration actions are gated on the configuration's Enabled flag instead of the
            // tree node's check state.
            SetEnabled(ProductTreeContextMenuAction.ProductPause, configuration.Enabled);
            // Worked case: a disabled configuration with a stored pause flag shows Pause ticked
            // but disabled.
            SetChecked(ProductTreeContextMenuAction.ProductPause, flags.IsPaused);

            // Publish Now (configuration-specific)
            SetVisible(ProductTreeContextMenuAction.PublishNow, true);
            // Enabled state follows configuration.Enabled here, where the product step used the
            // tree node's check.
            SetEnabled(ProductTreeContextMenuAction.PublishNow, configuration.Enabled);
            SetChecked(ProductTreeContextMenuAction.PublishNow, flags.PublishNow);

            // Republish Product (configuration-specific)
            SetEnabled(ProductTreeContextMenuAction.RepublishProduct, configuration.Enabled && !options.MetaData);
            // Republish additionally needs metadata off. A configuration with MetaData set shows
            // republish disabled even when the configuration is enabled.
            SetChecked(ProductTreeContextMenuAction.RepublishProduct, flags.RepublishProduct);

            // Recreate Detection (configuration-specific)
            SetEnabled(ProductTreeContextMenuAction.RecreateDetection, configuration.Enabled);
            SetChecked(ProductTreeContextMenuAction.RecreateDetection, flags.RecreateDetection);

            // Set visible explicitly here, while the product step leaves its visibility to the
            // reset.
            SetVisible(ProductTreeContextMenuAction.ManageBlockingProcesses, true);
            SetEnabled(ProductTreeContextMenuAction.ManageBlockingProcesses, true);
            SetChecked(ProductTreeContextMenuAction.ManageBlockingProcesses, options.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None);

            // Configure command visibility based on configuration's command
            var hasCommandConfigured = !string.IsNullOrEmpty(options.PreCommand) ||
                                       !string.IsNullOrEmpty(options.PostCommand) ||
                                       !string.IsNullOrEmpty(options.PreCommandUninstall) ||
                                       !string.IsNullOrEmpty(options.PostCommandUninstall);

            // Only the four command strings count here. Additional files and folders are not
            // considered, unlike the product step.
            SetVisible(ProductTreeContextMenuAction.AddCommand, !hasCommandConfigured);
            SetChecked(ProductTreeContextMenuAction.AddCommand, hasCommandConfigured);
            SetVisible(ProductTreeContextMenuAction.ManageCommand, hasCommandConfigured);
            SetChecked(ProductTreeContextMenuAction.ManageCommand, hasCommandConfigured);

            // Predefined scripts (typically from product, not configuration overrides)
            SetVisible(ProductTreeContextMenuAction.PredefinedScripts, false);

            // Delete desktop shortcut
            var supportsDeleteShortcut = product.SupportDeleteDesktopShortcut();
            // Support comes from the parent product's methods, while the stored value comes from
            // the configuration's options.
            SetEnabled(ProductTreeContextMenuAction.DeleteShortcut, supportsDeleteShortcut);
            SetChecked(ProductTreeContextMenuAction.DeleteShortcut, supportsDeleteShortcut && options.IsDeleteShortCutEnabled);

            // Disable self-updater
            var supportsDisableSelfUpdater = product.SupportDisableSelfUpdate();
            SetEnabled(ProductTreeContextMenuAction.DisableSelfUpdater, supportsDisableSelfUpdater);
            SetChecked(ProductTreeContextMenuAction.DisableSelfUpdater, supportsDisableSelfUpdater && options.IsDisableSelfUpdaterEnabled);

            // Logging
            SetEnabled(ProductTreeContextMenuAction.ManageLogging, product.SupportsLogging);
            // LoggingOptions is read only when the product supports logging, because the && stops
            // at a false left side.
            SetChecked(ProductTreeContextMenuAction.ManageLogging, product.SupportsLogging && options.LoggingOptions.EnableLogging);

            // Command line
            SetVisible(ProductTreeContextMenuAction.ModifyCommandLine, true);
            SetEnabled(ProductTreeContextMenuAction.ModifyCommandLine, true);
            // Only the additional arguments tick this item for a configuration. The command-line
            // override is not considered.
            SetChecked(ProductTreeContextMenuAction.ModifyCommandLine, !string.IsNullOrEmpty(options.AdditionalArg));

            // Return codes
            SetVisible(ProductTreeContextMenuAction.ManageReturnCodes, true);
            SetEnabled(ProductTreeContextMenuAction.ManageReturnCodes, true);
            // The tick reads only the resolved configuration options. No resolver call is made,
            // unlike the product step.
            SetChecked(ProductTreeContextMenuAction.ManageReturnCodes, options.ReturnCodes?.Count > 0);

            // Transform files (MST or CAB)
            var isMsiProduct = product.InstallerType == Product.InstallerTypeOptions.MSI;
            SetVisible(ProductTreeContextMenuAction.ManageMstFile, true);
            // Same MSI rule as for products. The installer type comes from the parent product.
            SetEnabled(ProductTreeContextMenuAction.ManageMstFile, isMsiProduct);
            SetChecked(ProductTreeContextMenuAction.ManageMstFile, isMsiProduct &&
                       (!string.IsNullOrEmpty(options.TransformFile) || !string.IsNullOrEmpty(options.CabTransformFile)));

            // Configuration items
            SetVisible(ProductTreeContextMenuAction.ManageConfigurations, _currentAllowMultipleConfigurations);
            // The first three items appear on product and configuration nodes alike when multiple
            // configurations are allowed.
            SetEnabled(ProductTreeContextMenuAction.ManageConfigurations, _currentAllowMultipleConfigurations);
            SetVisible(ProductTreeContextMenuAction.NewConfiguration, _currentAllowMultipleConfigurations);
            SetEnabled(ProductTreeContextMenuAction.NewConfiguration, _currentAllowMultipleConfigurations);
            SetVisible(ProductTreeContextMenuAction.DuplicateAsConfiguration, _currentAllowMultipleConfigurations);
            SetEnabled(ProductTreeContextMenuAction.DuplicateAsConfiguration, _currentAllowMultipleConfigurations);
            // Delete is available only here, on a configuration node, and only with multiple
            // configurations allowed.
            SetVisible(ProductTreeContextMenuAction.DeleteConfiguration, _currentAllowMultipleConfigurations);
            SetEnabled(ProductTreeContextMenuAction.DeleteConfiguration, _currentAllowMultipleConfigurations);

            // Target-specific options applied to configuration
            ConfigureProductSpecificOptionsForConfiguration(product, configuration, productTarget);
        }

        /// <summary>
        /// Looks for an overlay entry keyed by product id plus configuration id before reading the
        /// configuration's own options. The overlay wins when present, so unsaved edits show in the
        /// menu. Both results are clones.
        /// </summary>
        private RightClickOptions ResolveConfigurationOptionsForDisplay(Product product, ProductConfiguration configuration)
        {
            // ConfigId is read before any null check on configuration. The caller at line 671
            // guarantees it is non-null.
            if (_currentOverlay != null && product != null && product.ProductId.HasValue)
            {
                // Overlay entries for configurations are keyed by product and configuration id.
                var scopeKey = AlroRex.Services.ProductTree.ConfigurationOverlayScopeKey.Encode(product.ProductId.Value, configuration.ConfigId);
                // The lookup uses the current product type and tenant id together with the scope
                // key. An entry stored under another tenant is not found.
                if (_currentOverlay.TryGet(_currentProductType, _currentTenant?.Id, scopeKey, out RightClickOptions overlayOptions))
                {
                    // The overlay entry is cloned so that the menu's display object cannot change
                    // the pending overlay.
                    return overlayOptions.Clone();
                }
            }

            // A configuration with no options shows defaults, so every checkbox reads as unset.
            return configuration?.RightClickOptions?.Clone() ?? new RightClickOptions();
        }

        /// <summary>
        /// Configures visibility and values for product for specific operations.
        /// </summary>
        private void ConfigureProductSpecificOptions(Product product, SupportedProductTarget productTarget, bool isNodeChecked)
        {
            // Target visibility has already run, so this switch only sets ticks, counts and a few
            // visibility overrides. Targets with no case here keep the generic settings from
            // ConfigureForProduct.
            var options = ResolveProductOptionsForDisplay(product);
            switch (productTarget)
            {
                // Intune apps and Intune updates share this case. The IsFeaturedApp block inside
                // separates them.
                case SupportedProductTarget.IntuneApps:
                case SupportedProductTarget.IntuneUpdates:
                    // Enable Intune-specific items
                    SetChecked(ProductTreeContextMenuAction.ManageAssignments, options.IntuneAssignments?.Items?.Count > 0);

                    // The item always exists, but the null check keeps the step working if an
                    // action is removed from InitializeMenuItems.
                    var intuneCategoriesItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneCategories);
                    if (intuneCategoriesItem != null)
                    {
                        // IntuneCategoryIDs is read for both header and tick. Worked case: three
                        // category ids give a count of 3 in the header and a ticked item.
                        intuneCategoriesItem.SetHeaderWithCount("Manage Categories", options.IntuneCategoryIDs.Count);
                        intuneCategoriesItem.IsChecked = options.IntuneCategoryIDs.Count > 0;
                    }

                    var espItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppEsp);
                    if (espItem != null)
                    {
                        espItem.SetHeaderWithCount("Manage Enrollment Status Page", options.IntuneAppEspIDs.Count);
                        espItem.IsChecked = options.IntuneAppEspIDs.Count > 0;
                    }

                    var intuneScopeTagsItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag);
                    if (intuneScopeTagsItem != null)
                    {
                        // Tag ids equal to the literal "0" are excluded from the count and the
                        // tick.
                        var intuneIds = options.IntuneAppRoleScopeTagIds.Count(t => t != "0");
                        // Worked case: ids "0" and "5" give a count of 1, so the header shows 1
                        // and the item is ticked.
                        intuneScopeTagsItem.SetHeaderWithCount("Manage Role Scope Tags", intuneIds);
                        intuneScopeTagsItem.IsChecked = intuneIds > 0;
                    }

                    // The naming-convention tick is set again below with the same expression. Both
                    // calls read the same options object.
                    SetChecked(ProductTreeContextMenuAction.ManageIntuneNamingConvention, !string.IsNullOrEmpty(options.IntuneNamingConvention));

                    // A tick comes from the first display-info entry's custom description or icon,
                    // or from an Intune naming convention. A null collection counts as no custom
                    // display info.
                    var isCustomIntuneAppsEnabled = product.DisplayInfoCollection != null &&
                                               (!string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedDescription) ||
                                                !string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedIcon) ||
                                                !string.IsNullOrEmpty(options.IntuneNamingConvention));
                    // The item is shown explicitly, even though the Intune visibility step already
                    // shows it.
                    SetVisible(ProductTreeContextMenuAction.CustomIntuneAppProperties, true);
                    SetChecked(ProductTreeContextMenuAction.CustomIntuneAppProperties, isCustomIntuneAppsEnabled);
                    SetChecked(ProductTreeContextMenuAction.ManageIntuneNamingConvention, !string.IsNullOrEmpty(options.IntuneNamingConvention));

                    // For Intune updates the featured item stays hidden from the target step. Only
                    // Intune apps show it here, enabled by the node check.
                    if (productTarget == SupportedProductTarget.IntuneApps)
                    {
                        SetVisible(ProductTreeContextMenuAction.IsFeaturedApp, true);
                        SetEnabled(ProductTreeContextMenuAction.IsFeaturedApp, isNodeChecked);
                        SetChecked(ProductTreeContextMenuAction.IsFeaturedApp, options.IsFeatured);
                    }

                    // Any non-null override object ticks the item, whatever its contents.
                    var hasIntunePublishingOverride = options.PublishingOptionsOverride != null;
                    SetChecked(ProductTreeContextMenuAction.OverrideWin32Options, hasIntunePublishingOverride);

                    // Automatic deployment rules are never shown on a product node, even for
                    // Intune updates.
                    SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, false);
                    // The SCCM and WSUS cases below read the same options object but set unrelated
                    // items.
                    break;

                case SupportedProductTarget.SCCM:
                    // ConfigMgr categories have two lists. Both counts go to the header, and the
                    // tick uses their sum.
                    var sccmCategoriesItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmCategories);
                    if (sccmCategoriesItem != null)
                    {
                        // Worked case: 2 admin and 1 user category give a total of 3, so the item
                        // is ticked. Both lists empty gives 0 and no tick.
                        var totalSccmCategories = options.SccmAdminCategories.Count + options.SccmUserCategories.Count;
                        sccmCategoriesItem.SetHeaderWithDualCount("Manage Categories", options.SccmAdminCategories.Count, options.SccmUserCategories.Count);
                        sccmCategoriesItem.IsChecked = totalSccmCategories > 0;
                    }

                    var sccmScopeTagsItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmRoleScopeTags);
                    if (sccmScopeTagsItem != null)
                    {
                        // Any id other than the literal "SMS00UNA", or enforcement being on, ticks
                        // the item. An empty id list ticks it only when enforcement is on.
                        var hasCustomScopeTags = options.SccmRoleScopeTagIDs.Any(id => id != "SMS00UNA") || options.SccmEnforceRoleScopeTags;
                        // Worked case: ids containing only "SMS00UNA" with enforcement off leave
                        // the item unticked. Any other id ticks it.
                        sccmScopeTagsItem.IsChecked = hasCustomScopeTags;
                    }

                    var sccmDistributionItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmContentDistribution);
                    if (sccmDistributionItem != null)
                    {
                        // Any non-null distribution override ticks the item, whatever its
                        // contents.
                        sccmDistributionItem.IsChecked = options.DistributionOverride != null;
                    }

                    // The item is ticked unless every setting is inherited and every value equals
                    // these exact values: no user interaction, system-user install, either logon
                    // state, normal visibility, restart by return codes, a max runtime of 120 and
                    // an estimated runtime of 5. A single difference ticks it.
                    var hasAppExperienceOverride = !( options.InheritInstallationBehavior &&
                                                    options.InheritLogonRequirement &&
                                                    options.InheritProgramVisibility &&
                                                    options.InheritUserInteraction &&
                                                    options.InheritMaxRuntime &&
                                                    options.InheritEstimatedRuntime &&
                                                    options.InheritRestartBehavior &&
                                                    options.ConfigMgrAllowUserInteraction == false &&
                                                    options.AppInstallBehavior == ScriptRunnerEnums.InstallationBehavior.System &&
                                                    options.ConfigMgrAppLogonRequirement == LogonRequirement.LoggedOnOrOff &&
                                                    options.ConfigMgrAppProgramVisibility == ProgramVisibility.Normal &&
                                                    options.ConfigMgrAppRestartBehavior == RestartBehavior.BasedOnExitCode &&
                                                    options.MaxRuntime == 120 &&
                                                    options.EstimatedRuntime == 5);
                    // Worked case: all Inherit flags true, all values at the listed defaults, but
                    // MaxRuntime 60 gives an inner expression of false, so the item is ticked.
                    SetChecked(ProductTreeContextMenuAction.ManageAppExperience, hasAppExperienceOverride);

                    // The name "Enabled" here means "nothing is customised". Its negation below
                    // gives the tick: a custom name, or any custom name, description or icon on
                    // the first display-info entry.
                    var customAppPropsItemEnabled = string.IsNullOrEmpty(options.CustomName) &&
                        (product.DisplayInfoCollection == null ||
                        (string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedDescription) &&
                         string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedIcon) &&
                         string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedName)));

                    // Worked case: CustomName empty and a first display-info entry with a custom
                    // icon makes the inner check false, so the item is ticked.
                    var customAppChecked = !customAppPropsItemEnabled;
                    SetChecked(ProductTreeContextMenuAction.CustomAppProperties, customAppChecked);
                    // Any non-empty folder path ticks the item.
                    SetChecked(ProductTreeContextMenuAction.MoveApplication, !string.IsNullOrEmpty(options.SccmFolder));
                    // The tick mirrors EnableInstallBehavior directly.
                    SetChecked(ProductTreeContextMenuAction.SetInstallBehavior, options.EnableInstallBehavior);


                    // Ticked when the update mode is not UserChoice, or when retention has any
                    // value, even false.
                    var hasAppUpdateOverride = options.SccmAppUpdateMode != UpdateMode.Inherited || options.EnableSccmAppRetention.HasValue;
                    // The same override expression is used for configuration, vendor and
                    // all-vendors nodes.
                    SetChecked(ProductTreeContextMenuAction.SccmAppUpdateAndRetention, hasAppUpdateOverride);

                    // Featured Application — applies to SCCM too.
                    SetEnabled(ProductTreeContextMenuAction.IsFeaturedApp, isNodeChecked);
                    // For SCCM the featured item is visible from the ConfigMgr visibility step.
                    // Here only its enabled state and tick are set.
                    SetChecked(ProductTreeContextMenuAction.IsFeaturedApp, options.IsFeatured);
                    break;

                case SupportedProductTarget.WSUS:
                    // Exactly one of the two content items is ticked, because they read MetaData
                    // and its negation.
                    SetChecked(ProductTreeContextMenuAction.SwitchToFullContent, !options.MetaData);
                    SetChecked(ProductTreeContextMenuAction.SwitchToMetadataOnly, options.MetaData);
                    SetChecked(ProductTreeContextMenuAction.ManageWsusNamingConvention, !string.IsNullOrEmpty(options.CustomName));

                    // Applicability rules and staged content are shown for a WSUS product, but
                    // never ticked.
                    SetVisible(ProductTreeContextMenuAction.ShowApplicabilityRules, true);
                    SetChecked(ProductTreeContextMenuAction.ShowApplicabilityRules, false);
                    // Shown here for WSUS products, while the reset already left it visible for
                    // other targets. It is never ticked.
                    SetVisible(ProductTreeContextMenuAction.ShowLocalContentRepo, true);
                    SetEnabled(ProductTreeContextMenuAction.ShowLocalContentRepo, true);
                    SetChecked(ProductTreeContextMenuAction.ShowLocalContentRepo, false);
                    break;
            }
        }

        /// <summary>
        /// Configures visibility and values for product configurations with specific operations.
        /// Handles configuration-specific values while hiding product-level items.
        /// </summary>
        private void ConfigureProductSpecificOptionsForConfiguration(Product product, ProductConfiguration configuration, SupportedProductTarget productTarget)
        {
            // Resolved again with the overlay, so ticks in this switch see the same pending edits
            // as ConfigureForProductConfiguration.
            var options = ResolveConfigurationOptionsForDisplay(product, configuration);
            switch (productTarget)
            {
                case SupportedProductTarget.IntuneApps:
                case SupportedProductTarget.IntuneUpdates:
                    // Configuration-specific Intune items
                    SetChecked(ProductTreeContextMenuAction.ManageAssignments, options.IntuneAssignments?.Items?.Count > 0);

                    var intuneCategoriesItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneCategories);
                    if (intuneCategoriesItem != null)
                    {
                        intuneCategoriesItem.SetHeaderWithCount("Manage Categories", options.IntuneCategoryIDs.Count);
                        intuneCategoriesItem.IsChecked = options.IntuneCategoryIDs.Count > 0;
                    }

                    var espItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppEsp);
                    if (espItem != null)
                    {
                        espItem.SetHeaderWithCount("Manage Enrollment Status Page", options.IntuneAppEspIDs.Count);
                        espItem.IsChecked = options.IntuneAppEspIDs.Count > 0;
                    }

                    var intuneScopeTagsItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag);
                    if (intuneScopeTagsItem != null)
                    {
                        var intuneIds = options.IntuneAppRoleScopeTagIds.Count(t => t != "0");
                        intuneScopeTagsItem.SetHeaderWithCount("Manage Role Scope Tags", intuneIds);
                        intuneScopeTagsItem.IsChecked = intuneIds > 0;
                    }

                    // Custom Intune App Properties (product-level with visibility enabled)
                    var isCustomIntuneAppsEnabled = product.DisplayInfoCollection != null &&
                                               (!string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedDescription) ||
                                                !string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedIcon) ||
                                                !string.IsNullOrEmpty(options.IntuneNamingConvention));
                    SetVisible(ProductTreeContextMenuAction.CustomIntuneAppProperties, true);
                    SetChecked(ProductTreeContextMenuAction.CustomIntuneAppProperties, isCustomIntuneAppsEnabled);
                    SetChecked(ProductTreeContextMenuAction.ManageIntuneNamingConvention, !string.IsNullOrEmpty(options.IntuneNamingConvention));

                    // Featured is shown only for Intune apps. For Intune updates it stays hidden
                    // from the target step.
                    if (productTarget == SupportedProductTarget.IntuneApps)
                    {
                        SetVisible(ProductTreeContextMenuAction.IsFeaturedApp, true);
                        // Enabled state follows the configuration's Enabled flag here, not the
                        // node check.
                        SetEnabled(ProductTreeContextMenuAction.IsFeaturedApp, configuration.Enabled);
                        SetChecked(ProductTreeContextMenuAction.IsFeaturedApp, options.IsFeatured);
                    }

                    var hasIntunePublishingOverride = options.PublishingOptionsOverride != null;
                    SetChecked(ProductTreeContextMenuAction.OverrideWin32Options, hasIntunePublishingOverride);
                    // ManageDynamicAssignments needs no change here, because
                    // ConfigureForProductConfiguration already hid it.
                    break;

                case SupportedProductTarget.SCCM:
                    var sccmCategoriesItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmCategories);
                    if (sccmCategoriesItem != null)
                    {
                        var totalSccmCategories = options.SccmAdminCategories.Count + options.SccmUserCategories.Count;
                        sccmCategoriesItem.SetHeaderWithDualCount("Manage Categories", options.SccmAdminCategories.Count, options.SccmUserCategories.Count);
                        sccmCategoriesItem.IsChecked = totalSccmCategories > 0;
                    }

                    var sccmScopeTagsItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmRoleScopeTags);
                    if (sccmScopeTagsItem != null)
                    {
                        // Unlike the product and vendor checks, an empty id list never ticks the
                        // item here, even with enforcement on.
                        var hasCustomScopeTags = options.SccmRoleScopeTagIDs.Count > 0 && (options.SccmRoleScopeTagIDs.Any(id => id != "SMS00UNA") || options.SccmEnforceRoleScopeTags);
                        // Worked case: an empty id list with enforcement on gives false here, so
                        // the item is unticked.
                        sccmScopeTagsItem.IsChecked = hasCustomScopeTags;
                    }

                    var sccmDistributionItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmContentDistribution);
                    if (sccmDistributionItem != null)
                    {
                        sccmDistributionItem.IsChecked = options.DistributionOverride != null;
                    }

                    var hasAppExperienceOverride = !(options.InheritInstallationBehavior &&
                                                    options.InheritLogonRequirement &&
                                                    options.InheritProgramVisibility &&
                                                    options.InheritUserInteraction &&
                                                    options.InheritMaxRuntime &&
                                                    options.InheritEstimatedRuntime &&
                                                    options.InheritRestartBehavior &&
                                                    options.ConfigMgrAllowUserInteraction == false &&
                                                    options.AppInstallBehavior == ScriptRunnerEnums.InstallationBehavior.System &&
                                                    options.ConfigMgrAppLogonRequirement == LogonRequirement.LoggedOnOrOff &&
                                                    options.ConfigMgrAppProgramVisibility == ProgramVisibility.Normal &&
                                                    options.ConfigMgrAppRestartBehavior == RestartBehavior.BasedOnExitCode &&
                                                    options.MaxRuntime == 120 &&
                                                    options.EstimatedRuntime == 5);
                    SetChecked(ProductTreeContextMenuAction.ManageAppExperience, hasAppExperienceOverride);

                    // Custom App Properties
                    var customAppPropsItemEnabled = string.IsNullOrEmpty(options.CustomName) &&
                        (product.DisplayInfoCollection == null ||
                         (string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedDescription) &&
                          string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedIcon) &&
                          string.IsNullOrEmpty(product.DisplayInfoCollection.FirstOrDefault()?.CustomLocalizedName)));
                    var customAppChecked = !customAppPropsItemEnabled;
                    SetChecked(ProductTreeContextMenuAction.CustomAppProperties, customAppChecked);

                    SetChecked(ProductTreeContextMenuAction.MoveApplication, !string.IsNullOrEmpty(options.SccmFolder));
                    SetChecked(ProductTreeContextMenuAction.SetInstallBehavior, options.EnableInstallBehavior);


                    // Any update mode other than UpdateMode.Inherited, or any retention value,
                    // ticks the item.
                    var configAppUpdateChecked = options.SccmAppUpdateMode != UpdateMode.Inherited || options.EnableSccmAppRetention.HasValue;
                    SetChecked(ProductTreeContextMenuAction.SccmAppUpdateAndRetention, configAppUpdateChecked);

                    // Featured Application — applies to SCCM too.
                    SetVisible(ProductTreeContextMenuAction.IsFeaturedApp, true);
                    // Visibility is also set explicitly, so the item shows for an SCCM
                    // configuration whatever earlier steps did.
                    SetEnabled(ProductTreeContextMenuAction.IsFeaturedApp, configuration.Enabled);
                    SetChecked(ProductTreeContextMenuAction.IsFeaturedApp, options.IsFeatured);
                    break;

                case SupportedProductTarget.WSUS:
                    // WSUS configurations set only the content pair and the naming convention.
                    // Applicability rules stay hidden from the configuration step.
                    SetChecked(ProductTreeContextMenuAction.SwitchToFullContent, !options.MetaData);
                    SetChecked(ProductTreeContextMenuAction.SwitchToMetadataOnly, options.MetaData);
                    SetChecked(ProductTreeContextMenuAction.ManageWsusNamingConvention, !string.IsNullOrEmpty(options.CustomName));
                    break;
            }
        }

        /// <summary>
        /// Configures the menu for a vendor selection.
        /// </summary>
        private void ConfigureForVendor(Vendor vendor, SupportedProductTarget productTarget)
        {
            // The vendor name is the scope key. A vendor named "AllVendors" would resolve to the
            // all-vendors options.
            var options = ResolveForDisplay(vendor.Name);

            // Core elements not applicable to Vendors
            SetVisible(ProductTreeContextMenuAction.ProductPause, false);
            // ShowPackageInfo is hidden here and then set again below from the package source. The
            // later call decides the result.
            SetVisible(ProductTreeContextMenuAction.ShowPackageInfo, false);
            // These per-product items are hidden on vendor nodes for every target. Later
            // target-specific code can re-show some of them, such as MoveApplication for
            // ConfigMgr.
            SetVisible(ProductTreeContextMenuAction.SetApplicationRequirements, false);
            SetVisible(ProductTreeContextMenuAction.AddCommand, false);
            SetVisible(ProductTreeContextMenuAction.ManageCommand, false);
            SetVisible(ProductTreeContextMenuAction.PredefinedScripts, false);
            SetVisible(ProductTreeContextMenuAction.ModifyCommandLine, false);
            SetVisible(ProductTreeContextMenuAction.ManageReturnCodes, false);
            SetVisible(ProductTreeContextMenuAction.ManageMstFile, false);
            SetVisible(ProductTreeContextMenuAction.MoveApplication, false);
            SetVisible(ProductTreeContextMenuAction.IsFeaturedApp, false);
            SetVisible(ProductTreeContextMenuAction.CustomAppProperties, false);
            SetVisible(ProductTreeContextMenuAction.CustomIntuneAppProperties, false);
            SetVisible(ProductTreeContextMenuAction.ShowApplicabilityRules, false);
            SetVisible(ProductTreeContextMenuAction.ManageWsusNamingConvention, false);
            SetVisible(ProductTreeContextMenuAction.ManageConfigurations, false);
            SetVisible(ProductTreeContextMenuAction.NewConfiguration, false);
            SetVisible(ProductTreeContextMenuAction.DuplicateAsConfiguration, false);
            SetVisible(ProductTreeContextMenuAction.DeleteConfiguration, false);
            SetVisible(ProductTreeContextMenuAction.ShowDependencies, false);

            // Show options applicable to vendors
            var isDependencyPayload = _currentPackageSource != PackageSource.VELVEREN;
            // This call overrides the earlier hiding, so package info shows on a vendor node
            // unless isDependencyPayload is set.
            SetVisible(ProductTreeContextMenuAction.ShowPackageInfo, !isDependencyPayload);
            SetChecked(ProductTreeContextMenuAction.ShowPackageInfo, false);
            SetVisible(ProductTreeContextMenuAction.ExcludeFromAutoEnroll, !isDependencyPayload);
            // Visible, and ticked from vendor options, only when the package source is
            // PackageSource.VELVEREN.
            SetChecked(ProductTreeContextMenuAction.ExcludeFromAutoEnroll, options.ExcludedFromAutoEnroll && !isDependencyPayload);
            // Visibility comes from the reset, because no target hides this item.
            SetEnabled(ProductTreeContextMenuAction.ManageBlockingProcesses, true);
            SetChecked(ProductTreeContextMenuAction.ManageBlockingProcesses, options.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None);

            // Vendor support and package source together gate the item. isDependencyPayload
            // disables it even when the vendor supports it.
            var supportsDeleteShortcut = vendor.SupportDeleteDesktopShortcut() && !isDependencyPayload;
            SetEnabled(ProductTreeContextMenuAction.DeleteShortcut, supportsDeleteShortcut);
            SetChecked(ProductTreeContextMenuAction.DeleteShortcut, supportsDeleteShortcut && options.IsDeleteShortCutEnabled);

            var supportsDisableSelfUpdater = vendor.SupportDisableSelfUpdate() && !isDependencyPayload;
            SetEnabled(ProductTreeContextMenuAction.DisableSelfUpdater, supportsDisableSelfUpdater);
            SetChecked(ProductTreeContextMenuAction.DisableSelfUpdater, supportsDisableSelfUpdater && options.IsDisableSelfUpdaterEnabled);

            // Logging
            var supportsLogging = vendor.SupportLogging();
            // Logging is gated only by vendor support. The package source is not considered,
            // unlike the two items above.
            SetEnabled(ProductTreeContextMenuAction.ManageLogging, supportsLogging);
            SetChecked(ProductTreeContextMenuAction.ManageLogging, supportsLogging && options.LoggingOptions.EnableLogging);

            // For vendor and all-vendor nodes, publish and republish are always enabled and never
            // ticked. They act as one-shot commands, not stored flags.
            SetVisible(ProductTreeContextMenuAction.PublishNow, true);
            // Publish and republish are enabled on vendor nodes without any node check.
            SetEnabled(ProductTreeContextMenuAction.PublishNow, true);
            SetChecked(ProductTreeContextMenuAction.PublishNow, false);

            SetEnabled(ProductTreeContextMenuAction.RepublishProduct, true);
            SetChecked(ProductTreeContextMenuAction.RepublishProduct, false);
            SetEnabled(ProductTreeContextMenuAction.RecreateDetection, true);
            // Ticked only when every product of the vendor carries the stored recreate flag. The
            // helper's overload decides how empty lists, missing flags and disabled products
            // count.
            SetChecked(ProductTreeContextMenuAction.RecreateDetection,
                AreAllProductsFlaggedForRecreateDetection(vendor.Products));
            SetVisible(ProductTreeContextMenuAction.ShowLocalContentRepo, true);
            // The staged content item stays visible for dependency payloads but is disabled.
            SetEnabled(ProductTreeContextMenuAction.ShowLocalContentRepo, !isDependencyPayload);
            // Never ticked, because the item only opens the staged content view.
            SetChecked(ProductTreeContextMenuAction.ShowLocalContentRepo, false);

            // Target-specific options
            ConfigureVendorSpecificOptions(vendor, productTarget);
        }

        /// <summary>
        /// Configures visibility and values for vendor with specific operations.
        /// </summary>
        private void ConfigureVendorSpecificOptions(Vendor vendor, SupportedProductTarget productTarget)
        {
            // Resolved a second time with the same scope key. Without a resolver both calls return
            // the same stored dictionary entry.
            var options = ResolveForDisplay(vendor.Name);
            switch (productTarget)
            {
                case SupportedProductTarget.IntuneApps:
                case SupportedProductTarget.IntuneUpdates:
                    // Vendor nodes share one case for both Intune targets. Only the all-vendors
                    // step splits them.
                    SetChecked(ProductTreeContextMenuAction.ManageAssignments, options.IntuneAssignments?.Items?.Count > 0);
                    // Automatic deployment rules are hidden on vendor nodes for both Intune
                    // targets.
                    SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, false);

                    var intuneCategoriesItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneCategories);
                    if (intuneCategoriesItem != null)
                    {
                        intuneCategoriesItem.SetHeaderWithCount("Manage Categories", options.IntuneCategoryIDs.Count);
                        intuneCategoriesItem.IsChecked = options.IntuneCategoryIDs.Count > 0;
                    }

                    var espItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppEsp);
                    if (espItem != null)
                    {
                        espItem.SetHeaderWithCount("Manage Enrollment Status Page", options.IntuneAppEspIDs.Count);
                        espItem.IsChecked = options.IntuneAppEspIDs.Count > 0;
                    }

                    var intuneScopeTagsItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag);
                    if (intuneScopeTagsItem != null)
                    {
                        var intuneIds = options.IntuneAppRoleScopeTagIds.Count(t => t != "0");
                        intuneScopeTagsItem.SetHeaderWithCount("Manage Role Scope Tags", intuneIds);
                        intuneScopeTagsItem.IsChecked = intuneIds > 0;
                    }

                    SetChecked(ProductTreeContextMenuAction.ManageIntuneNamingConvention, !string.IsNullOrEmpty(options.IntuneNamingConvention));
                    // Any non-null publishing override ticks the item. Its visibility follows the
                    // target step, because the vendor step does not hide it.
                    SetChecked(ProductTreeContextMenuAction.OverrideWin32Options, options.PublishingOptionsOverride != null);
                    break;

                case SupportedProductTarget.SCCM:
                    var sccmCategoriesItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmCategories);
                    if (sccmCategoriesItem != null)
                    {
                        var totalSccmCategories = options.SccmAdminCategories.Count + options.SccmUserCategories.Count;
                        sccmCategoriesItem.SetHeaderWithDualCount("Manage Categories", options.SccmAdminCategories.Count, options.SccmUserCategories.Count);
                        sccmCategoriesItem.IsChecked = totalSccmCategories > 0;
                    }

                    var sccmScopeTagsItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmRoleScopeTags);
                    if (sccmScopeTagsItem != null)
                    {
                        var hasCustomScopeTags = options.SccmRoleScopeTagIDs.Any(id => id != "SMS00UNA") || options.SccmEnforceRoleScopeTags;
                        sccmScopeTagsItem.IsChecked = hasCustomScopeTags;
                    }

                    var sccmDistributionItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmContentDistribution);
                    if (sccmDistributionItem != null)
                    {
                        sccmDistributionItem.IsChecked = options.DistributionOverride != null;
                    }

                    var hasAppExperienceOverride = !(options.InheritInstallationBehavior &&
                                                    options.InheritLogonRequirement &&
                                                    options.InheritProgramVisibility &&
                                                    options.InheritUserInteraction &&
                                                    options.InheritMaxRuntime &&
                                                    options.InheritEstimatedRuntime &&
                                                    options.InheritRestartBehavior &&
                                                    options.ConfigMgrAllowUserInteraction == false &&
                                                    options.AppInstallBehavior == ScriptRunnerEnums.InstallationBehavior.System &&
                                                    options.ConfigMgrAppLogonRequirement == LogonRequirement.LoggedOnOrOff &&
                                                    options.ConfigMgrAppProgramVisibility == ProgramVisibility.Normal &&
                                                    options.ConfigMgrAppRestartBehavior == RestartBehavior.BasedOnExitCode &&
                                                    options.MaxRuntime == 120 &&
                                                    options.EstimatedRuntime == 5);
                    SetChecked(ProductTreeContextMenuAction.ManageAppExperience, hasAppExperienceOverride);

                    // Re-shown after ConfigureForVendor hid it, so this call must stay after that
                    // step.
                    SetVisible(ProductTreeContextMenuAction.MoveApplication, true);
                    SetChecked(ProductTreeContextMenuAction.MoveApplication, !string.IsNullOrEmpty(options.SccmFolder));
                    // Visibility of install behavior comes from the ConfigMgr target step.
                    SetChecked(ProductTreeContextMenuAction.SetInstallBehavior, options.EnableInstallBehavior);

                    var appUpdateChecked = options.SccmAppUpdateMode != UpdateMode.Inherited || options.EnableSccmAppRetention.HasValue;
                    // The same update and retention rule as for products and configurations.
                    SetChecked(ProductTreeContextMenuAction.SccmAppUpdateAndRetention, appUpdateChecked);
                    break;

                case SupportedProductTarget.WSUS:
                    // Only the content pair is ticked for WSUS vendors. The naming-convention item
                    // was hidden by ConfigureForVendor.
                    SetChecked(ProductTreeContextMenuAction.SwitchToFullContent, !options.MetaData);
                    SetChecked(ProductTreeContextMenuAction.SwitchToMetadataOnly, options.MetaData);
                    break;
            }
        }

        /// <summary>
        /// Configures the menu for All Vendors selection.
        /// </summary>
        private void ConfigureForAllVendors(AllVendors allVendors, SupportedProductTarget productTarget)
        {
            // The literal key routes to ResolveForAllVendors when a resolver exists, or to the
            // "AllVendors" entry in the settings dictionary when none does.
            var options = ResolveForDisplay("AllVendors");

            // Core elements not applicable to All Vendors
            SetVisible(ProductTreeContextMenuAction.ProductPause, false);
            SetVisible(ProductTreeContextMenuAction.ShowPackageInfo, false);
            SetVisible(ProductTreeContextMenuAction.SetApplicationRequirements, false);
            SetVisible(ProductTreeContextMenuAction.AddCommand, false);
            SetVisible(ProductTreeContextMenuAction.ManageCommand, false);
            SetVisible(ProductTreeContextMenuAction.PredefinedScripts, false);
            SetVisible(ProductTreeContextMenuAction.ModifyCommandLine, false);
            SetVisible(ProductTreeContextMenuAction.ManageReturnCodes, false);
            SetVisible(ProductTreeContextMenuAction.ManageMstFile, false);
            SetVisible(ProductTreeContextMenuAction.MoveApplication, false);
            SetVisible(ProductTreeContextMenuAction.IsFeaturedApp, false);
            SetVisible(ProductTreeContextMenuAction.CustomAppProperties, false);
            SetVisible(ProductTreeContextMenuAction.CustomIntuneAppProperties, false);
            SetVisible(ProductTreeContextMenuAction.ShowApplicabilityRules, false);
            SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, false);
            // Hidden at all-vendors level for every target, unlike vendor nodes, which leave it to
            // the target step.
            SetVisible(ProductTreeContextMenuAction.OverrideWin32Options, false);
            SetVisible(ProductTreeContextMenuAction.ManageWsusNamingConvention, false);
            SetVisible(ProductTreeContextMenuAction.ManageConfigurations, false);
            SetVisible(ProductTreeContextMenuAction.NewConfiguration, false);
            SetVisible(ProductTreeContextMenuAction.DuplicateAsConfiguration, false);
            SetVisible(ProductTreeContextMenuAction.DeleteConfiguration, false);
            SetVisible(ProductTreeContextMenuAction.ShowDependencies, false);

            // Show options applicable to All Vendors
            var isDependencyPayload = _currentPackageSource != PackageSource.VELVEREN;
            // This overrides the earlier hiding. Package info shows unless isDependencyPayload is
            // set.
            SetVisible(ProductTreeContextMenuAction.ShowPackageInfo, !isDependencyPayload);
            SetChecked(ProductTreeContextMenuAction.ShowPackageInfo, false);
            // Exclude from auto-enrolment is never offered on the all-vendors node.
            SetVisible(ProductTreeContextMenuAction.ExcludeFromAutoEnroll, false);
            SetChecked(ProductTreeContextMenuAction.ExcludeFromAutoEnroll, false);
            SetEnabled(ProductTreeContextMenuAction.ManageBlockingProcesses, true);
            SetChecked(ProductTreeContextMenuAction.ManageBlockingProcesses, options.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None);

            // The AllVendors model exposes support as properties, where Vendor uses methods. Both
            // are combined with the package source the same way.
            var supportsDeleteShortcut = allVendors.SupportDeleteDesktopShortcut && !isDependencyPayload;
            SetEnabled(ProductTreeContextMenuAction.DeleteShortcut, supportsDeleteShortcut);
            SetChecked(ProductTreeContextMenuAction.DeleteShortcut, supportsDeleteShortcut && options.IsDeleteShortCutEnabled);

            var supportsDisableSelfUpdater = allVendors.SupportDisableSelfUpdate && !isDependencyPayload;
            SetEnabled(ProductTreeContextMenuAction.DisableSelfUpdater, supportsDisableSelfUpdater);
            SetChecked(ProductTreeContextMenuAction.DisableSelfUpdater, supportsDisableSelfUpdater && options.IsDisableSelfUpdaterEnabled);

            // Logging
            var supportsLogging = allVendors.SupportsLogging;
            // Like the vendor step, logging ignores the package source.
            SetEnabled(ProductTreeContextMenuAction.ManageLogging, supportsLogging);
            SetChecked(ProductTreeContextMenuAction.ManageLogging, supportsLogging && options.LoggingOptions.EnableLogging);

            SetVisible(ProductTreeContextMenuAction.PublishNow, true);
            SetEnabled(ProductTreeContextMenuAction.PublishNow, true);
            SetChecked(ProductTreeContextMenuAction.PublishNow, false);

            SetEnabled(ProductTreeContextMenuAction.RepublishProduct, true);
            SetChecked(ProductTreeContextMenuAction.RepublishProduct, false);
            SetEnabled(ProductTreeContextMenuAction.RecreateDetection, true);
            // SelectMany yields an IEnumerable<Product>, so the IEnumerable overload runs. The
            // tick is true only when every product across all vendors is flagged, and false when
            // there are no products at all.
            SetChecked(ProductTreeContextMenuAction.RecreateDetection,
                AreAllProductsFlaggedForRecreateDetection(allVendors.Vendors.SelectMany(v => v.Products)));
            SetVisible(ProductTreeContextMenuAction.ShowLocalContentRepo, true);
            SetEnabled(ProductTreeContextMenuAction.ShowLocalContentRepo, !isDependencyPayload);
            SetChecked(ProductTreeContextMenuAction.ShowLocalContentRepo, false);

            // Target-specific options
            ConfigureAllVendorsSpecificOptions(allVendors, productTarget);
        }

        /// <summary>
        /// Configures visibility and values for All Vendors with specific operations.
        /// </summary>
        private void ConfigureAllVendorsSpecificOptions(AllVendors allVendors, SupportedProductTarget productTarget)
        {
            // The same scope key as ConfigureForAllVendors, so both methods read the same options.
            var options = ResolveForDisplay("AllVendors");

            switch (productTarget)
            {
                // Intune apps and Intune updates are split here because only updates may show
                // automatic deployment rules.
                case SupportedProductTarget.IntuneApps:
                    SetChecked(ProductTreeContextMenuAction.ManageAssignments, options.IntuneAssignments?.Items?.Count > 0);
                    // Hidden for Intune apps. That repeats the target step, which hides it for
                    // apps.
                    SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, false);

                    var intuneCategoriesItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneCategories);
                    if (intuneCategoriesItem != null)
                    {
                        intuneCategoriesItem.SetHeaderWithCount("Manage Categories", options.IntuneCategoryIDs.Count);
                        intuneCategoriesItem.IsChecked = options.IntuneCategoryIDs.Count > 0;
                    }

                    var espItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppEsp);
                    if (espItem != null)
                    {
                        espItem.SetHeaderWithCount("Manage Enrollment Status Page", options.IntuneAppEspIDs.Count);
                        espItem.IsChecked = options.IntuneAppEspIDs.Count > 0;
                    }

                    var intuneScopeTagsItem = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag);
                    if (intuneScopeTagsItem != null)
                    {
                        var intuneIds = options.IntuneAppRoleScopeTagIds.Count(t => t != "0");
                        intuneScopeTagsItem.SetHeaderWithCount("Manage Role Scope Tags", intuneIds);
                        intuneScopeTagsItem.IsChecked = intuneIds > 0;
                    }

                    SetChecked(ProductTreeContextMenuAction.ManageIntuneNamingConvention, !string.IsNullOrEmpty(options.IntuneNamingConvention));
                    break;

                case SupportedProductTarget.IntuneUpdates:
                    SetChecked(ProductTreeContextMenuAction.ManageAssignments, options.IntuneAssignments?.Items?.Count > 0);
                    // On the all-vendors node for Intune updates, the item shows and is ticked
                    // only when the current tenant has at least one automatic deployment rule.
                    // With no tenant, it stays hidden.
                    SetVisible(ProductTreeContextMenuAction.ManageDynamicAssignments, _currentTenant?.AutomaticDeploymentRules?.Any() == true);
                    // The tick uses the same condition as the visibility, so whenever the item
                    // shows it is ticked.
                    SetChecked(ProductTreeContextMenuAction.ManageDynamicAssignments, _currentTenant?.AutomaticDeploymentRules?.Any() == true);

                    var intuneCategoriesItemForUpdates = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneCategories);
                    if (intuneCategoriesItemForUpdates != null)
                    {
                        intuneCategoriesItemForUpdates.SetHeaderWithCount("Manage Categories", options.IntuneCategoryIDs.Count);
                        intuneCategoriesItemForUpdates.IsChecked = options.IntuneCategoryIDs.Count > 0;
                    }

                    var espItemForUpdates = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppEsp);
                    if (espItemForUpdates != null)
                    {
                        espItemForUpdates.SetHeaderWithCount("Manage Enrollment Status Page", options.IntuneAppEspIDs.Count);
                        espItemForUpdates.IsChecked = options.IntuneAppEspIDs.Count > 0;
                    }

                    var intuneScopeTagsItemForUpdates = GetMenuItem(ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag);
                    if (intuneScopeTagsItemForUpdates != null)
                    {
                        var intuneIds = options.IntuneAppRoleScopeTagIds.Count(t => t != "0");
                        intuneScopeTagsItemForUpdates.SetHeaderWithCount("Manage Role Scope Tags", intuneIds);
                        intuneScopeTagsItemForUpdates.IsChecked = intuneIds > 0;
                    }

                    SetChecked(ProductTreeContextMenuAction.ManageIntuneNamingConvention, !string.IsNullOrEmpty(options.IntuneNamingConvention));
                    break;

                // MoveApplication and CustomAppProperties stay hidden here, because
                // ConfigureForAllVendors hid them and this case does not re-show them.
                case SupportedProductTarget.SCCM:
                    var sccmCategoriesItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmCategories);
                    if (sccmCategoriesItem != null)
                    {
                        var totalSccmCategories = options.SccmAdminCategories.Count + options.SccmUserCategories.Count;
                        sccmCategoriesItem.SetHeaderWithDualCount("Manage Categories", options.SccmAdminCategories.Count, options.SccmUserCategories.Count);
                        sccmCategoriesItem.IsChecked = totalSccmCategories > 0;
                    }

                    var sccmScopeTagsItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmRoleScopeTags);
                    if (sccmScopeTagsItem != null)
                    {
                        var hasCustomScopeTags = options.SccmRoleScopeTagIDs.Any(id => id != "SMS00UNA") || options.SccmEnforceRoleScopeTags;
                        sccmScopeTagsItem.IsChecked = hasCustomScopeTags;
                    }

                    var sccmDistributionItem = GetMenuItem(ProductTreeContextMenuAction.ManageSccmContentDistribution);
                    if (sccmDistributionItem != null)
                    {
                        sccmDistributionItem.IsChecked = options.DistributionOverride != null;
                    }

                    var hasAppExperienceOverride = !(options.InheritInstallationBehavior &&
                                                    options.InheritLogonRequirement &&
                                                    options.InheritProgramVisibility &&
                                                    options.InheritUserInteraction &&
                                                    options.InheritMaxRuntime &&
                                                    options.InheritEstimatedRuntime &&
                                                    options.InheritRestartBehavior &&
                                                    options.ConfigMgrAllowUserInteraction == false &&
                                                    options.AppInstallBehavior == ScriptRunnerEnums.InstallationBehavior.System &&
                                                    options.ConfigMgrAppLogonRequirement == LogonRequirement.LoggedOnOrOff &&
                                                    options.ConfigMgrAppProgramVisibility == ProgramVisibility.Normal &&
                                                    options.ConfigMgrAppRestartBehavior == RestartBehavior.BasedOnExitCode &&
                                                    options.MaxRuntime == 120 &&
                                                    options.EstimatedRuntime == 5);
                    SetChecked(ProductTreeContextMenuAction.ManageAppExperience, hasAppExperienceOverride);

                    // The tick mirrors EnableInstallBehavior from the all-vendors options.
                    SetChecked(ProductTreeContextMenuAction.SetInstallBehavior, options.EnableInstallBehavior);

                    var appUpdateChecked = options.SccmAppUpdateMode != UpdateMode.Inherited || options.EnableSccmAppRetention.HasValue;
                    SetChecked(ProductTreeContextMenuAction.SccmAppUpdateAndRetention, appUpdateChecked);
                    break;

                // Only the content pair is ticked for WSUS at all-vendors level.
                case SupportedProductTarget.WSUS:
                    SetChecked(ProductTreeContextMenuAction.SwitchToFullContent, !options.MetaData);
                    SetChecked(ProductTreeContextMenuAction.SwitchToMetadataOnly, options.MetaData);
                    break;
            }
        }

        /// <summary>
        /// Resolves the right-click options that should back the UI for a specific product.
        /// Hierarchical resolvers (the overlay capture path) hand off to the resolver so the
        /// returned object is a clone that matches what the orchestrator will see. Legacy fallback
        /// clones the product's own options so the picker never commits changes to the backing
        /// collection until the user clicks OK.
        /// </summary>
        private TordeNia.RightClickOptions ResolveProductOptionsForDisplay(Product product)
        {
            // When a resolver is present, its result is used as is. Neither the vendor
            // blocking-process fallback nor the MCP default below is applied on this path.
            if (_currentResolver != null && product.ProductId.HasValue)
            {
                // A null vendor name becomes an empty string for the resolver call. The resolver
                // also receives the product's MCP default flag and vendor id.
                return _currentResolver.ResolveForProduct(_currentProductType, _currentTenant?.Id,
                    product.ProductId.Value, product.VendorName ?? string.Empty, product.McpDefaultEnabled, product.VendorId);
            }

            // A product without options gets a new empty object. Unless it reports custom options,
            // that object leads to the vendor branch below.
            var productOptions = product.RightClickOptions ?? new TordeNia.RightClickOptions();
            var isResolvedSnapshot = false;
            TordeNia.RightClickOptions uiOptions;

            // A product with no custom options and no resolved snapshot shows the vendor options
            // instead of its own. A snapshot is always cloned, even when it has no custom options.
            if (productOptions.IsResolvedSnapshot || productOptions.HasCustomOptions())
            {
                // A clone, so that the blocking-policy fallback and MCP default below never change
                // the product's stored options.
                uiOptions = productOptions.Clone();
                isResolvedSnapshot = productOptions.IsResolvedSnapshot;

                // For product-level custom options with no blocking-process policy, the vendor
                // policy shows through. A resolved snapshot is shown exactly as captured and never
                // gets this fallback.
                if (!isResolvedSnapshot &&
                    uiOptions.BlockingProcessManagementPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
                {
                    // Looks up the vendor options under the product's vendor name. A null name
                    // uses the empty string as the key.
                    var vendorOptions = ResolveForDisplay(product.VendorName ?? string.Empty);
                    if (vendorOptions.BlockingProcessManagementPolicy.Policy != ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
                    {
                        // Cloned so that later edits to the displayed options cannot write into
                        // the vendor entry.
                        uiOptions.BlockingProcessManagementPolicy = vendorOptions.BlockingProcessManagementPolicy.Clone();
                    }
                }
            }
            else
            {
                // Without a resolver, ResolveForDisplay can return a stored dictionary entry, so
                // cloning here keeps the MCP change below away from it.
                uiOptions = ResolveForDisplay(product.VendorName ?? string.Empty).Clone();
            }

            // Apply MCP default only when the product has no explicit selection at either level.
            if (product.McpDefaultEnabled && !isResolvedSnapshot &&
                uiOptions.BlockingProcessManagementPolicy.Policy == ScriptRunnerEnums.BlockingProcessMgmtPolicy.None)
            {
                // This mutates uiOptions in place. On every path here that object is a clone, so
                // the options stored in the core settings dictionary are not changed.
                uiOptions.BlockingProcessManagementPolicy.Policy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Skip;
            }

            // Worked case: a product with no custom options whose vendor policy is None and whose
            // McpDefaultEnabled is true ends with a vendor clone whose policy is Skip.
            return uiOptions;
        }

        /// <summary>
        /// Resolves vendor/all-vendors options without historical fallback to core application settings.
        /// </summary>
        private TordeNia.RightClickOptions ResolveForDisplay(string scopeKey)
        {
            // With a resolver, the product type and tenant go to the resolver, and core settings
            // are not read at all.
            if (_currentResolver != null)
            {
                var resolverTenantId = _currentTenant?.Id;
                // The literal "AllVendors" is the scope key for the all-vendors node. It must
                // match the key passed by ConfigureForAllVendors and its specific-options method.
                if (scopeKey == "AllVendors")
                    return _currentResolver.ResolveForAllVendors(_currentProductType, resolverTenantId);
                // Any other scope key, including an empty string, is treated as a vendor name.
                return _currentResolver.ResolveForVendor(_currentProductType, resolverTenantId, scopeKey);
            }

            // Core settings are fetched afresh on each call, so changes saved between builds are
            // seen.
            var settings = _coreSettingsService.GetCoreSettings();
            var tenantId = _currentTenant?.Id;

            Dictionary<string, TordeNia.RightClickOptions> optionsDict;

            // WSUS and ConfigMgr dictionaries are global. Intune dictionaries belong to the tenant
            // matched in core settings.
            switch (_currentProductType)
            {
                case ProductType.WsusUpdate:
                case ProductType.WsusCustomUpdate:
                    // WSUS updates and WSUS custom updates share one dictionary.
                    optionsDict = settings.DefaultRightClickOptionsForWsus;
                    break;
                case ProductType.ConfigMgrApp:
                    optionsDict = settings.DefaultRightClickOptionsForSccm;
                    break;
                case ProductType.ConfigMgrCustomApp:
                    optionsDict = settings.DefaultRightClickOptionsForCustomSccm;
                    break;
                case ProductType.IntuneApp:
                    // With no current tenant, or an id not found in IntuneTenants, the dictionary
                    // is null and defaults are returned.
                    optionsDict = FindTenantById(settings, tenantId)?.DefaultRightClickOptionsForIntuneApps;
                    break;
                case ProductType.IntuneCustomApp:
                    optionsDict = FindTenantById(settings, tenantId)?.DefaultRightClickOptionsForCustomIntuneApps;
                    break;
                case ProductType.IntuneUpdate:
                    optionsDict = FindTenantById(settings, tenantId)?.DefaultRightClickOptionsForIntuneUpdates;
                    break;
                case ProductType.IntuneCustomUpdate:
                    optionsDict = FindTenantById(settings, tenantId)?.DefaultRightClickOptionsForCustomIntuneUpdates;
                    break;
                default:
                    // Product types not listed leave the dictionary null, so every lookup returns
                    // new defaults.
                    optionsDict = null;
                    break;
            }

            // The dictionary hit is returned as the stored instance, not a clone. Callers that
            // change it change core settings.
            if (optionsDict != null && optionsDict.TryGetValue(scopeKey, out var options))
            {
                // The hit is keyed by vendor name or "AllVendors". A miss falls through to new
                // defaults.
                return options;
            }

            // Product types not listed above, and any missing scope key, get empty defaults.
            return new TordeNia.RightClickOptions();
        }

        /// <summary>
        /// Looks up the tenant by id in core settings rather than using the Tenant passed to the
        /// build, so the Intune dictionaries come from settings.
        /// </summary>
        private static Tenant FindTenantById(CoreSettings settings, Guid? tenantId)
        {
            // Without a tenant id there is nothing to match, so the lookup returns null rather
            // than the first tenant.
            if (!tenantId.HasValue)
            {
                return null;
            }

            // A null IntuneTenants list, or no matching id, returns null. The Intune cases then
            // fall back to defaults.
            return settings.IntuneTenants?.FirstOrDefault(t => t.Id == tenantId.Value);
        }

        /// <summary>
        /// Returns true only when the sequence is non-empty and every product has stored flags with
        /// RecreateDetection set. A product with no stored flags counts as not flagged. An empty
        /// sequence returns false, so a vendor with no products never shows a tick.
        /// </summary>
        private bool AreAllProductsFlaggedForRecreateDetection(IEnumerable<Product> products)
        {
            // Reuses the sequence when it is already a list, so it is enumerated only once. This
            // matters for the SelectMany over all vendors, which would otherwise be built twice:
            // once for Count and once for the loop.
            var productList = products as IList<Product> ?? products.ToList();

            // The empty check comes first, so an empty product set never reports all flagged.
            if (productList.Count == 0)
                return false;

            foreach (var product in productList)
            {
                // Passes the nullable product id as is, while the List overload reads
                // ProductId.Value.
                var flags = _coreSettingsService.GetProductFlags(_currentProductType, _currentPackageSource, product.ProductId, _currentTenant?.Id);
                // Stops at the first product without the flag, so later products are not looked
                // up.
                if (flags == null || !flags.RecreateDetection)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Cleans up consecutive and trailing separators.
        /// </summary>
        private void CleanupSeparators()
        {
            // Get visible items
            var visibleItems = _menuItems.Where(m => m.IsVisible).ToList();

            // Remove leading separators
            foreach (var item in visibleItems)
            {
                // Uses the snapshot taken above. Worked case: visible entries Sep, A, Sep, Sep, B,
                // Sep. This loop hides the first Sep.
                if (item.IsSeparator)
                    item.IsVisible = false;
                else
                    break;
            }

            // Remove trailing separators
            for (int i = visibleItems.Count - 1; i >= 0; i--)
            {
                // Continuing the case, this loop hides the final Sep. Both loops walk the same
                // snapshot, so an all-separator menu is hidden from both ends.
                if (visibleItems[i].IsSeparator)
                    visibleItems[i].IsVisible = false;
                else
                    break;
            }

            // Remove consecutive separators
            visibleItems = _menuItems.Where(m => m.IsVisible).ToList();
            // The snapshot is rebuilt so that hidden ends are skipped. Continuing the case: A,
            // Sep, Sep, B becomes A, Sep, B, because the second Sep follows a visible separator.
            bool lastWasSeparator = false;
            foreach (var item in visibleItems)
            {
                if (item.IsSeparator)
                {
                    if (lastWasSeparator)
                        item.IsVisible = false;
                    else
                        lastWasSeparator = true;
                }
                else
                {
                    lastWasSeparator = false;
                }
            }
        }

        /// <summary>
        /// Refreshes icons from application resources.
        /// </summary>
        private void RefreshIcons()
        {
            // Creates a new icon control for each item on every build. A control is never shared
            // between two items or reused from the previous menu.
            foreach (var item in _menuItems.Where(m => !m.IsSeparator))
            {
                item.Icon = CreateIconImage(item.Action);
            }
        }

        /// <summary>
        /// Creates an icon control from XAML resources for the given action.
        /// </summary>
        private static object CreateIconImage(ProductTreeContextMenuAction action)
        {
            // Actions without a key in ActionToIconKey get a null icon, without any resource
            // lookup.
            if (!ActionToIconKey.TryGetValue(action, out var resourceKey))
                return null;

            // Resource lookup and control creation run inside the try, so any exception they raise
            // gives a null icon instead of failing the build.
            try
            {
                // Resources are looked up through Application.Current. With no running
                // application, or a missing key or style, the item has no icon instead of failing.
                var drawingImage = Application.Current?.TryFindResource(resourceKey) as DrawingImage;
                // A resource that exists but is not a DrawingImage is treated like a missing one.
                if (drawingImage == null)
                    return null;

                // Without the shared style no icon is shown, even when the drawing itself was
                // found.
                var iconStyle = Application.Current?.TryFindResource("ContextMenuIcon") as Style;
                if (iconStyle == null)
                    return null;

                // The 16 by 16 size is fixed here. The "ContextMenuIcon" style must not depend on
                // a different size.
                return new ContentControl
                {
                    Width = 16,
                    Height = 16,
                    Content = drawingImage,
                    Style = iconStyle
                };
            }
            catch (Exception)
            {
                // Fallback in case of resource loading issues
                return null;
            }
        }

        /// <summary>
        /// Determines if a menu action should be checkable (toggle with checkbox).
        /// </summary>
        private static bool IsActionCheckable(ProductTreeContextMenuAction action)
        {
            // Checkability is decided once, per action, when the item is created. Ticks set later
            // on non-checkable items are stored but the item is not a toggle.
            switch (action)
            {
                // Actions that open dialogs - not checkable
                case ProductTreeContextMenuAction.LearnMoreAboutRightClick:
                case ProductTreeContextMenuAction.ShowPackageInfo:
                case ProductTreeContextMenuAction.ShowApplicabilityRules:
                case ProductTreeContextMenuAction.ShowDependencies:
                case ProductTreeContextMenuAction.ShowLocalContentRepo:
                case ProductTreeContextMenuAction.NewConfiguration:
                case ProductTreeContextMenuAction.DuplicateAsConfiguration:
                case ProductTreeContextMenuAction.DeleteConfiguration:
                case ProductTreeContextMenuAction.ManageConfigurations:
                    return false;

                // Option toggles - checkable
                case ProductTreeContextMenuAction.ProductPause:
                case ProductTreeContextMenuAction.SwitchToFullContent:
                case ProductTreeContextMenuAction.SwitchToMetadataOnly:
                case ProductTreeContextMenuAction.ManageBlockingProcesses:
                case ProductTreeContextMenuAction.SetApplicationRequirements:
                case ProductTreeContextMenuAction.AddCommand:
                case ProductTreeContextMenuAction.ManageCommand:
                case ProductTreeContextMenuAction.PredefinedScripts:
                case ProductTreeContextMenuAction.DeleteShortcut:
                case ProductTreeContextMenuAction.DisableSelfUpdater:
                case ProductTreeContextMenuAction.ManageLogging:
                case ProductTreeContextMenuAction.ModifyCommandLine:
                case ProductTreeContextMenuAction.ManageReturnCodes:
                case ProductTreeContextMenuAction.ManageMstFile:
                case ProductTreeContextMenuAction.ManageAssignments:
                case ProductTreeContextMenuAction.ManageDynamicAssignments:
                case ProductTreeContextMenuAction.ManageIntuneCategories:
                case ProductTreeContextMenuAction.ManageIntuneAppEsp:
                case ProductTreeContextMenuAction.ManageIntuneAppRoleScopeTag:
                case ProductTreeContextMenuAction.ManageIntuneNamingConvention:
                case ProductTreeContextMenuAction.ManageWsusNamingConvention:
                case ProductTreeContextMenuAction.OverrideWin32Options:
                case ProductTreeContextMenuAction.ManageSccmCategories:
                case ProductTreeContextMenuAction.ManageSccmRoleScopeTags:
                case ProductTreeContextMenuAction.ManageSccmContentDistribution:
                case ProductTreeContextMenuAction.ManageAppExperience:
                case ProductTreeContextMenuAction.SetInstallBehavior:
                case ProductTreeContextMenuAction.MoveApplication:
                case ProductTreeContextMenuAction.CustomAppProperties:
                case ProductTreeContextMenuAction.CustomIntuneAppProperties:
                case ProductTreeContextMenuAction.IsFeaturedApp:
                case ProductTreeContextMenuAction.ExcludeFromAutoEnroll:
                case ProductTreeContextMenuAction.RepublishProduct:
                case ProductTreeContextMenuAction.PublishNow:
                case ProductTreeContextMenuAction.RecreateDetection:
                case ProductTreeContextMenuAction.SccmAppUpdateAndRetention:
                    return true;

                // Any action added without being listed here becomes non-checkable by default.
                default:
                    return false;
            }
        }

        #endregion

        #region Private Methods - Duplicate Checks

        /// <summary>
        /// This overload takes a List and skips disabled products, so only enabled products must
        /// carry the flag. A null or empty list, or a list with no enabled product, returns false.
        /// </summary>
        private bool AreAllProductsFlaggedForRecreateDetection(List<Product> products)
        {
            // A null list is handled here, unlike the IEnumerable overload, which would throw when
            // given null.
            if (products == null || products.Count == 0)
                return false;

            // Disabled products are excluded before the check. Worked case: two products, one
            // disabled without the flag and one enabled with it, returns true.
            var enabledProducts = products.Where(p => p.Enabled).ToList();
            if (enabledProducts.Count == 0)
                return false;

            // All stops at the first product whose stored flags are missing or unset.
            return enabledProducts.All(p =>
            {
                // ProductId.Value throws when an enabled product has no id. Callers must pass only
                // products that have ProductId set.
                var flags = _coreSettingsService.GetProductFlags(_currentProductType, _currentPackageSource, p.ProductId.Value, _currentTenant?.Id);
                // Missing flags count as not flagged, through the ?? false.
                return flags?.RecreateDetection ?? false;
            });
        }

        #endregion
    }
}
