/*
 * Wraps the certificate endpoints of a configuration API as typed async calls over one shared
 * HttpClient. Each method builds a route by appending a fixed suffix to _baseRoute and, where
 * needed, wraps its arguments in a request DTO. It then hands an HTTP-sending lambda and the route
 * to ExecuteRequest in the base class, which supplies the uri and returns the typed result.
 * Listing calls and the wsus lookup use GET, while thumbprint queries, imports and creation use
 * POST. Export alone serializes its own body and parses the response itself through
 * ExecuteRequestWithResponse.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using TallaLin.Interfaces;
using AlroRex.Factories;

namespace AlroRex.ConfigApi.Client
{
    public class CertificateClient : BaseApiClient, ICertificateClient
    {
        /// <summary>
        /// The fixed string "api/certificate" is handed to the base constructor together with the
        /// shared client, registry and logger factory, and every route below is built from
        /// _baseRoute.
        /// </summary>
        public CertificateClient(
            HttpClient httpClient,
            IRegistry registry,
            ILoggerFactory loggerFactory)
            : base(httpClient, "api/certificate", registry, loggerFactory)
        {
        }

        /// <summary>
        /// The lambda receives its uri from ExecuteRequest rather than using apiRoute directly, and
        /// ConfigureAwait(false) keeps continuations off any captured synchronization context.
        /// </summary>
        public async Task<List<CertificateDto>> GetAllCertificatesAsync()
        {
            var apiRoute = $"{_baseRoute}/all";
            return await ExecuteRequest<List<CertificateDto>>(
                async (uri) => await _httpClient.GetAsync(uri).ConfigureAwait(false),
                apiRoute).ConfigureAwait(false);
        }

        public async Task<List<CertificateDto>> GetCodeSigningCertificatesAsync()
        {
            var apiRoute = $"{_baseRoute}/codesigning";
            return await ExecuteRequest<List<CertificateDto>>(
                async (uri) => await _httpClient.GetAsync(uri).ConfigureAwait(false),
                apiRoute).ConfigureAwait(false);
        }

        /// <summary>
        /// A null storeName becomes "My", so GetCertificateAsync("ab12") posts Thumbprint "ab12"
        /// with StoreName "My"; the thumbprint itself is sent as given, without any check.
        /// </summary>
        public async Task<CertificateDto> GetCertificateAsync(string thumbprint, string storeName = null)
        {
            var apiRoute = $"{_baseRoute}/get";
            var request = new CertificateRequestDto
            {
                Thumbprint = thumbprint,
                StoreName = storeName ?? "My"
            };

            return await ExecuteRequest<CertificateDto>(
                async (uri) => await _httpClient.PostAsJsonAsync(uri, request).ConfigureAwait(false),
                apiRoute).ConfigureAwait(false);
        }

        /// <summary>
        /// Same request shape and store default as GetCertificateAsync; only the route suffix and
        /// the result type differ.
        /// </summary>
        public async Task<CertificateWithValidationDto> GetCertificateWithValidationAsync(string thumbprint, string storeName = null)
        {
            var apiRoute = $"{_baseRoute}/getwithvalidation";
            var request = new CertificateRequestDto
            {
                Thumbprint = thumbprint,
                StoreName = storeName ?? "My"
            };

            return await ExecuteRequest<CertificateWithValidationDto>(
                async (uri) => await _httpClient.PostAsJsonAsync(uri, request).ConfigureAwait(false),
                apiRoute).ConfigureAwait(false);
        }

        public async Task<CertificateValidationResultDto> ValidateCertificateAsync(string thumbprint, string storeName = null)
        {
            var apiRoute = $"{_baseRoute}/validate";
            var request = new CertificateRequestDto
            {
                Thumbprint = thumbprint,
                StoreName = storeName ?? "My"
            };

            return await ExecuteRequest<CertificateValidationResultDto>(
                async (uri) => await _httpClient.PostAsJsonAsync(uri, request).ConfigureAwait(false),
                apiRoute).ConfigureAwait(false);
        }

        /// <summary>
        /// Takes no arguments, so a plain GET to the wsus suffix is enough.
        /// </summary>
        public async Task<CertificateWithValidationDto> GetWsusCodeSigningCertificateAsync()
        {
            var apiRoute = $"{_baseRoute}/wsus";
            return await ExecuteRequest<CertificateWithValidationDto>(
                async (uri) => await _httpClient.GetAsync(uri).ConfigureAwait(false),
                apiRoute).ConfigureAwait(false);
        }

        /// <summary>
        /// The PFX content, password and file name are forwarded unchanged in the JSON body, so the
        /// password travels inside the request.
        /// </summary>
        public async Task<CertificateImportResultDto> ImportCertificateIntoWsusAsync(string pfxFileContent, string password, string fileName)
        {
            var apiRoute = $"{_baseRoute}/import";
            var request = new CertificateImportRequestDto
            {
                PfxFileContent = pfxFileContent,
                Password = password,
                FileName = fileName
            };

            return await ExecuteRequest<CertificateImportResultDto>(
                async (uri) => await _httpClient.PostAsJsonAsync(uri, request).ConfigureAwait(false),
                apiRoute).ConfigureAwait(false);
        }

        /// <summary>
        /// Lifetime and key length are passed through as given, and no range is checked here.
        /// </summary>
        public async Task<CertificateImportResultDto> CreateSelfSignedCertificateAsync(string subject, string friendlyName, int lifetimeInYears, int keyLength)
        {
            var apiRoute = $"{_baseRoute}/createselfsigned";
            var request = new CreateSelfSignedCertificateRequestDto
            {
                Subject = subject,
                FriendlyName = friendlyName,
                LifetimeInYears = lifetimeInYears,
                KeyLength = keyLength
            };

            return await ExecuteRequest<CertificateImportResultDto>(
                async (uri) => await _httpClient.PostAsJsonAsync(uri, request).ConfigureAwait(false),
                apiRoute).ConfigureAwait(false);
        }

        /// <summary>
        /// PostAsync is called with null content, so this request carries no body.
        /// </summary>
        public async Task<CertificateImportResultDto> CreateDefaultWsusCertificateAsync()
        {
            var apiRoute = $"{_baseRoute}/createdefault";
            return await ExecuteRequest<CertificateImportResultDto>(
                async (uri) => await _httpClient.PostAsync(uri, null).ConfigureAwait(false),
                apiRoute).ConfigureAwait(false);
        }

        /// <summary>
        /// Unlike the other methods, the body is serialized with Newtonsoft.Json into a UTF-8
        /// StringContent up front, and the sending lambda passes the cancellation token supplied by
        /// ExecuteRequestWithResponse on to PostAsync.
        /// </summary>
        public async Task<CertificateExportResultDto> ExportCertificateAsync(CertificateExportRequestDto request)
        {
            var jsonContent = Newtonsoft.Json.JsonConvert.SerializeObject(request);
            var content = new StringContent(jsonContent, System.Text.Encoding.UTF8, "application/json");
            
            return await ExecuteRequestWithResponse<CertificateExportResultDto>(
                (uri, ct) => _httpClient.PostAsync(uri, content, ct),
                async (response, ct) =>
                {
                    // The body is read as a string first so it can be parsed into the DTO whatever
                    // the status code turns out to be.
                    var responseString = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    CertificateExportResultDto result;
                    try
                    {
                        result = Newtonsoft.Json.JsonConvert.DeserializeObject<CertificateExportResultDto>(responseString);
                    }
                    catch (Newtonsoft.Json.JsonException) when (!response.IsSuccessStatusCode)
                    {
                        result = null;
                    }
                    if (response.IsSuccessStatusCode)
                    {
                        return result;
                    }
                    // A failed export still deserializes the body first, so a server-sent error
                    // DTO is returned as is; only an empty, null or unparseable body falls back to a generic
                    // failure carrying the status code.
                    return result ?? new CertificateExportResultDto { Success = false, ErrorMessage = $"Export failed with status code: {response.StatusCode}"};
                },
                $"{_baseRoute}/export").ConfigureAwait(false);
        }
    }
}
