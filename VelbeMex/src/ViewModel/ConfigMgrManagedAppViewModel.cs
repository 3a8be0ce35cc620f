/*
 * Backs a WPF dialog that lets the user enter database connection settings, query the database for
 * matches to a given set of managed apps, filter and tick the results, export them to CSV, and
 * toggle auto-enable options. The settings are edited on a copy wrapped in DbScanSettingWrapper,
 * so the caller's object stays as it was. One handler, Wrapper_PropertyChanged, listens to the
 * settings, filter and option wrappers and refreshes the matching commands' CanExecute state. The
 * collection view's filter and the LINQ queries behind select-all and the checkbox state all use
 * ManagedAppFilter, so bulk actions touch only the rows the grid shows.
 */
using VelbeMex.Model;
using VelbeMex.View.Services;
using VelbeMex.Wrapper;
using AlroRex.Settings;
using RallaTix_CsvFactory;
using PelbeFen;
using Prism.Commands;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using AlroRex.ConfigMgr;
using TordeNia;
using Microsoft.Win32;
using VelbeMex.View;
using static PelbeFen.Enums;

namespace VelbeMex.ViewModel
{
	public class ConfigMgrManagedAppViewModel : ViewModelBase
	{
		#region Fields
		/// <summary>
		/// The apps passed in by the caller, handed unchanged to each database search.
		/// </summary>
		private readonly IEnumerable<ManagedApp> currentManagedApps;
		/// <summary>
		/// Default view over ManagedApps that the grid filters; Refresh re-runs ManagedAppFilter on
		/// every row.
		/// </summary>
		private readonly ICollectionView managedAppView;
		/// <summary>
		/// Three-state header checkbox value: false when no visible row is enabled, true when all
		/// are, null when mixed.
		/// </summary>
		private bool? _allAppsSelected = false;
		/// <summary>
		/// Stays null until OK sets it to true or Cancel sets it to false.
		/// </summary>
		private bool? _dialogResult;
		private int _numberOfMatchedApps;
		/// <summary>
		/// Replaced on every query and disposed once that query's search finishes.
		/// </summary>
		private ConfigMgrDbHelper configMgrDbHelper;
		protected readonly IMessageDialogService MessageDialogService;
		#endregion

		#region Constructors
		public ConfigMgrManagedAppViewModel(IEnumerable<ManagedApp> configMgrManagedApps, CoreSettings settings)
		{
			// Gets its own dialog service instance, used for errors, questions and failures.
			this.MessageDialogService = new MessageDialogService();

			// Create a temporary holding object so options can be restored should the cancel be clicked
			var tempSettings = this.CreateTempSettings(settings);

			// Setup the wrappers
			this.Settings = new DbScanSettingWrapper(tempSettings);
			// Settings changes can switch the Query, Select Collection, OK and Clear Collection
			// commands on or off.
			this.Settings.PropertyChanged += Wrapper_PropertyChanged;

			this.Filter = new ConfigMgrManagedAppFilterWrapper(new ManagedAppFilter());
			// Filter changes refresh the Apply and Clear filter commands.
			this.Filter.PropertyChanged += Wrapper_PropertyChanged;

			// Set the variable on
			this.currentManagedApps = configMgrManagedApps;
			// Starts empty; rows arrive only when a query runs.
			this.ManagedApps = new ObservableCollection<ConfigMgrManagedAppWrapper>();
			this.managedAppView = CollectionViewSource.GetDefaultView(this.ManagedApps);
			// The view filters the same collection instance, so rows added later by a query are
			// filtered too.
			this.managedAppView.Filter = this.ManagedAppFilter;

			// Select the options here
			this.PopulateConfigAutoEnableOptions();
			// Both option lists must be filled before the next two calls, because those calls read
			// the lists and look up options by name.
			this.PopulateWsusAutoEnableOptions();
			// With no type argument, each of these calls covers both the Update and Application
			// groups.
			this.UpdateSelectionCounts();
			// Makes the kill-process and skip-install options mutually exclusive in the initial
			// state too.
			this.ResolveConflictingAutoEnableOptions();

			// Build the commands
			this.SelectCollectionCommand = new DelegateCommand(this.OnSelectCollectionExecute, this.DatabaseInfoPopulated);
			// Clear Collection is enabled only while a device collection is set.
			this.ClearCollectionCommand = new DelegateCommand(this.OnClearCollectionExecute, this.ClearCollectionCanExecute);
			this.QueryCommand = new DelegateCommand(this.OnQueryExecute, this.DatabaseInfoPopulated);
			// Select-all and CSV export stay disabled until a query has added rows. OnQueryExecute
			// re-raises their CanExecute.
			this.ChangeSelectAll = new DelegateCommand(this.ChangeSelectAllExecute, this.HasManagedApps);
			this.AppSelectionChange = new DelegateCommand(this.AppSelectionChangeExecute);
			this.ExportToCsvCommand = new DelegateCommand(this.OnExportToCsvExecute, this.HasManagedApps);
			// The string argument from the view chooses which threshold changes: "Application" or
			// "Update".
			this.CountUpCommand = new DelegateCommand<string>(this.CountUpExecute);
			this.CountDownCommand = new DelegateCommand<string>(this.CountDownExecute);
			this.ApplyFilterCommand = new DelegateCommand(this.ApplyFilterExecute, this.FilterActionCanExecute);
			this.ClearFilterCommand = new DelegateCommand(this.ClearFilterExecute);
			this.AutoEnableOptionChangedCommand = new DelegateCommand<string>(this.AutoEnableOptionChangedExecute);
			this.NavigateHyperlinkCommand = new DelegateCommand<Uri>(this.NavigateHyperlinkExecute);
			this.OnCopyHyperLinkCommand = new DelegateCommand<Uri>(this.OnCopyHyperlinkExecute);
			// OK needs settings without validation errors and complete connection details.
			this.OkCommand = new DelegateCommand(this.OnOkExecute, this.OnOkCanExecute);
			this.CancelCommand = new DelegateCommand(this.OnCancelExecute);
			this.ToggleSelectedOnSpace = new DelegateCommand(this.OnToggleSelectedExecute);

			// Ensure the ok button is enabled if everything is already ok
			this.Settings.ScanSccmServerName = this.Settings.ScanSccmServerName;
			// The database name is reassigned from the caller's settings object, not from the
			// wrapper.
			this.Settings.ScanSccmDatabaseName = settings.ScanSccmDatabaseName;
		}
		#endregion

