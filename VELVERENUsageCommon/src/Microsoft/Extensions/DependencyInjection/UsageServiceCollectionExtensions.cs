/*
 * Registers the telemetry client with dependency injection. The options are validated right away,
 * so a bad configuration throws during registration rather than when the first event is sent. The
 * validated timeout is applied to the named HttpClient "velveren.usage". The IUsageClient
 * singleton is built lazily and takes the client factory and an optional logger from the
 * container.
 */
using System;
using System.Net.Http;
using velveren.usage.common;
using Microsoft.Extensions.DependencyInjection.Extensions;

namespace Microsoft.Extensions.DependencyInjection;

public static class UsageServiceCollectionExtensions
{
    public static IServiceCollection AddVelverenUsage( this IServiceCollection services, Action<UsageOptions> configure )
    {
        if ( services == null )
        {
            throw new ArgumentNullException( nameof( services ) );
        }
        if ( configure == null )
        {
            throw new ArgumentNullException( nameof( configure ) );
        }

        // The caller's delegate fills a fresh options object, and Validate must run after it so
        // that the checks see the final values.
        var options = new UsageOptions();
        configure( options );
        var validated = options.Validate();

        services.AddHttpClient( "velveren.usage", client =>
        {
            client.Timeout = validated.Timeout;
        } );

        // TryAddSingleton leaves any IUsageClient that is already registered in place, so only the
        // first registration's factory is used. GetService returns null for the logger when
        // logging is not registered.
        services.TryAddSingleton<IUsageClient>( provider => new UsageClient(
            options,
            provider.GetRequiredService<IHttpClientFactory>(),
            provider.GetService<Microsoft.Extensions.Logging.ILogger<UsageClient>>() ) );

        return services;
    }

    /// <summary>Convenience overload for the common minimal setup.</summary>
    public static IServiceCollection AddVelverenUsage(
        this IServiceCollection services,
        int productId,
        string telemetryKey,
        string callerId,
        Uri endpoint,
        Action<UsageOptions>? configure = null )
    {
        // The four required values are assigned first and the optional delegate runs afterwards,
        // so the delegate can still override any of them.
        return services.AddVelverenUsage( options =>
        {
            options.ProductId = productId;
            options.TelemetryKey = telemetryKey;
            options.CallerId = callerId;
            options.Endpoint = endpoint;
            configure?.Invoke( options );
        } );
    }
}
