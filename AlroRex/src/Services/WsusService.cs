/*
 * Forwards each update-server operation to the repository passed to the constructor, awaits it,
 * and hands back the repository's result unchanged. Calls go from the caller through this class to
 * the repository, and the only state is the two references set once at construction. This class
 * imposes no call order. Every await uses ConfigureAwait(false), so continuations do not resume on
 * the caller's synchronization context.
 */
using AlroRex.Events;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using TordeNia.Wsus;
using Microsoft.UpdateServices.Administration;

namespace AlroRex.Services;

/// <summary>
/// Thin pass-through to the update-server repository: no validation, caching or events; results and
/// exceptions come straight from the repository.
/// </summary>
public class WsusService : IWsusService
{
	/// <summary>
	/// The event aggregator is stored but no method here publishes through it.
	/// </summary>
	private readonly IEventAggregator _eventAggregator;
	private readonly IWsusRepository _wsusRepository;

	/// <summary>
	/// Both references are stored as given, with no null check. A null repository only surfaces as
	/// a NullReferenceException on the first forwarded call.
	/// </summary>
	public WsusService(IWsusRepository wsusRepository, IEventAggregator eventAggregator)
	{
		_eventAggregator = eventAggregator;
		_wsusRepository = wsusRepository;
	}

	public async Task<WsusConfiguration> GetWsusConfiguration()
	{
		// ConfigureAwait(false) lets the continuation run on any thread, which avoids deadlocks
		// when a caller blocks on the returned task under a single-threaded context.
		var wsusConfiguration = await _wsusRepository.GetWsusConfiguration().ConfigureAwait(false);

		return wsusConfiguration;
	}

	/// <summary>
	/// The visibility level is forwarded as is; which values are accepted is decided by the
	/// repository.
	/// </summary>
	public async Task ChangeUpdateVisibility(WsusUpdateDto wsusUpdateDto, WsusUpdateVisibilityLevel visibilityLevel)
	{
		await _wsusRepository.ChangeUpdateVisibility(wsusUpdateDto, visibilityLevel).ConfigureAwait(false);
	}

	public async Task DeclineUpdates(WsusUpdateDto wsusUpdateDto)
	{
		await _wsusRepository.DeclineUpdates(wsusUpdateDto).ConfigureAwait(false);
	}

	/// <summary>
	/// Takes no filter, so the repository alone decides the scope of the deletion.
	/// </summary>
	public async Task DeleteAllThirdPartyUpdates()
	{
		await _wsusRepository.DeleteAllThirdPartyUpdates().ConfigureAwait(false);
	}

	public async Task DeleteUnneededUpdateFiles()
	{
		await _wsusRepository.DeleteUnneededUpdateFiles().ConfigureAwait(false);
	}

	public async Task DeleteUpdates(WsusUpdateDto wsusUpdateDto)
	{
		await _wsusRepository.DeleteUpdates(wsusUpdateDto).ConfigureAwait(false);
	}

	public async Task DisableCategory(Guid categoryId)
	{
		await _wsusRepository.DisableCategory(categoryId).ConfigureAwait(false);
	}

	public async Task EnableCategory(Guid categoryId)
	{
		await _wsusRepository.EnableCategory(categoryId).ConfigureAwait(false);
	}

	public async Task<List<UpdateCategoryDto>> GetWsusProducts(string categoryName)
	{
		var results = await _wsusRepository.GetWsusProducts(categoryName).ConfigureAwait(false);

		return results;
	}

	/// <summary>
	/// This overload calls the repository's parameterless version, while the overload below
	/// forwards a company name for the repository to filter on.
	/// </summary>
	public async Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates()
	{
		var results = await _wsusRepository.GetAllLocallyPublishedUpdates().ConfigureAwait(false);

		return results;
	}

	public async Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates(string companyName)
	{
		var results = await _wsusRepository.GetAllLocallyPublishedUpdates(companyName).ConfigureAwait(false);

		return results;
	}

	public async Task<string> GetLocalContentDirPath()
	{
		var results = await _wsusRepository.GetLocalContentDirPath().ConfigureAwait(false);

		return results;
	}

	/// <summary>
	/// The dictionary is keyed by category Guid and returned exactly as the repository builds it.
	/// </summary>
	public async Task<Dictionary<Guid, bool>> GetVELVERENCategorySelectionState()
	{
		var results = await _wsusRepository.GetVELVERENCategorySelectionState().ConfigureAwait(false);

		return results;
	}

