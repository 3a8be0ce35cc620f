using AlroRex.Events;
using AlroRex.Repositories.Interfaces;
using AlroRex.Services.Interfaces;
using Microsoft.UpdateServices.Administration;
using static PelbeFen.Enums;
using TordeNia.Dtos;
using TordeNia.Wsus;
using TorriLor;
using TorvaDex;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.ServiceProcess;
using System.Threading.Tasks;

namespace AlroRex.Repositories;

/// <summary>
/// Talks to the update server directly through its administration API (AdminProxy); the update
/// server's own database (SUSDB) is reached with the SQL credentials of the core settings.
/// </summary>
public class SdkWsusRepository : IWsusRepository, IWsusCabPublisher
{
    /// <summary>The company under which the service publishes its updates.</summary>
    private const string CompanyName = "RallaTix";

    private readonly HttpClient _httpClient;
    private readonly IEventAggregator _eventAggregator;
    private readonly ICoreSettingsService _coreSettingsService;

    public SdkWsusRepository(HttpClient httpClient, IEventAggregator eventAggregator, ICoreSettingsService coreSettingsService)
    {
        _httpClient = httpClient;
        _eventAggregator = eventAggregator;
        _coreSettingsService = coreSettingsService;
    }

    private static IUpdateServer Server => AdminProxy.GetUpdateServer();

    private static IUpdate GetUpdate(Guid updateId, int revisionNumber) => Server.GetUpdate(new UpdateRevisionId(updateId, revisionNumber));

    public Task DeclineUpdates(WsusUpdateDto wsusUpdateDto) => Task.Run(() => GetUpdate(wsusUpdateDto.ID, wsusUpdateDto.RevisionNumber).Decline());

    public Task UndeclineUpdates(WsusUpdateDto wsusUpdateDto) => Task.Run(() => GetUpdate(wsusUpdateDto.ID, wsusUpdateDto.RevisionNumber).Undecline());

    public Task DeleteUpdates(WsusUpdateDto wsusUpdateDto) => Task.Run(() => Server.DeleteUpdate(wsusUpdateDto.ID));

    public Task DeleteAllThirdPartyUpdates() => Task.Run(() =>
    {
        IUpdateServer server = Server;
        foreach (IUpdate update in server.GetUpdates())
        {
            server.DeleteUpdate(update.Id.UpdateId);
        }
    });

    public async Task DeleteUnneededUpdateFiles()
    {
        foreach (string folder in await GetUnreferencedPackageFolders().ConfigureAwait(false))
        {
            Directory.Delete(folder, true);
        }
    }

    public Task DisableCategory(Guid categoryId) => Task.Run(() => SetCategoryState(categoryId, false));

    public Task EnableCategory(Guid categoryId) => Task.Run(() => SetCategoryState(categoryId, true));

    private static void SetCategoryState(Guid categoryId, bool enabled)
    {
        IUpdateServer server = Server;
        ISubscription subscription = server.GetSubscription();
        List<IUpdateCategory> selected = subscription.GetUpdateCategories().Where(c => c.Id != categoryId).ToList();
        if (enabled)
        {
            IUpdateCategory category = server.GetUpdateCategories().FirstOrDefault(c => c.Id == categoryId)
                ?? throw new ArgumentException($"The category {categoryId:D} does not exist on the update server.", nameof(categoryId));
            selected.Add(category);
        }

        subscription.SetUpdateCategories(selected);
        subscription.Save();
    }

    public Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates() => Task.Run(() => Server.GetUpdates().Select(ToDto).ToList());

    public Task<List<WsusUpdateDto>> GetAllLocallyPublishedUpdates(string companyName) => Task.Run(() =>
        Server.GetUpdates().Where(u => u.CompanyTitles.Contains(companyName, StringComparer.OrdinalIgnoreCase)).Select(ToDto).ToList());

