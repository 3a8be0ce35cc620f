/*
 * Sends service control and query requests under the "api/service" route. Each method builds a
 * URI, and usually a body, and hands a request delegate to the inherited ExecuteRequest, which
 * returns the typed result. Actions that return nothing use object as the result type and ignore
 * it. The settings export goes through ExecuteRequestToFile instead, which writes the response to
 * a path.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using TallaLin.Interfaces;
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client
{
    public class ServiceActionClient : BaseApiClient, IServiceActionClient
    {
        public ServiceActionClient(HttpClient httpClient, IRegistry registry, ILoggerFactory loggerFactory)
            : base(httpClient, "api/service", registry, loggerFactory)
        {
        }

        /// <summary>
        /// The heartbeat is a GET whose body is read as a ServiceStatusDto.
        /// </summary>
        public async Task<ServiceStatusDto> GetHeartbeatAsync()
        {
            return await ExecuteRequest<ServiceStatusDto>(_httpClient.GetAsync, $"{_baseRoute}/heartbeat").ConfigureAwait(false);
        }

        public async Task RunAsync(bool selectiveSync)
        {
            // bool.ToString gives "True" or "False", so the query reads selectiveSync=True or
            // selectiveSync=False.
            await ExecuteRequest<object>(
                    uri => _httpClient.PostAsync(uri, null), $"{_baseRoute}/run?selectiveSync=" + Uri.EscapeDataString(selectiveSync.ToString()))
                .ConfigureAwait(false);
        }

        public async Task RunScheduleAsync(Guid scheduleId)
        {
            // A scheduled run always sends selectiveSync=False. The "D" format writes the id as 32
            // hex digits with hyphens.
            await ExecuteRequest<object>(
                    uri => _httpClient.PostAsync(uri, null), $"{_baseRoute}/run?selectiveSync=False&scheduleId={scheduleId:D}")
                .ConfigureAwait(false);
        }

        /// <summary>
        /// This POST and the reload and restart posts below send no body and expect no result.
        /// </summary>
        public async Task PublishCvePatchesAsync()
        {
            await ExecuteRequest<object>(
                    uri => _httpClient.PostAsync(uri, null), $"{_baseRoute}/publishcve")
                .ConfigureAwait(false);

        }

        public async Task ReloadSettings()
        {
            await ExecuteRequest<object>(
                    uri => _httpClient.PostAsync(uri, null), $"{_baseRoute}/reloadsettings")
                .ConfigureAwait(false);
        }

        public async Task RestartServiceAsync()
        {
            await ExecuteRequest<object>(
                    uri => _httpClient.PostAsync(uri, null), $"{_baseRoute}/restart")
                .ConfigureAwait(false);
        }

        public async Task SetRegistryValueAsync(string name, string value)
        {
            // The anonymous object is serialized as {"name":...,"value":...}, so the property
            // names on the wire follow these parameter names.
            var content = new StringContent(
                Newtonsoft.Json.JsonConvert.SerializeObject(new { name, value }),
                Encoding.UTF8,
                "application/json");

            await ExecuteRequest<object>(
                    uri => _httpClient.PostAsync(uri, content),
                    $"{_baseRoute}/registryvalue")
                .ConfigureAwait(false);
        }

        public async Task DeleteRegistryValueAsync(string name)
        {
            // Deletion uses a POST to a separate delete route with a body that holds only the
            // name.
            var content = new StringContent(
                Newtonsoft.Json.JsonConvert.SerializeObject(new { name }),
                Encoding.UTF8,
                "application/json");

            await ExecuteRequest<object>(
                    uri => _httpClient.PostAsync(uri, content),
                    $"{_baseRoute}/registryvalue/delete")
                .ConfigureAwait(false);
        }

        public async Task<bool> DirectoryExistsAsync(string path)
        {
            // A null path is sent as an empty value, and other paths are escaped so separators and
            // spaces survive the query string.
            return await ExecuteRequest<bool>(
                uri => _httpClient.GetAsync(uri),
                $"{_baseRoute}/directoryexists?path=" + Uri.EscapeDataString(path ?? string.Empty))
                .ConfigureAwait(false);
        }

        public async Task<string> GetServiceLogPathAsync()
        {
            // The log path and install path calls below both read their response body as a single
            // string.
            return await ExecuteRequest<string>(
                uri => _httpClient.GetAsync(uri),
                $"{_baseRoute}/logpath")
                .ConfigureAwait(false);
        }

        public async Task<string> GetServiceInstallPathAsync()
        {
            return await ExecuteRequest<string>(
                uri => _httpClient.GetAsync(uri),
                $"{_baseRoute}/installpath")
                .ConfigureAwait(false);
        }

        public async Task<bool> GetArmSupportEnabledAsync()
        {
            // Asks the service whether ARM support is enabled and reads the answer as a bool.
            return await ExecuteRequest<bool>(
                uri => _httpClient.GetAsync(uri),
                $"{_baseRoute}/armsupport")
                .ConfigureAwait(false);
        }

        public async Task<bool> DownloadSettingsExportAsync(string destinationPath)
        {
            // ResponseHeadersRead hands the response back once the headers arrive, so the export
            // body isn't buffered in memory before ExecuteRequestToFile writes it. The last
            // argument describes the operation.
            return await ExecuteRequestToFile(
                (uri, ct) => _httpClient.GetAsync(uri, HttpCompletionOption.ResponseHeadersRead, ct),
                $"{_baseRoute}/exportsettings",
                destinationPath,
                "downloading the settings export cabinet")
                .ConfigureAwait(false);
        }
    }
}