		#region Properties
		/// <summary>
		/// Bound to the header checkbox. SetSelectAllCheckbox recomputes it after every change to
		/// rows or filters.
		/// </summary>
		public bool? AllAppsSelected
		{
			get => this._allAppsSelected; set
			{
				if (this._allAppsSelected != value)
				{
					this._allAppsSelected = value;
					this.OnPropertyChanged("AllAppsSelected");
				}
			}
		}

		public ObservableCollection<AutoEnableOptionWrapper> ApplicationAutoEnableOptions { get; set; } = new ObservableCollection<AutoEnableOptionWrapper>();

		public ICommand ApplyFilterCommand { get; }

		public ICommand AppSelectionChange { get; }

		public ICommand AutoEnableOptionChangedCommand { get; }

		public ICommand CancelCommand { get; }

		public ICommand ChangeSelectAll { get; }

		public ICommand ClearCollectionCommand { get; }

		public ICommand ClearFilterCommand { get; }

		public ICommand CountDownCommand { get; }

		public ICommand CountUpCommand { get; }

		public bool? DialogResult
		{
			get => this._dialogResult; set
			{
				if (this._dialogResult != value)
				{
					this._dialogResult = value;
					this.OnPropertyChanged("DialogResult");
				}
			}
		}

		public ICommand ExportToCsvCommand { get; }

		public ConfigMgrManagedAppFilterWrapper Filter { get; }

		public ObservableCollection<ConfigMgrManagedAppWrapper> ManagedApps { get; }

		public ICommand NavigateHyperlinkCommand { get; }

		/// <summary>
		/// Only apps with a Count above zero are counted here, not every row returned.
		/// </summary>
		public int NumberOfMatchedApps
		{
			get => this._numberOfMatchedApps; set
			{
				if (this._numberOfMatchedApps != value)
				{
					this._numberOfMatchedApps = value;
					this.OnPropertyChanged("NumberOfMatchedApps");
				}
			}
		}

		public ICommand OkCommand { get; }

		public ICommand OnCopyHyperLinkCommand { get; }

		public ICommand QueryCommand { get; }

		public ICommand SelectCollectionCommand { get; }

		public DbScanSettingWrapper Settings { get; }

		public ICommand ToggleSelectedOnSpace { get; }

