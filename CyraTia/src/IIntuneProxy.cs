/*
 * Declares the HTTP-facing contract used to reach a remote service. It has credential settings (an
 * id, a secret, and a certificate or its thumbprint and store name), read-only authentication
 * details and a web proxy. Its methods take a URL string to get, post, patch, put, delete or
 * download. Most operations come in blocking and task-returning forms, and the authorization
 * header has get and renew methods in both forms.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Security.Claims;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;

namespace CyraTia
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

        void DeleteFromIntune(string url);
        void GetAuthorizationHeader();
        IEnumerable<Claim> GetGrantedPermissions(string jsonWebToken);
        /// <summary>
        /// The consistency level is the enum nested in the IntuneProxy class and defaults to its
        /// Default member; the async overload has no such parameter.
        /// </summary>
        string GetFromIntune(string url, IntuneProxy.ConsistencyLevel level = CyraTia.IntuneProxy.ConsistencyLevel.Default);
        Task<string> GetFromIntuneAsync(string url);
        string PostBatchToAzure(string batch);
        Task<string> PostBatchToAzureAsync(StringContent batch);
        Task<HttpResponseMessage> PatchToIntuneAsync(string url, string body);
        HttpResponseMessage PatchToIntune(string url, string body);
        Task<HttpResponseMessage> PostToIntuneAsync(string url, string body);
        string Post(string url, string body);
        void RenewAuthorizationHeader();
        Task RenewAuthorizationHeaderAsync();
        void DownloadFromAzure(string url, string path);
        Task DownloadFile(string url, string path, CancellationToken ct);
        /// <summary>
        /// This overload also takes one extra header name and value, while the overload below takes
        /// only the URL and body.
        /// </summary>
        HttpResponseMessage PutToAzure(string url, string headerKey, string headerValue, string body);
        HttpResponseMessage PutToAzure(string url, string body);
        Task GetAuthorizationHeaderAsync();
    }
}
