/*
 * Declares the HTTP gateway for Intune and Azure calls. It holds properties for a secret, for a
 * certificate thumbprint with its store name, and for a certificate object, and it exposes the
 * current token and its expiry. It offers GET, POST, PATCH, PUT, DELETE, batch and download
 * operations, several of them in both blocking and Task-returning forms.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Security.Cryptography.X509Certificates;

namespace AlroRex.Intune.Interfaces
{
    public interface IIntuneProxy
    {
        string ApplicationId { get; set; }
        string ApplicationSecret { get; set; }
        string ApplicationCertificateThumbprint { get; set; }
        string ApplicationCertificateStoreName { get; set; }
        X509Certificate2 ApplicationCertificate { get; set; }
        string AuthenticationUrl { get; }
        DateTime AuthHeaderExpirationDate { get; set; }
        string Authority { get; }
        string JsonWebToken { get; }
        IWebProxy WebProxy { get; }
        string IntuneTenantId { get; }

        Task DeleteFromIntuneAsync(string url);

        Task<IEnumerable<string>> GetGrantedPermissionsAsync();

        /// <summary>
        /// Default argument values bind at the call site from the declared type, so calls through
        /// this interface get ConsistencyLevel.Default and no lightweight retry, whatever defaults
        /// the class declares.
        /// </summary>
        Task<string> GetFromIntuneAsync(string url, IntuneProxy.ConsistencyLevel level = IntuneProxy.ConsistencyLevel.Default, bool lightweightRetry = false);

        string PostBatchToAzure(string batch);
        Task<string> PostBatchToAzureAsync(StringContent batch);

        Task<HttpResponseMessage> PatchToIntuneAsync(string url, string body);
        HttpResponseMessage PatchToIntune(string url, string body);

        /// <summary>
        /// The async post returns the full response, while the blocking PostToIntune returns only a
        /// string.
        /// </summary>
        Task<HttpResponseMessage> PostToIntuneAsync(string url, string body);
        string PostToIntune(string url, string body);

        void DownloadFromAzure(string url, string path);
        Task DownloadFile(string url, string path, System.Threading.CancellationToken ct);

        HttpResponseMessage PutToAzure(string url, string body);
        Task<HttpResponseMessage> PutToAzureAsync(string url, string body);
    }
}
