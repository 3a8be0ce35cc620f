/*
 * Lets the user pick Intune app assignments and set each one's Delivery Optimization priority to a
 * single value fixed when the dialog is built. LoadAsync runs GetAllAppDoSettings, which fetches
 * each app and its assignments and caches them in _toProcess. It then turns every non-excluded
 * assignment into a DOSetupWrapper row carrying its target name and current priority. OnOkExecute
 * runs ApplyChangesAsync, which finds each selected row again in _toProcess by app id and
 * assignment id, clones the assignment with the new priority and sends it as an in-place update.
 * Loading must therefore happen before OK, because the rows carry only ids.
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
using static TordeNia.Intune.mobileAppAssignmentSettings;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using AlroRex.Factories;
using CalteVan.Services;

namespace CalteVan.ViewModel.Intune;

public class IntuneManageDeliveryOptimizationPriorityViewModel : PickerDialogViewModelBase<DOSetupWrapper>
{
	private readonly List<string> _appIds;

	private readonly win32LobAppDeliveryOptimizationPriority _desiredPriority;

	private readonly IIntuneClient _intuneClient;

	private readonly IProgressService _progressService;

	private readonly Guid _tenantId;

	/// <summary>
	/// Maps each loaded app to its full assignment list. It is rebuilt on every load and read by
	/// ApplyChangesAsync to recover the original assignment objects. Lookups match on the app's id,
	/// not on the Win32LoBApp instance.
	/// </summary>
	private Dictionary<Win32LoBApp, List<MobileAppAssignment>> _toProcess = new Dictionary<Win32LoBApp, List<MobileAppAssignment>>();

	public override string FeatureUsageKey => "IntuneManageDeliveryOptimizationPriority";

	/// <summary>
	/// The same doPriority becomes the desired value for every row and appears in the second note
	/// shown to the user.
	/// </summary>
	public IntuneManageDeliveryOptimizationPriorityViewModel(Guid tenantId, IIntuneClient intuneClient, string target, List<string> appIds, win32LobAppDeliveryOptimizationPriority doPriority, CalteVan.Services.IProgressService progresService, ILoggerFactory loggerFactory = null)
		: base(loggerFactory)
	{
		_tenantId = tenantId;
		_intuneClient = intuneClient;
		_desiredPriority = doPriority;
		_progressService = progresService;
		_appIds = appIds;
		base.WindowWidth = 800.0;
		base.WindowTitle = "Manage Delivery Optimization Priority";
		base.ItemType = "DO Priority";
		base.Target = target;
		base.Documentation = "https://rallatix.com/ui-doc-manage-esp";
		base.CanRefresh = true;
		base.ColumnConfig.Columns.Add(new Column
		{
			Header = "",
			DataField = "IsSelected",
			CellType = CellType.SelectedColumn
		});
		base.ColumnConfig.Columns.Add(new Column
		{
			Header = "AppName",
			DataField = "AppName",
			StartingWidth = 200.0
		});
		base.ColumnConfig.Columns.Add(new Column
		{
			Header = "Target",
			DataField = "Target",
			StartingWidth = 200.0
		});
		base.ColumnConfig.Columns.Add(new Column
		{
			Header = "Configured Priority",
			DataField = "ConfiguredPriority",
			StartingWidth = 125.0
		});
		base.ColumnConfig.Columns.Add(new Column
		{
			Header = "Desired Priority",
			DataField = "DesiredPriority",
			StartingWidth = 125.0
		});
		View.SortDescriptions.Add(new SortDescription("AppName", ListSortDirection.Ascending));
		Notes.Add("Select the assignments to edit the Delivery Optimization Priority for.");
		Notes.Add("Priority will be set to " + doPriority.GetDescription() + ".");
	}

	/// <summary>
	/// A row is shown when the filter is blank or when either AppName or Target contains it,
	/// ignoring case. For example, the filter "users" keeps a row whose Target is "All Users" even
	/// if its AppName does not match.
	/// </summary>
	protected override bool ItemFilterCheck(DOSetupWrapper item)
	{
		if (string.IsNullOrWhiteSpace(Filter))
		{
			return true;
		}
		if ((string.IsNullOrWhiteSpace(item.AppName) || item.AppName.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0) && (string.IsNullOrWhiteSpace(item.Target) || item.Target.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0))
		{
			return false;
		}
		return true;
	}

	public override async Task LoadAsync()
	{
		await ExecuteWithLoadingAsync(() => GetAllAppDoSettings(), "performing operation");
	}

	protected override async void OnOkExecute()
	{
		await ExecuteWithLoadingAsync(() => ApplyChangesAsync(), "performing operation");
	}

	/// <summary>
	/// Walks only the selected rows inside a blocking progress scope. DialogResult is set after the
	/// loop, once every update call has been awaited.
	/// </summary>
	private async Task ApplyChangesAsync()
	{
		using (_progressService.BeginScope(new ProgressOptions
		{
			Title = "Updating Delivery Optimization Priorities",
			Message = "Please wait while the selected Delivery Optimization priorities are being updated...",
			IsIndeterminate = true,
			BlockOwnerInput = true
		}, this.GetOwnerWindow()))
		{
			_progressService.SetMessage("Updating Delivery Optimization priorities...");
			List<DOSetupWrapper> selectedItems = SelectedItems.ToList();
			foreach (DOSetupWrapper item in selectedItems)
			{
				// Both strings come from GetDescription, so equal text means the priority already
				// matches. A selected row in that state is skipped rather than sent.
				if (item.ConfiguredPriority == item.DesiredPriority)
				{
					_progressService.SetMessage("Skipping DO priority update for App: " + item.AppName + ", Target: " + item.Target + " as it is already set to desired priority.");
					continue;
				}
				_progressService.SetMessage("Updating DO priority for App: " + item.AppName + ", Target: " + item.Target + "...");
				// Finds the cached app by id, then the original assignment by the row's Id. The
				// original is passed to the update together with the modified clone.
				KeyValuePair<Win32LoBApp, List<MobileAppAssignment>> appToProcess = _toProcess.FirstOrDefault((KeyValuePair<Win32LoBApp, List<MobileAppAssignment>> a) => a.Key.id == item.AppId);
				MobileAppAssignment assignment = appToProcess.Value.FirstOrDefault((MobileAppAssignment a) => a.id == item.Id);
				if (!(assignment == null))
				{
					MobileAppAssignment newAssignment = assignment.Clone();
					// The priority is only changed on a clone that has settings. An assignment
					// whose clone has none is left without an update call.
					if (newAssignment.settings != null)
					{
						newAssignment.settings.deliveryOptimizationPriority = _desiredPriority;
						await ExecuteConfigApiCallAsync(() => _intuneClient.UpdateAssignmentInPlace(_tenantId, item.AppId, assignment, newAssignment), "updating delivery optimization priority for app " + item.AppName, "Update Assignment Failed");
					}
				}
			}
			DialogResult = true;
		}
	}

	/// <summary>
	/// Clears both the cache and the grid before loading, so Refresh rebuilds them from the service
	/// rather than adding duplicate rows.
	/// </summary>
	private async Task GetAllAppDoSettings()
	{
		using (_progressService.BeginScope(new ProgressOptions
		{
			Title = "Loading Delivery Optimization Priorities",
			Message = "Please wait while Delivery Optimization priorities are being loaded...",
			IsIndeterminate = true,
			BlockOwnerInput = true
		}, this.GetOwnerWindow()))
		{
			_progressService.SetMessage("Loading Delivery Optimization priorities for selected applications...");
			_toProcess.Clear();
			Items.Clear();
			foreach (string appId in _appIds)
			{
				// A null result skips the app entirely, so it gets no rows and no cache entry.
				Win32LoBApp app = await ExecuteConfigApiCallAsync(() => _intuneClient.GetApplicationById(_tenantId, appId), "loading application " + appId, "Load Application Failed");
				if (app == null)
				{
					continue;
				}
				MobileAppAssignmentCollection assignmentsCollection = await ExecuteConfigApiCallAsync(() => _intuneClient.GetAssignmentCollection(_tenantId, appId), "loading assignments for application " + appId, "Load Assignments Failed");
				// Apps with no assignments are not cached. If every app is like this, _toProcess
				// stays empty and the information message below is shown.
				if (assignmentsCollection != null && assignmentsCollection.Items.Count > 0)
				{
					_toProcess.Add(app, assignmentsCollection.Items);
				}
			}
			if (_toProcess.Count > 0)
			{
				foreach (KeyValuePair<Win32LoBApp, List<MobileAppAssignment>> appToProcess in _toProcess)
				{
					_progressService.SetMessage("Processing DO priorities for App: " + appToProcess.Key.displayName + "...");
					foreach (MobileAppAssignment assignment in appToProcess.Value)
					{
						// Assignments without a target, or with an excluded-group target, produce
						// no row and so can never be edited here.
						if (assignment.target == null || assignment.target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup)
						{
							continue;
						}
						string groupName;
						if (assignment.target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllUsers)
						{
							groupName = "All Users";
						}
						else if (assignment.target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllDevices)
						{
							groupName = "All Devices";
						}
						else
						{
							groupName = await ExecuteConfigApiCallAsync(() => _intuneClient.GetGroupName(_tenantId, assignment.target.groupId, assignment.target.odataType), "loading group name for " + assignment.target.groupId, "Load Group Name Failed", assignment.target.groupId.ToString());
							// When the lookup gives back the odata type string instead of a name,
							// the group is treated as deleted. The row is then labelled with its
							// group id so it can still be identified.
							if (groupName == "#microsoft.graph.groupAssignmentTarget")
							{
								_uiLogger?.LogWarning("Group with ID " + assignment.target.groupId + " appears to have been deleted from Intune (returned: " + groupName + ")");
								groupName = "[Deleted Group: " + assignment.target.groupId + "]";
							}
						}
						// A missing settings object is filled in on the cached assignment as
						// notConfigured. The row then shows that description, and the assignment
						// ApplyChangesAsync later clones has settings.
						if (assignment.settings == null)
						{
							assignment.settings = new mobileAppAssignmentSettings
							{
								deliveryOptimizationPriority = win32LobAppDeliveryOptimizationPriority.notConfigured
							};
						}
						DOSetupWrapper appAssignment = new DOSetupWrapper(new DOSetup())
						{
							IsSelected = assignment.settings.deliveryOptimizationPriority != _desiredPriority,
							Id = assignment.id,
							Target = groupName,
							AppId = appToProcess.Key.id,
							AppName = appToProcess.Key.displayName,
							ConfiguredPriority = assignment.settings.deliveryOptimizationPriority.GetDescription(),
							DesiredPriority = _desiredPriority.GetDescription()
						};
						Items.Add(appAssignment);
					}
				}
			}
		}
		// Checked after the using block, so the message appears only once the progress scope has
		// been disposed.
		if (_toProcess.Count == 0)
		{
			MessageDialogService.ShowInformation("No selected Intune Apps or Updates have assignments, there are no DO priorities to change.", "No DO priorities to change");
		}
	}
}
