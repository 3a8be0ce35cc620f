using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Diagnostics
{
    /// <summary>
    /// No-op hosted service used to degrade gracefully when one hosted service cannot be
    /// constructed, so the rest of the service still starts.
    /// </summary>
    internal sealed class NoOpHostedService : IHostedService
    {
        public Task StartAsync(CancellationToken cancellationToken) => Task.CompletedTask;

        public Task StopAsync(CancellationToken cancellationToken) => Task.CompletedTask;
    }

    /// <summary>
    /// Wraps a hosted service so the time spent inside its StartAsync is recorded as
    /// <c>HostedService.StartAsync &lt;type&gt;</c> (for services with synchronous
    /// pre-first-await work, that includes their blocking work).
    /// </summary>
    internal sealed class TimedHostedService : IHostedService
    {
        private readonly IHostedService _inner;
        private readonly string _name;
        private readonly VelverenLogger _logger;

        internal TimedHostedService(IHostedService inner, string name, VelverenLogger logger)
        {
            _inner = inner ?? throw new ArgumentNullException(nameof(inner));
            _name = name;
            _logger = logger;
        }

        internal IHostedService Inner => _inner;

        public async Task StartAsync(CancellationToken cancellationToken)
        {
            Stopwatch stopwatch = Stopwatch.StartNew();

            try
            {
                // Only the task returned by the inner StartAsync is awaited, so work the service
                // does after that task completes is not timed.
                await _inner.StartAsync(cancellationToken).ConfigureAwait(false);
            }
            finally
            {
                // Runs in finally so a failing StartAsync is still recorded before its exception
                // propagates.
                stopwatch.Stop();
                StartupTimer.Record(_logger, $"HostedService.StartAsync {_name}", stopwatch.ElapsedMilliseconds);
            }
        }

        /// <summary>
        /// Stop is passed straight through and is not timed.
        /// </summary>
        public Task StopAsync(CancellationToken cancellationToken) => _inner.StopAsync(cancellationToken);
    }

    /// <summary>
    /// Extensions for timing hosted-service startup phases during service start.
    /// </summary>
    public static class HostedServiceTimingExtensions
    {
        /// <summary>
        /// Replaces every registered hosted service with a factory that resolves the original
        /// instance and times its construction (recorded as <c>HostedService.Construct &lt;type&gt;</c>).
        /// Services other than <see cref="BackgroundService"/> are wrapped so StartAsync is timed
        /// separately. A service whose construction fails is replaced with a no-op service and its
        /// exception is logged, so one broken service cannot abort the rest of startup.
        /// </summary>
        public static IServiceCollection AddHostedServiceStartupTiming(this IServiceCollection services)
        {
            if (services == null)
            {
                throw new ArgumentNullException(nameof(services));
            }

            // Copied into a list first because the loop below replaces entries and BuildResolver
            // appends new ones, which would break a live enumeration.
            var hostedDescriptors = services
                .Where(d => d.ServiceType == typeof(IHostedService))
                .ToList();

            foreach (ServiceDescriptor original in hostedDescriptors)
            {
                // Looks up the current position so the replacement keeps the original registration
                // order.
                int index = services.IndexOf(original);

                if (index < 0)
                {
                    // Skips a descriptor that is no longer in the collection.
                    continue;
                }

                Func<IServiceProvider, IHostedService> resolver = BuildResolver(services, original);

                if (resolver == null)
                {
                    // A descriptor with no instance, factory or type is left as registered.
                    continue;
                }

                // Keeps the original lifetime, so a singleton hosted service is still built once.
                services[index] = new ServiceDescriptor(
                    typeof(IHostedService),
                    sp => CreateTimed(sp, resolver),
                    original.Lifetime);
            }

            return services;
        }

        private static Func<IServiceProvider, IHostedService> BuildResolver(
            IServiceCollection services,
            ServiceDescriptor original)
        {
            if (original.ImplementationInstance is IHostedService instance)
            {
                return _ => instance;
            }

            if (original.ImplementationFactory != null)
            {
                // A factory result that is not an IHostedService becomes null, and CreateTimed
                // then returns null for it.
                return sp => original.ImplementationFactory(sp) as IHostedService;
            }

            if (original.ImplementationType != null)
            {
                Type implementationType = original.ImplementationType;
                // Registers the concrete type under itself so the container can still build it;
                // the IHostedService slot now holds the timing factory, and resolving it there
                // would call that factory again.
                services.Add(new ServiceDescriptor(implementationType, implementationType, original.Lifetime));
                return sp => sp.GetRequiredService(implementationType) as IHostedService;
            }

            return null;
        }

        private static IHostedService CreateTimed(IServiceProvider serviceProvider, Func<IServiceProvider, IHostedService> resolver)
        {
            // The logger may be null; timing is still recorded, only the log lines are skipped.
            VelverenLogger logger = StartupTimer.TryCreateLogger(serviceProvider.GetService<ILoggerFactory>());
            Stopwatch stopwatch = Stopwatch.StartNew();
            IHostedService created;

            try
            {
                created = resolver(serviceProvider);
            }
            catch (Exception ex)
            {
                // The exception is logged and swallowed so the remaining hosted services can still
                // be constructed and started.
                logger?.LogException("while constructing a hosted service during startup; skipping it so the rest of the service (including the Config API) can still start", ex);

                return new NoOpHostedService();
            }
            finally
            {
                // The stopwatch also stops on the failure path, but only a successful construction
                // is recorded.
                stopwatch.Stop();
            }

            if (created == null)
            {
                // Null is handed back to the container unchanged and is not timed.
                return null;
            }

            string name = created.GetType().Name;
            StartupTimer.Record(logger, $"HostedService.Construct {name}", stopwatch.ElapsedMilliseconds);

            // BackgroundService instances are returned unwrapped; everything else gets the timing wrapper.
            return created is BackgroundService ? created : new TimedHostedService(created, name, logger);
        }
    }
}
