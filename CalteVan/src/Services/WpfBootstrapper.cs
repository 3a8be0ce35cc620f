/*
 * Runs one-time WPF setup. It creates and initialises an application object when none exists,
 * registers the UI behaviors, wires the message box resolver and then initialises the theme.
 */
using CalteVan.Behaviors;
using CalteVan.ViewModel;
using AlroRex.Factories;
using AlroRex.UI.Services;
using Microsoft.Extensions.DependencyInjection;
using System;

namespace CalteVan.Services
{
    /// <summary>
    /// The default implementation of <see cref="IWpfBootstrapper"/>: creates the WPF application
    /// when needed, registers the WPF behaviors and initializes the theme once per process.
    /// </summary>
    public sealed class WpfBootstrapper : IWpfBootstrapper
    {
        /// <summary>
        /// The field is static, so the guard is shared by every instance and the setup runs at most
        /// once per process after it completes.
        /// </summary>
        private static bool _initialized;

        private readonly IThemeService _themeService;
        private readonly ILoggerFactory? _loggerFactory;
        private readonly IServiceProvider? _serviceProvider;

        public WpfBootstrapper(
            IThemeService themeService,
            ILoggerFactory? loggerFactory = null,
            IServiceProvider? serviceProvider = null)
        {
            _themeService = themeService;
            _loggerFactory = loggerFactory;
            _serviceProvider = serviceProvider;
        }

        public void EnsureInitialized()
        {
            if (_initialized)
            {
                return;
            }

            if (System.Windows.Application.Current == null)
            {
                // OnExplicitShutdown keeps the created application running until Shutdown is
                // called, rather than ending when its windows close.
                var wpfApp = new WpfApp { ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown };
                wpfApp.InitializeComponent();
            }

            EmptyToolTipSuppressor.Register(_loggerFactory);
            DialogCloser.Register(_loggerFactory);
            DefaultFocusVisual.Register(_loggerFactory);
            HyperlinkToolTipPlacement.Register();
            ContextMenuZoom.Register();
            AccessKeyModifierGuard.Register();

            if (_serviceProvider != null)
            {
                // The lambda defers resolving the dialog service until the message box service
                // asks for it.
                AccessibleMessageBoxService.SetResolver(
                    () => _serviceProvider.GetService<IMessageDialogService>());
            }

            _themeService?.Initialize();

            // The flag is set only at the end, so if any step above throws, the next call runs the
            // whole sequence again.
            _initialized = true;
        }
    }
}