	/// <summary>
	/// Update id plus revision number identify one revision, so two revisions of the same update
	/// can yield different packages.
	/// </summary>
	public async Task<SoftwareDistributionPackage> GetSdpFromUpdate(Guid updateId, int revisionNumber)
	{
		var results = await _wsusRepository.GetSdpFromUpdate(updateId, revisionNumber).ConfigureAwait(false);

		return results;
	}

	/// <summary>
	/// Uses the same id-and-revision key as GetSdpFromUpdate but returns the repository's data
	/// object rather than the package.
	/// </summary>
	public async Task<WsusUpdateSdpData> GetUpdateSdpData(Guid updateId, int revisionNumber)
	{
		var results = await _wsusRepository.GetUpdateSdpData(updateId, revisionNumber).ConfigureAwait(false);

		return results;
	}

	/// <summary>
	/// The SQL credentials are passed to the repository untouched; this service does not read them.
	/// </summary>
	public async Task<int> GetThirdPartyCategoryCount(WsusSqlCredentialDto wsusSqlCredentialDto)
	{
		var results = await _wsusRepository.GetThirdPartyCategoryCount(wsusSqlCredentialDto).ConfigureAwait(false);

		return results;
	}

	public async Task<int> GetTotalDeviceCount()
	{
		var results = await _wsusRepository.GetTotalDeviceCount().ConfigureAwait(false);

		return results;
	}

	public async Task<List<string>> GetUnreferencedPackageFolders()
	{
		var results = await _wsusRepository.GetUnreferencedPackageFolders().ConfigureAwait(false);

		return results;
	}

	/// <summary>
	/// The caller's task completes only when the repository's re-signing task completes, and any
	/// exception it throws reaches the caller.
	/// </summary>
	public async Task ReSignUpdates(WsusUpdateDto wsusUpdateDto)
	{
		await _wsusRepository.ReSignUpdates(wsusUpdateDto).ConfigureAwait(false);
	}

	public async Task<bool> IsAdminProxyAvailable()
	{
		var result = await _wsusRepository.IsAdminProxyAvailable().ConfigureAwait(false);

		return result;
	}


	public async Task<bool> IsConnected()
	{
		var result = await _wsusRepository.IsConnected().ConfigureAwait(false);

		return result;
	}


	/// <summary>
	/// The restart is awaited here, so the returned task finishes when the repository reports the
	/// restart done.
	/// </summary>
	public async Task RestartWsusService()
	{
		await _wsusRepository.RestartWsusService().ConfigureAwait(false);
	}


	/// <summary>
	/// The tuple holds the repository's cleanup counts; its field meanings are defined by the
	/// repository.
	/// </summary>
	public async Task<Tuple<int, int, long>> RunUpdateCleanup(bool deleteOnlyVELVERENUpdates)
	{
		// The flag is passed straight through; any narrowing of the cleanup to one set of updates
		// happens in the repository.
		var result = await _wsusRepository.RunUpdateCleanup(deleteOnlyVELVERENUpdates).ConfigureAwait(false);

		return result;
	}


	public async Task<bool> TestVELVERENCategoryExists()
	{
		var result = await _wsusRepository.TestVELVERENCategoryExists().ConfigureAwait(false);

		return result;
	}


	/// <summary>
	/// A false result and a thrown exception both come from the repository; this method does not
	/// turn one into the other.
	/// </summary>
	public async Task<bool> TestSqlConnection(WsusSqlConnectionTestRequestDto request)
	{
		var result = await _wsusRepository.TestSqlConnection(request).ConfigureAwait(false);

		return result;
	}


	public async Task UndeclineUpdates(WsusUpdateDto wsusUpdateDto)
	{
		await _wsusRepository.UndeclineUpdates(wsusUpdateDto).ConfigureAwait(false);
	}
	/// <summary>
	/// Keyed by the same update id and revision number as GetSdpFromUpdate and GetUpdateSdpData.
	/// </summary>
	public async Task<List<string>> GetContentPaths(Guid updateId, int revisionNumber)
	{
		var results = await _wsusRepository.GetContentPaths(updateId, revisionNumber).ConfigureAwait(false);

		return results;
	}

	/// <summary>
	/// Returns whatever package the repository builds from the source and target packages; neither
	/// input is checked here.
	/// </summary>
	public async Task<SoftwareDistributionPackage> UpdateMetaData(SoftwareDistributionPackage sourceSdp, SoftwareDistributionPackage targetSdp)
	{
		// Returns the awaited call directly rather than through a local variable, which behaves
		// the same as the other forwarding methods.
		return await _wsusRepository.UpdateMetaData(sourceSdp, targetSdp).ConfigureAwait(false);
	}
}
