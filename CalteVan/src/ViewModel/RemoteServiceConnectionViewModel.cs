using AlroRex.Factories;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using System;
using System.Windows.Input;
using TallaLin.Interfaces;
using TordeNia;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Backs the Remote Service Connection Setup window: the FQDN, port and certificate of a remote
    /// publishing service's Config API (<see cref="RemoteConnectionSettings"/>, which the Config API
    /// clients and the settings program's probe read) and the proxy to reach it through
    /// (<see cref="IRemoteUiProxyStore"/>).
    /// </summary>
    public class RemoteServiceConnectionViewModel : ViewModelBase
    {
        private readonly IRegistry _registry;
        private readonly IRemoteUiProxyStore _remoteUiProxyStore;

        private string _hostname;
        private int _port;
        private string _certThumbprint;
        private string _certData;
        private ProxyMethods _proxyMethod;
        private string _proxyUrl;
        private int _proxyPort;
        private string _proxyLogin;
        private string _proxyPassword;

        public RemoteServiceConnectionViewModel(IRegistry registry, IMessageDialogService messageDialogService, IRemoteUiProxyStore remoteUiProxyStore, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _registry = registry ?? throw new ArgumentNullException(nameof(registry));
            _remoteUiProxyStore = remoteUiProxyStore ?? throw new ArgumentNullException(nameof(remoteUiProxyStore));
            MessageDialogService = messageDialogService;
            Title = "Remote Service Connection Setup";

            _hostname = RemoteConnectionSettings.GetHostname(registry);
            _port = RemoteConnectionSettings.GetPort(registry);
            _certThumbprint = RemoteConnectionSettings.GetCertThumbprint(registry);
            _certData = RemoteConnectionSettings.GetCertData(registry);

            RemoteUiProxyConfiguration proxy = remoteUiProxyStore.Get();
            _proxyMethod = proxy.ProxyMethod;
            _proxyUrl = proxy.ProxyUrl;
            _proxyPort = proxy.ProxyPort;
            _proxyLogin = proxy.ProxyLogin;
            _proxyPassword = proxy.ProxyPassword;

            SaveCommand = new DelegateCommand(Save);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        public string Hostname { get => _hostname; set => SetProperty(ref _hostname, value); }

        public int Port { get => _port; set => SetProperty(ref _port, value); }

        public string CertThumbprint { get => _certThumbprint; set => SetProperty(ref _certThumbprint, value); }

        public string CertData { get => _certData; set => SetProperty(ref _certData, value); }

        public ProxyMethods ProxyMethod { get => _proxyMethod; set => SetProperty(ref _proxyMethod, value); }

        public string ProxyUrl { get => _proxyUrl; set => SetProperty(ref _proxyUrl, value); }

        public int ProxyPort { get => _proxyPort; set => SetProperty(ref _proxyPort, value); }

        public string ProxyLogin { get => _proxyLogin; set => SetProperty(ref _proxyLogin, value); }

        public string ProxyPassword { get => _proxyPassword; set => SetProperty(ref _proxyPassword, value); }

        public ICommand SaveCommand { get; }

        public ICommand CancelCommand { get; }

        /// <summary>
        /// Saves the connection and the proxy and closes the window; a missing FQDN or a port
        /// outside 1-65535 is reported and nothing is saved.
        /// </summary>
        internal void Save()
        {
            if (string.IsNullOrWhiteSpace(Hostname) || Port < 1 || Port > 65535)
            {
                MessageDialogService?.ShowError("Enter the FQDN of the server that runs the RallaTix Publishing Service and its Config API port (1-65535).", Title);
                return;
            }

            try
            {
                RemoteConnectionSettings.Save(_registry, Hostname.Trim(), Port, CertThumbprint?.Trim(), CertData);
                _remoteUiProxyStore.Save(new RemoteUiProxyConfiguration
                {
                    ProxyMethod = ProxyMethod,
                    ProxyUrl = ProxyUrl,
                    ProxyPort = ProxyPort,
                    ProxyLogin = ProxyLogin,
                    ProxyPassword = ProxyPassword
                });
                DialogResult = true;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while saving the remote service connection", ex);
                MessageDialogService?.ShowError("The remote connection could not be saved: " + ex.Message, Title);
            }
        }
    }
}