    private static WsusUpdateDto ToDto(IUpdate update)
    {
        SoftwareDistributionPackage sdp = ExportSdp(update);
        return new WsusUpdateDto
        {
            ID = update.Id.UpdateId,
            RevisionNumber = update.Id.RevisionNumber,
            Title = update.Title,
            Vendor = update.CompanyTitles.FirstOrDefault() ?? string.Empty,
            Product = update.ProductTitles.FirstOrDefault() ?? string.Empty,
            MoreInfoUrl = update.AdditionalInformationUrls.FirstOrDefault()?.ToString(),
            CreationDate = update.CreationDate,
            ArrivalDate = update.ArrivalDate,
            IsApproved = update.IsApproved,
            IsDeclined = update.IsDeclined,
            IsSuperseded = update.IsSuperseded,
            SupersededPackageIds = sdp.SupersededPackages.ToList(),
            ContentPaths = ContentPaths(update.Id.UpdateId),
            CveIds = sdp.CommonVulnerabilitiesIds.ToList(),
            State = update.GetState(),
            Classification = update.GetClassification(),
        };
    }

    /// <summary>Categories of the given company (its products) with their subscription state.</summary>
    public Task<List<UpdateCategoryDto>> GetWsusProducts(string categoryName) => Task.Run(() =>
    {
        IUpdateServer server = Server;
        var enabled = new HashSet<Guid>(server.GetSubscription().GetUpdateCategories().Select(c => c.Id));
        return server.GetUpdateCategories()
            .Where(c => c.Type == UpdateCategoryType.Product && string.Equals(c.GetParentUpdateCategory()?.Title, categoryName, StringComparison.OrdinalIgnoreCase))
            .Select(c => new UpdateCategoryDto { Id = c.Id, Title = c.Title, Description = c.Description, IsEnabled = enabled.Contains(c.Id) })
            .ToList();
    });

    public Task<string> GetLocalContentDirPath() => Task.Run(() => Server.GetConfiguration().LocalContentCachePath);

    public async Task<Dictionary<Guid, bool>> GetVELVERENCategorySelectionState()
    {
        List<UpdateCategoryDto> products = await GetWsusProducts(CompanyName).ConfigureAwait(false);
        return products.ToDictionary(p => p.Id, p => p.IsEnabled);
    }

    public Task<SoftwareDistributionPackage> GetSdpFromUpdate(Guid updateId, int revisionNumber) => Task.Run(() => ExportSdp(GetUpdate(updateId, revisionNumber)));

    private static SoftwareDistributionPackage ExportSdp(IUpdate update)
    {
        string file = Path.GetTempFileName();
        try
        {
            update.ExportPackageMetadata(file);
            return new SoftwareDistributionPackage(file);
        }
        finally
        {
            File.Delete(file);
        }
    }

    public async Task<WsusUpdateSdpData> GetUpdateSdpData(Guid updateId, int revisionNumber)
    {
        SoftwareDistributionPackage sdp = await GetSdpFromUpdate(updateId, revisionNumber).ConfigureAwait(false);
        InstallableItem item = sdp.InstallableItems.FirstOrDefault();
        return new WsusUpdateSdpData
        {
            Vendor = sdp.VendorName,
            ApplicabilityRules = new PackageApplicabilityDto
            {
                IsInstallableRule = item?.IsInstallableApplicabilityRule ?? string.Empty,
                IsInstalledRule = item?.IsInstalledApplicabilityRule ?? string.Empty,
            },
            SupportUrl = sdp.SupportUrl?.ToString(),
            SupersededPackageIds = sdp.SupersededPackages.ToList(),
            CveIds = sdp.CommonVulnerabilitiesIds.ToList(),
            ContentPaths = ContentPaths(updateId),
            CommandLine = (item as CommandLineItem)?.Arguments ?? (item as WindowsInstallerItem)?.InstallCommandLine ?? (item as WindowsInstallerPatchItem)?.InstallCommandLine,
            FileName = item?.OriginalSourceFile?.FileName,
            Digest = item?.OriginalSourceFile?.Digest,
        };
    }