		public ObservableCollection<AutoEnableOptionWrapper> UpdateAutoEnableOptions { get; set; } = new ObservableCollection<AutoEnableOptionWrapper>();
		#endregion

		#region Methods
		/// <summary>
		/// Re-runs the filter on the view and then syncs the header checkbox with the rows now
		/// visible.
		/// </summary>
		private void ApplyFilterExecute()
		{
			this.managedAppView.Refresh();
			this.SetSelectAllCheckbox();
		}

		private void AppSelectionChangeExecute()
		{
			this.SetSelectAllCheckbox();
		}

		/// <summary>
		/// The type string chooses the option group to refresh: option counts first, then the
		/// settings write-back, then conflicts.
		/// </summary>
		private void AutoEnableOptionChangedExecute(string type)
		{
			this.UpdateSelectionCounts(type);
			this.UpdateOptionEnabled(type);
			this.ResolveConflictingAutoEnableOptions(type);
		}

		/// <summary>
		/// If every visible row is already enabled, all of them are cleared; otherwise all are
		/// enabled. For example, 3 visible rows with 2 enabled all become enabled. An empty visible
		/// list counts as all enabled, so nothing changes.
		/// </summary>
		private void ChangeSelectAllExecute()
		{
			var filteredBindingList = this.ManagedApps.Where(this.ManagedAppFilter);
			var state = (filteredBindingList.All(x => x.IsAlreadyEnabled)) ? false : true;

			foreach(var app in filteredBindingList)
			{
				app.IsAlreadyEnabled = state;
			}

			this.SetSelectAllCheckbox();
		}

		private bool ClearCollectionCanExecute()
		{
			return !string.IsNullOrWhiteSpace(Settings.DeviceCollection);
		}

		/// <summary>
		/// Resets the filter criteria and then refreshes the view so every row is evaluated against
		/// the defaults.
		/// </summary>
		private void ClearFilterExecute()
		{
			this.Filter.Reset();
			this.ApplyFilterExecute();
			this.SetSelectAllCheckbox();
		}

		/// <summary>
		/// Keeps each threshold at 1 or above, so 1 stays 1. Unrecognised type strings do nothing.
		/// </summary>
		private void CountDownExecute(string type)
		{
			if(type == "Application")
			{
				if (this.Settings.AutoEnrollApplicationsThreshold > 1)
					this.Settings.AutoEnrollApplicationsThreshold -= 1;
			}
			else if(type == "Update")
			{
				if (this.Settings.AutoEnrollUpdatesThreshold > 1)
					this.Settings.AutoEnrollUpdatesThreshold -= 1;
			}
		}

		/// <summary>
		/// Stops at int.MaxValue so the increment can't overflow.
		/// </summary>
		private void CountUpExecute(string type)
		{
			if (type == "Application")
			{
				if (this.Settings.AutoEnrollApplicationsThreshold < int.MaxValue)
					this.Settings.AutoEnrollApplicationsThreshold += 1;
			}
			else if (type == "Update")
			{
				if (this.Settings.AutoEnrollUpdatesThreshold < int.MaxValue)
					this.Settings.AutoEnrollUpdatesThreshold += 1;
			}
		}

