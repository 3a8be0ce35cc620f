using System;

namespace velveren.usage.common
{
    /// <summary>
    /// Ingest URLs of the public usage service.
    /// </summary>
    public static class UsageEndpoints
    {
        public static Uri PublicDevelopment { get; } = new Uri( "https://us-dev.velveren.example/api/usage" );

        /// <summary>The ingest URL on a public host, for example https://host/api/usage.</summary>
        public static Uri Public( string host ) => new UriBuilder( Uri.UriSchemeHttps, host ) { Path = "/api/usage" }.Uri;
    }
}