    /// <summary>Without credentials the SQL login of the core settings is used.</summary>
    public Task<int> GetThirdPartyCategoryCount(WsusSqlCredentialDto wsusSqlCredentialDto) => Task.Run(() =>
    {
        var settings = _coreSettingsService.GetCoreSettings();
        SqlHelper sql = ConnectDatabase(wsusSqlCredentialDto?.Login ?? settings.SqlLogin, wsusSqlCredentialDto?.Password ?? settings.SqlPassword);
        try
        {
            return sql.GetThirdPartyCategoryCount();
        }
        finally
        {
            sql.Disconnect();
        }
    });

    private static SqlHelper ConnectDatabase(string login, string password)
    {
        IDatabaseConfiguration database = Server.GetDatabaseConfiguration();
        var sql = new SqlHelper(database.ServerName, database.DatabaseName);
        if (!sql.Connect(login, password))
        {
            throw new InvalidOperationException($"Unable to connect to the update server's database {database.DatabaseName} on {database.ServerName}.");
        }

        return sql;
    }

    public Task<int> GetTotalDeviceCount() => Task.Run(() => Server.GetComputerTargetCount());

    /// <summary>Package folders under the content folder that belong to no published update.</summary>
    public Task<List<string>> GetUnreferencedPackageFolders() => Task.Run(() =>
    {
        IUpdateServer server = Server;
        string packages = Path.Combine(server.GetConfiguration().LocalContentCachePath, "UpdateServicesPackages");
        if (!Directory.Exists(packages))
        {
            return new List<string>();
        }

        var published = new HashSet<Guid>(server.GetUpdates().Select(u => u.Id.UpdateId));
        return Directory.GetDirectories(packages)
            .Where(d => !Guid.TryParse(Path.GetFileName(d), out Guid id) || !published.Contains(id))
            .ToList();
    });

    public Task<WsusConfiguration> GetWsusConfiguration() => Task.Run(() =>
    {
        IUpdateServer server = Server;
        IDatabaseConfiguration database = server.GetDatabaseConfiguration();
        return new WsusConfiguration
        {
            ServerName = server.Name,
            Port = server.PortNumber,
            UseSSL = server.UseSecureConnection,
            WsusVersion = server.Version,
            IsUsingWindowsInternalDatabase = database.IsUsingWindowsInternalDatabase,
            UseExternalSql = !database.IsUsingWindowsInternalDatabase,
            DatabaseServerName = database.ServerName,
            DatabaseName = database.DatabaseName,
        };
    });

    public Task<bool> IsAdminProxyAvailable() => Task.Run(() =>
    {
        try
        {
            return Server != null;
        }
        catch (Exception)
        {
            return false;
        }
    });

    public Task<bool> IsConnected() => Task.Run(() =>
    {
        try
        {
            Server.GetConfiguration();
            return true;
        }
        catch (Exception)
        {
            return false;
        }
    });

    public Task ReSignUpdates(WsusUpdateDto wsusUpdateDto) => Task.Run(() =>
    {
        IUpdate update = GetUpdate(wsusUpdateDto.ID, wsusUpdateDto.RevisionNumber);
        string file = Path.GetTempFileName();
        try
        {
            update.ExportPackageMetadata(file);
            Server.GetPublisher(file).ResignPackage();
        }
        finally
        {
            File.Delete(file);
        }
    });

    /// <summary>Signs the CAB with the update server's signing certificate; the timestamp server is left out when timestamping is disabled.</summary>
    public Task<uint> SignCabExForPublishingWithTimeStamp(string cabFilePath, string timestampServerUrl, bool disableTimestamping = false, bool enforceTimestamping = false) =>
        Task.Run(() => WsusCabSigning.SignCabExForPublishingWithTimeStamp(cabFilePath, disableTimestamping ? null : timestampServerUrl));

    public Task PublishSignedPackage(string sdpFilePath, string signedCabFilePath, string packageDirectoryName) =>
        Task.Run(() => Server.GetPublisher(sdpFilePath).PublishSignedPackage(signedCabFilePath, packageDirectoryName));