		/// <summary>
		/// Copies each setting the dialog can edit onto a fresh object. Edits land on the copy, so
		/// Cancel leaves the caller's settings untouched.
		/// </summary>
		private CoreSettings CreateTempSettings(CoreSettings settings)
		{
			return new CoreSettings
			{
				AutoEnrollAddProcessForApplications = settings.AutoEnrollAddProcessForApplications,
				AutoEnrollApplicationsBasedOnSCCM = settings.AutoEnrollApplicationsBasedOnSCCM,
				AutoEnrollApplicationsThreshold = settings.AutoEnrollApplicationsThreshold,
				AutoEnrollCreateLogForApplications = settings.AutoEnrollCreateLogForApplications,
				AutoEnrollCreateLogForUpdates = settings.AutoEnrollCreateLogForUpdates,
				AutoEnrollDeleteShortcutsForApplications = settings.AutoEnrollDeleteShortcutsForApplications,
				AutoEnrollDeleteShortcutsForUpdates = settings.AutoEnrollDeleteShortcutsForUpdates,
				AutoEnrollDisableUpdaterForApplications = settings.AutoEnrollDisableUpdaterForApplications,
				AutoEnrollDisableUpdaterForUpdates = settings.AutoEnrollDisableUpdaterForUpdates,
				AutoEnrollKillProcessForApplications = settings.AutoEnrollKillProcessForApplications,
				AutoEnrollKillProcessForUpdates = settings.AutoEnrollKillProcessForUpdates,
				AutoEnrollSkipInstallForApplications = settings.AutoEnrollSkipInstallForApplications,
				AutoEnrollSkipInstallForUpdates = settings.AutoEnrollSkipInstallForUpdates,
				AutoEnrollUnderThresholdAsMetadataOnly = settings.AutoEnrollUnderThresholdAsMetadataOnly,
				AutoEnrollUpdatesBasedOnSCCM = settings.AutoEnrollUpdatesBasedOnSCCM,
				AutoEnrollUpdatesThreshold = settings.AutoEnrollUpdatesThreshold,
				DeviceCollection = settings.DeviceCollection,
				ScanSccmConnectionMethod = settings.ScanSccmConnectionMethod,
				ScanSccmDatabaseName = settings.ScanSccmDatabaseName,
				ScanSccmPassword = settings.ScanSccmPassword,
				ScanSccmServerName = settings.ScanSccmServerName,
				ScanSccmUsername = settings.ScanSccmUsername
			};
		}

		/// <summary>
		/// Server and database names are always required. Username and password are required only
		/// when the connection method isn't CurrentUser.
		/// </summary>
		private bool DatabaseInfoPopulated()
		{
			return (!string.IsNullOrWhiteSpace(Settings.ScanSccmServerName)
				&& !string.IsNullOrWhiteSpace(Settings.ScanSccmDatabaseName)
				&& (Settings.ScanSccmConnectionMethod == ScanSccmAuthMethod.CurrentUser ||
				 ((!(string.IsNullOrWhiteSpace(Settings.ScanSccmUsername))) &&
				  (!(string.IsNullOrWhiteSpace(Settings.ScanSccmPassword))))));
		}

		/// <summary>
		/// Applying is allowed when the filter has no errors and at least one criterion is in play:
		/// a count of 0 or more, a name or vendor text, or the enabled filter turned off.
		/// </summary>
		private bool FilterActionCanExecute()
		{
			return !this.Filter.HasErrors && (this.Filter.AppCountFilter >= 0 || this.Filter.AppNameFilter != string.Empty
				|| this.Filter.AppVendorFilter != string.Empty || !this.Filter.AppEnabledFilter);
		}

		/// <summary>
		/// With AppEnabledFilter on, every app passes. With it off, only apps that are not already
		/// enabled pass.
		/// </summary>
		private bool FilterAlreadyEnabled(ConfigMgrManagedAppWrapper configMgrManagedAppWrapper)
		{
			return this.Filter.AppEnabledFilter || !this.Filter.AppEnabledFilter && !configMgrManagedAppWrapper.IsAlreadyEnabled;
		}

		/// <summary>
		/// An app passes when its Count is at least the count filter. For example, a filter of 5
		/// keeps counts 5 and 12 and drops 4.
		/// </summary>
		private bool FilterProductCount(ConfigMgrManagedAppWrapper app)
		{
			return string.IsNullOrWhiteSpace(this.Filter.AppCountFilter.ToString()) || app.Count >= this.Filter.AppCountFilter;
		}

		/// <summary>
		/// A blank name filter matches everything. Otherwise this is a case-insensitive substring
		/// match, so "acro" matches "Acrobat Reader".
		/// </summary>
		private bool FilterProductName(ConfigMgrManagedAppWrapper app)
		{
			return string.IsNullOrWhiteSpace(this.Filter.AppNameFilter) || app.ApplicationName.Contains(this.Filter.AppNameFilter, StringComparison.OrdinalIgnoreCase);
		}

