using Microsoft.Extensions.DependencyInjection;
using AlroRex.Factories.Interfaces;
using CalteVan.ViewModel.ProductTree;
using System;

namespace CalteVan
{
    /// <summary>
    /// The factory is responsible for creating <see cref="AdvancedFilterPaneViewModel"/> instances.
    /// </summary>
    public class AdvancedFilterPaneViewModelFactory : IFactory<AdvancedFilterPaneViewModel>
    {
        /// <summary>
        /// Service provider for dependency injection.
        /// </summary>
        private readonly IServiceProvider _services;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="serviceProvider">The service provider implementation.</param>
        public AdvancedFilterPaneViewModelFactory(IServiceProvider serviceProvider)
        {
            // Fails at construction rather than on the first CreateInstance call.
            _services = serviceProvider ?? throw new ArgumentNullException(nameof(serviceProvider));
        }

        /// <summary>
        /// Create the instance of <see cref="AdvancedFilterPaneViewModel"/> from the service provider.
        /// </summary>
        public AdvancedFilterPaneViewModel CreateInstance()
        {
            // Throws if AdvancedFilterPaneViewModel is not registered; its lifetime follows that
            // registration.
            return _services.GetRequiredService<AdvancedFilterPaneViewModel>();
        }
    }
}