    public Task RestartWsusService() => Task.Run(() =>
    {
        using (var service = new ServiceController("WsusService"))
        {
            if (service.Status != ServiceControllerStatus.Stopped)
            {
                service.Stop();
                service.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(2));
            }

            service.Start();
            service.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMinutes(2));
        }
    });

    /// <summary>
    /// Declines the superseded updates, deletes the declined ones and then the package folders that
    /// no update uses: (updates declined, updates deleted, bytes freed).
    /// </summary>
    public async Task<Tuple<int, int, long>> RunUpdateCleanup(bool deleteOnlyVELVERENUpdates)
    {
        IUpdateServer server = Server;
        List<IUpdate> updates = server.GetUpdates()
            .Where(u => !deleteOnlyVELVERENUpdates || u.CompanyTitles.Contains(CompanyName, StringComparer.OrdinalIgnoreCase))
            .ToList();

        int declined = 0;
        foreach (IUpdate update in updates.Where(u => u.IsSuperseded && !u.IsDeclined))
        {
            update.Decline();
            declined++;
        }

        int deleted = 0;
        foreach (IUpdate update in updates.Where(u => u.IsDeclined))
        {
            server.DeleteUpdate(update.Id.UpdateId);
            deleted++;
        }

        long freed = 0;
        foreach (string folder in await GetUnreferencedPackageFolders().ConfigureAwait(false))
        {
            freed += new DirectoryInfo(folder).GetFiles("*", SearchOption.AllDirectories).Sum(f => f.Length);
            Directory.Delete(folder, true);
        }

        return Tuple.Create(declined, deleted, freed);
    }

    public Task<bool> TestVELVERENCategoryExists() => Task.Run(() =>
        Server.GetUpdateCategories().Any(c => c.Type == UpdateCategoryType.Company && string.Equals(c.Title, CompanyName, StringComparison.OrdinalIgnoreCase)));

    public Task<bool> TestSqlConnection(WsusSqlConnectionTestRequestDto request) => Task.Run(() =>
    {
        try
        {
            ConnectDatabase(request.UseSystemAccount ? null : request.Login, request.UseSystemAccount ? null : request.Password).Disconnect();
            return true;
        }
        catch (InvalidOperationException)
        {
            return false;
        }
    });

    /// <summary>
    /// Takes the target's metadata onto the source package, publishes it as a metadata-only
    /// revision and returns the package as now published.
    /// </summary>
    public Task<SoftwareDistributionPackage> UpdateMetaData(SoftwareDistributionPackage sourceSdp, SoftwareDistributionPackage targetSdp) => Task.Run(() =>
    {
        targetSdp.PackageId = sourceSdp.PackageId;
        string file = Path.GetTempFileName();
        try
        {
            targetSdp.Save(file);
            Server.GetPublisher(file).MetadataOnlyPublishPackage();
        }
        finally
        {
            File.Delete(file);
        }

        IUpdate update = Server.GetUpdates().First(u => u.Id.UpdateId == sourceSdp.PackageId);
        return ExportSdp(update);
    });

    public Task<List<string>> GetContentPaths(Guid updateId, int revisionNumber) => Task.Run(() =>
    {
        GetUpdate(updateId, revisionNumber);
        return ContentPaths(updateId);
    });

    private static List<string> ContentPaths(Guid updateId)
    {
        string folder = Path.Combine(Server.GetConfiguration().LocalContentCachePath, "UpdateServicesPackages", updateId.ToString("D"));
        return Directory.Exists(folder) ? Directory.GetFiles(folder, "*", SearchOption.AllDirectories).ToList() : new List<string>();
    }

    /// <summary>The console's visibility is a flag in the update server's database.</summary>
    public Task ChangeUpdateVisibility(WsusUpdateDto wsusUpdateDto, WsusUpdateVisibilityLevel visibility) => Task.Run(() =>
    {
        var settings = _coreSettingsService.GetCoreSettings();
        SqlHelper sql = ConnectDatabase(settings.SqlLogin, settings.SqlPassword);
        try
        {
            var ids = new List<Guid> { wsusUpdateDto.ID };
            if (visibility == WsusUpdateVisibilityLevel.Show)
            {
                sql.ShowUpdatesInConsole(ids);
            }
            else
            {
                sql.HideUpdatesInConsole(ids);
            }
        }
        finally
        {
            sql.Disconnect();
        }
    });
}