		private bool FilterProductVendor(ConfigMgrManagedAppWrapper app)
		{
			return string.IsNullOrWhiteSpace(this.Filter.AppVendorFilter) || app.VendorName.Contains(this.Filter.AppVendorFilter, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Exports every row in ManagedApps, whatever the current filter. Rows with a zero count
		/// are included only when includeZeroCount is true.
		/// </summary>
		private List<ExportedData> GetExportData(bool includeZeroCount)
		{
			var exportData = new List<ExportedData>();

			foreach (var item in this.ManagedApps)
			{
				if (item.Count > 0 | includeZeroCount)
				{
					var data = new ExportedData
					{
						IsSelected = item.IsAlreadyEnabled,
						Product = item.ApplicationName,
						Vendor = item.VendorName,
						Count = item.Count
					};

					exportData.Add(data);
				}
			}

			return exportData;
		}

		private bool HasManagedApps()
		{
			return this.ManagedApps.Any();
		}

		/// <summary>
		/// Used as the view's filter predicate and in LINQ Where calls, so every criterion here is
		/// AND-ed together.
		/// </summary>
		private bool ManagedAppFilter(object obj)
		{
			var app = obj as ConfigMgrManagedAppWrapper;
			return this.FilterAlreadyEnabled(app) && this.FilterProductName(app) && this.FilterProductVendor(app) && this.FilterProductCount(app);
		}

		/// <summary>
		/// Passes the URL's original string to Process.Start. Any failure is reported in a dialog
		/// instead of being thrown.
		/// </summary>
		private void NavigateHyperlinkExecute(Uri url)
		{
			try
			{
				System.Diagnostics.Process.Start(url.OriginalString);
			}
			catch
			{
				MessageDialogService.ShowError($"Failed to launch browser for hyperlink navigation", "Hyperlink Navigation Error");
			}
		}

		private void OnCancelExecute()
		{
			this.DialogResult = false;
		}

		private void OnClearCollectionExecute()
		{
			this.Settings.DeviceCollection = string.Empty;
		}

		/// <summary>
		/// Blank URLs are skipped. A clipboard failure is shown to the user rather than thrown.
		/// </summary>
		private void OnCopyHyperlinkExecute(Uri url)
		{
			if (!string.IsNullOrWhiteSpace(url.OriginalString))
			{
				try
				{
					Clipboard.SetText(url.OriginalString);
				}
				catch
				{
					MessageDialogService.ShowError($"Failed to set the clipboard with. [Url: {url}]", "Clipboard Management");
				}
			}
		}

		/// <summary>
		/// Answering Yes includes zero-count products. Closing the save dialog without a file
		/// writes nothing.
		/// </summary>
		private void OnExportToCsvExecute()
		{
			var resultQuestion = this.MessageDialogService.ShowQuestion("Include supported products with count of zero in export?", "Product Inclusion", MessageDialogButton.YesNo);

			var exportIncludingZero = resultQuestion == MessageDialogResult.Yes ? true : false;

			// FilterIndex is 1-based, so 2 preselects the CSV entry. The default name swaps "/"
			// and ":" from the date and time for "_", since neither is allowed in file names.
			var saveFileDialog = new SaveFileDialog()
			{
				Filter = "All Files|*.*|CSV Files|*.csv", // Filter files by extension
				FilterIndex = 2,
				FileName = $"RallaTix-{DateTime.Now.ToShortDateString().Replace("/", "_")}-{DateTime.Now.ToShortTimeString().Replace(":", "_")}.csv"
			};

			if (saveFileDialog.ShowDialog() == true)
			{
				CsvFactory.SaveCsvReport(saveFileDialog.FileName, this.GetExportData(exportIncludingZero));
			}
		}

		private bool OnOkCanExecute()
		{
			return !this.Settings.HasErrors && DatabaseInfoPopulated();
		}

		private void OnOkExecute()
		{
			this.DialogResult = true;
		}

		/// <summary>
		/// Clears the old results before connecting, so a failed connection leaves an empty grid.
		/// The wait cursor is reset on both the failure and success paths.
		/// </summary>
		private async void OnQueryExecute()
		{
			this.ManagedApps.Clear();
			Mouse.OverrideCursor = Cursors.Wait;

			this.configMgrDbHelper = new ConfigMgrDbHelper(this.Settings.Model);

			if (this.configMgrDbHelper.ConnectionState != System.Data.ConnectionState.Open)
			{
				MessageDialogService.ShowError("Connection to the SQL Database failed. Please check your configuration and review the RallaTix.log", "SQL Connection Error");
				Mouse.OverrideCursor = null;
				return;
			}

			// The helper is disposed once the search results have been turned into wrappers and
			// added.
			using(this.configMgrDbHelper)
			{
				foreach (var managedApp in (await this.configMgrDbHelper.SearchManagedApplicationsInConfigMgr(this.currentManagedApps)).Select(a => new ConfigMgrManagedAppWrapper(a)).ToList())
					this.ManagedApps.Add(managedApp);
			}

			this.SetSelectAllCheckbox();

			// Counts only results with a Count above zero as matches.
			this.NumberOfMatchedApps = ManagedApps.Count(a => a.Count > 0);

			(this.ChangeSelectAll as DelegateCommand)?.RaiseCanExecuteChanged();
			(this.ExportToCsvCommand as DelegateCommand)?.RaiseCanExecuteChanged();

			Mouse.OverrideCursor = null;
		}

		/// <summary>
		/// Opens a modal collection picker that shares this dialog's settings wrapper. Only an OK
		/// result copies the chosen collection's ID back.
		/// </summary>
		private void OnSelectCollectionExecute()
		{
			var vm = new ConfigMgrCollectionViewModel(this.Settings);
			var collectionView = new ConfigMgrCollectionView() { DataContext = vm };
			bool? result = collectionView.ShowDialog();

			if (result == true)
			{
				var viewModel = (ConfigMgrCollectionViewModel)collectionView.DataContext;
				this.Settings.DeviceCollection = viewModel.SelectedDeviceCollection.CollectionID;
			}
		}

		/// <summary>
		/// Works like select-all but on highlighted grid rows: all are cleared if all are enabled,
		/// otherwise all are enabled.
		/// </summary>
		private void OnToggleSelectedExecute()
		{
			var selectedBindingList = this.ManagedApps.Where(ma => ma.IsRowSelected);
			var state = (selectedBindingList.All(x => x.IsAlreadyEnabled)) ? false : true;

			foreach(var app in selectedBindingList)
				app.IsAlreadyEnabled = state;

			SetSelectAllCheckbox();
		}

		/// <summary>
		/// Each enum member's name must match a bool property on the settings wrapper, because its
		/// value is read by reflection under that name.
		/// </summary>
		private void PopulateConfigAutoEnableOptions()
		{
			foreach (var option in Enum.GetValues(typeof(AutoEnableOptionsConfigMgr)).Cast<AutoEnableOptionsConfigMgr>().ToList())
			{
				this.ApplicationAutoEnableOptions.Add(
					new AutoEnableOptionWrapper(
						new AutoEnableOption()
						{
							Enabled = (bool)this.Settings.GetType().GetProperty(option.ToString()).GetValue(this.Settings, null),
							Option = option.ToString(),
							OptionDescription = option.GetDescription()
						}));
			}

			// Option toggles go through the shared handler, which only acts on the names it lists.
			foreach (var item in this.ApplicationAutoEnableOptions)
				item.PropertyChanged += Wrapper_PropertyChanged;
		}

		/// <summary>
		/// Same reflection-based read as the application options, here for the update option enum.
		/// </summary>
		private void PopulateWsusAutoEnableOptions()
		{
			foreach (var option in Enum.GetValues(typeof(AutoEnableWsusOptions)).Cast<AutoEnableWsusOptions>().ToList())
			{
				this.UpdateAutoEnableOptions.Add(
					new AutoEnableOptionWrapper(
						new AutoEnableOption()
						{
							Enabled = (bool)this.Settings.GetType().GetProperty(option.ToString()).GetValue(this.Settings, null),
							Option = option.ToString(),
							OptionDescription = option.GetDescription()
						}));
			}

			foreach (var item in this.UpdateAutoEnableOptions)
				item.PropertyChanged += Wrapper_PropertyChanged;
		}

		/// <summary>
		/// Kill-process and skip-install can't both be chosen: each becomes unavailable while the
		/// other is enabled. For example, if skip-install is enabled, kill-process is greyed out.
		/// Both named options must exist in the list being resolved.
		/// </summary>
		private void ResolveConflictingAutoEnableOptions(string type = null)
		{
			if (string.IsNullOrEmpty(type) || type == "Update")
			{
				// Resolve for "Update"
				this.UpdateAutoEnableOptions.FirstOrDefault(a => a.Option == "AutoEnrollKillProcessForUpdates").OptionAvailable = !this.UpdateAutoEnableOptions.FirstOrDefault(a => a.Option == "AutoEnrollSkipInstallForUpdates").Enabled;
				this.UpdateAutoEnableOptions.FirstOrDefault(a => a.Option == "AutoEnrollSkipInstallForUpdates").OptionAvailable = !this.UpdateAutoEnableOptions.FirstOrDefault(a => a.Option == "AutoEnrollKillProcessForUpdates").Enabled;
			}

			if (string.IsNullOrEmpty(type) || type == "Application")
			{
				// Resolve for "Application"
				this.ApplicationAutoEnableOptions.FirstOrDefault(a => a.Option == "AutoEnrollKillProcessForApplications").OptionAvailable = !this.ApplicationAutoEnableOptions.FirstOrDefault(a => a.Option == "AutoEnrollSkipInstallForApplications").Enabled;
				this.ApplicationAutoEnableOptions.FirstOrDefault(a => a.Option == "AutoEnrollSkipInstallForApplications").OptionAvailable = !this.ApplicationAutoEnableOptions.FirstOrDefault(a => a.Option == "AutoEnrollKillProcessForApplications").Enabled;
			}
		}

		/// <summary>
		/// An empty visible list counts as "no enabled rows" and sets false, because All returns
		/// true on an empty sequence.
		/// </summary>
		private void SetSelectAllCheckbox()
		{
			// Check if no enabled rows, set false
			if (this.ManagedApps.Where(this.ManagedAppFilter).All(ma => !ma.IsAlreadyEnabled))
				this.AllAppsSelected = false;

			// Check if all enabled rows, set true
			else if (this.ManagedApps.Where(this.ManagedAppFilter).All(ma => ma.IsAlreadyEnabled))
				this.AllAppsSelected = true;

			// Otherwise set it to indeterminate
			else
				this.AllAppsSelected = null;
		}

		/// <summary>
		/// Writes each option's Enabled back to the same-named settings property. Options with no
		/// matching property are skipped by the null-conditional.
		/// </summary>
		private void UpdateOptionEnabled(string type = null)
		{
			if (string.IsNullOrEmpty(type) || type == "Update")
			{
				foreach (var option in this.UpdateAutoEnableOptions)
					this.Settings.GetType().GetProperty(option.Option)?.SetValue(this.Settings, option.Enabled);
			}

			if (string.IsNullOrEmpty(type) || type == "Application")
			{
				foreach (var option in this.ApplicationAutoEnableOptions)
					this.Settings.GetType().GetProperty(option.Option)?.SetValue(this.Settings, option.Enabled);
			}
		}

		/// <summary>
		/// Every option in a group shows the same summary text. For example, 2 of 5 enabled shows
		/// "2 selected..." on each one.
		/// </summary>
		private void UpdateSelectionCounts(string type = null)
		{
			if (string.IsNullOrEmpty(type) || type == "Update")
			{
				var selectedCount = this.UpdateAutoEnableOptions.Count(a => a.Enabled);

				foreach (var option in this.UpdateAutoEnableOptions)
					option.ComboboxDisplay = $"{selectedCount} selected...";
			}

			if (string.IsNullOrEmpty(type) || type == "Application")
			{
				var selectedCount = this.ApplicationAutoEnableOptions.Count(a => a.Enabled);

				foreach (var option in this.ApplicationAutoEnableOptions)
					option.ComboboxDisplay = $"{selectedCount} selected...";
			}
		}

		/// <summary>
		/// Shared by the settings, filter and option wrappers. Property names not listed here are
		/// ignored.
		/// </summary>
		private void Wrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			switch (e.PropertyName)
			{
				// Any change to connection details can change whether Query, Select Collection and
				// OK may run.
				case "ScanSccmServerName":
				case "ScanSccmDatabaseName":
				case "ScanSccmConnectionMethod":
				case "ScanSccmUsername":
				case "ScanSccmPassword":
					(this.QueryCommand as DelegateCommand)?.RaiseCanExecuteChanged();
					(this.SelectCollectionCommand as DelegateCommand)?.RaiseCanExecuteChanged();
					(this.OkCommand as DelegateCommand)?.RaiseCanExecuteChanged();
					break;
				// Only the Clear Collection command depends on the chosen collection.
				case "DeviceCollection":
					(this.ClearCollectionCommand as DelegateCommand)?.RaiseCanExecuteChanged();
					break;
				// Filter edits can change whether applying or clearing the filter is allowed.
				case "AppNameFilter":
				case "AppVendorFilter":
				case "AppCountFilter":
				case "AppEnabledFilter":
					(this.ApplyFilterCommand as DelegateCommand)?.RaiseCanExecuteChanged();
					(this.ClearFilterCommand as DelegateCommand)?.RaiseCanExecuteChanged();
					break;
			}
		}
		#endregion
	}
}
