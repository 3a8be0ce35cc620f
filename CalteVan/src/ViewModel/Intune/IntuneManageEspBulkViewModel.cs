/*
 * Brings each chosen Intune app's Enrollment Status Page associations in line with a fixed set of
 * ESP ids. LoadItemsAsync compares each app's current ESP ids with that set and records the
 * difference in _toAdd and _toRemove. It shows one row per app with something to change.
 * ApplyChangesAsync replays those lists for the selected rows, doing removals only when Enforce is
 * on and always running additions afterwards.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using CalteVan.Wrapper.Interfaces;
using AlroRex.ConfigApi.Client.Interfaces;
using TordeNia.Intune;
using evlaDex.Shared.Models;

namespace CalteVan.ViewModel.Intune;

public class IntuneManageEspBulkViewModel : PickerDialogViewModelBase<EspBulkEditSetupWrapper>
{
	private readonly Guid _tenantId;

	private readonly IIntuneClient _intuneClient;

	private readonly List<string> _appIds;

	/// <summary>
	/// The target ESP set every selected app should end up in; it is compared against each app's
	/// current ESPs.
	/// </summary>
	private readonly List<string> _selectedEsps;

	/// <summary>
	/// Both maps are keyed by app and filled by LoadItemsAsync. Selected rows are matched to them
	/// by app id.
	/// </summary>
	private Dictionary<Win32LoBApp, List<string>> _toAdd;

	private Dictionary<Win32LoBApp, List<string>> _toRemove;

	public override string FeatureUsageKey => "IntuneManageEspBulk";

	public IntuneManageEspBulkViewModel(Guid tenantId, IIntuneClient intuneClient, string target, List<string> appIds, List<string> espIds)
		: base(null)
	{
		_tenantId = tenantId;
		_intuneClient = intuneClient;
		_selectedEsps = espIds;
		_appIds = appIds;
		base.WindowTitle = "Manage ESP Associations";
		base.ItemType = "ESP Association";
		base.Target = target;
		base.Documentation = "https://rallatix.com/ui-doc-manage-esp";
		base.CanEnforce = true;
		base.CanRefresh = true;
		base.CanSelectNone = true;
		base.ColumnConfig.Columns.Add(new Column
		{
			Header = "AppName",
			DataField = "AppName",
			StartingWidth = 300.0,
			DataType = ColumnDataType.Text
		});
		base.ColumnConfig.Columns.Add(new Column
		{
			Header = "ESP to add",
			DataField = "EspToAdd",
			DataType = ColumnDataType.Integer
		});
		base.ColumnConfig.Columns.Add(new Column
		{
			Header = "ESP to remove (If enforced)",
			DataField = "EspToRemove",
			DataType = ColumnDataType.Integer
		});
		AutoSizeWidth(500.0, 1200.0, 50.0);
		View.SortDescriptions.Add(new SortDescription("AppName", ListSortDirection.Ascending));
		Notes.Add("Confirm the applications that should have their ESP associations modified.");
		Notes.Add("Unselected applications will not be added or removed from any ESP.");
		Notes.Add("Note that ESP associations are only removed if the 'Enforce' checkbox is checked.");
	}

	/// <summary>
	/// Unlike the Delivery Optimization dialog, only AppName is searched, and a row with a blank
	/// name is hidden whenever a filter is set.
	/// </summary>
	protected override bool ItemFilterCheck(EspBulkEditSetupWrapper item)
	{
		if (string.IsNullOrWhiteSpace(Filter))
		{
			return true;
		}
		if (!string.IsNullOrWhiteSpace(item.AppName))
		{
			return item.AppName.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
		}
		return false;
	}

	public override async Task LoadAsync()
	{
		await ExecuteWithLoadingAsync(() => LoadItemsAsync(), "performing operation");
	}

	private async Task LoadItemsAsync()
	{
		Items.Clear();
		_toRemove = new Dictionary<Win32LoBApp, List<string>>();
		_toAdd = new Dictionary<Win32LoBApp, List<string>>();
		Items.Clear();
		foreach (string appId in _appIds)
		{
			Win32LoBApp app = await ExecuteConfigApiCallAsync(() => _intuneClient.GetApplicationById(_tenantId, appId), "loading application " + appId, "Load Application Failed");
			if (app == null)
			{
				continue;
			}
			// The ids of the returned profiles are treated as the app's current ESP set. A null
			// result skips the app.
			List<DeviceEnrollmentConfiguration> espProfiles = await ExecuteConfigApiCallAsync(() => _intuneClient.GetEspProfiles(_tenantId, appId), "loading ESP profiles for application " + appId, "Load ESP Profiles Failed");
			if (espProfiles == null)
			{
				continue;
			}
			// Two set differences give the work for each app. For example, current {A, B} with
			// selected {B, C} gives espToRemove {A} and espToAdd {C}.
			List<string> appEsps = espProfiles.Select((DeviceEnrollmentConfiguration esp) => esp.id).ToList();
			List<string> espToRemove = appEsps.Except(_selectedEsps).ToList();
			List<string> espToAdd = _selectedEsps.Except(appEsps).ToList();
			// Apps already matching the selected set exactly get no row.
			if (!espToAdd.Any() && !espToRemove.Any())
			{
				continue;
			}
			if (espToRemove.Any())
			{
				_toRemove.Add(app, espToRemove);
			}
			if (espToAdd.Any())
			{
				_toAdd.Add(app, espToAdd);
			}
			EspBulkEditSetupWrapper espBulkEditSetupWrapper = new EspBulkEditSetupWrapper(new EspBulkEditSetup())
			{
				AppId = appId,
				AppName = app.displayName,
				EspToAdd = espToAdd.Count,
				EspToRemove = espToRemove.Count,
				IsSelected = espToAdd.Any()
			};
			Items.Add(espBulkEditSetupWrapper);
		}
	}

	protected override async void OnOkExecute()
	{
		await ExecuteWithLoadingAsync(ApplyChangesAsync, "applying ESP association changes...");
	}

	private async Task ApplyChangesAsync()
	{
		List<EspBulkEditSetupWrapper> selectedItems = SelectedItems.ToList();
		// Removals run first, and only when Enforce is on. A selected app missing from _toRemove
		// gets back a default pair with a null Key and is skipped.
		if (Enforce)
		{
			foreach (EspBulkEditSetupWrapper selectedItem in selectedItems)
			{
				KeyValuePair<Win32LoBApp, List<string>> appToRemove = _toRemove.FirstOrDefault((KeyValuePair<Win32LoBApp, List<string>> kvp) => kvp.Key.id == selectedItem.AppId);
				if (appToRemove.Key == null)
				{
					continue;
				}
				foreach (string espId in appToRemove.Value)
				{
					await ExecuteConfigApiCallAsync(() => _intuneClient.RemoveAppFromEsp(_tenantId, appToRemove.Key.id, espId), "removing app " + appToRemove.Key.displayName + " from ESP " + espId, "Remove App from ESP Failed");
				}
			}
		}
		// Additions run for every selected app that has an entry in _toAdd, whether or not Enforce
		// is on.
		foreach (EspBulkEditSetupWrapper selectedItem in selectedItems)
		{
			KeyValuePair<Win32LoBApp, List<string>> appToAdd = _toAdd.FirstOrDefault((KeyValuePair<Win32LoBApp, List<string>> kvp) => kvp.Key.id == selectedItem.AppId);
			if (appToAdd.Key == null)
			{
				continue;
			}
			foreach (string espId in appToAdd.Value)
			{
				await ExecuteConfigApiCallAsync(() => _intuneClient.AddAppToEsp(_tenantId, appToAdd.Key.id, espId), "adding app " + appToAdd.Key.displayName + " to ESP " + espId, "Add App to ESP Failed");
			}
		}
		DialogResult = true;
	}
}
