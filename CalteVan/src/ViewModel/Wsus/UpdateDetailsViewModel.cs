using AlroRex.Factories;
using CalteVan.UIResources;
using CalteVan.Wrapper.Wsus;
using TordeNia.Wsus;
using velveren.Logger.Extensions;
using System;
using System.Diagnostics;
using System.Text;
using System.Windows.Input;

namespace CalteVan.ViewModel.Wsus
{
    /// <summary>
    /// The details of one published WSUS update; its links open the state documentation, the
    /// update's information and support pages and the installer's hash on the malware scan site.
    /// </summary>
    public class UpdateDetailsViewModel : ViewModelBase
    {
        private const string UpdateStateDocumentationUrl = "https://docs.microsoft.com/en-us/previous-versions/windows/desktop/bb313592%28v%3dvs.85%29";

        public UpdateDetailsViewModel(WsusUpdateDto update, ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            Update = new WsusUpdateDetailsWrapper(update ?? throw new ArgumentNullException(nameof(update)));
            Title = "Update Details";
            CloseCommand = new DelegateCommand(() => DialogResult = true);
            OpenStateDocumentationCommand = new DelegateCommand(() => OpenUrl(UpdateStateDocumentationUrl));
            OpenMoreInfoCommand = new DelegateCommand(() => OpenUrl(Update.MoreInfoUrl), () => Update.HasMoreInfoUrl);
            OpenSupportCommand = new DelegateCommand(() => OpenUrl(Update.SupportUrl), () => Update.HasSupportUrl);
            OpenDigestCommand = new DelegateCommand(() => OpenUrl(GetDigestScanUrl(Update.Digest)), () => Update.HasDigest);
        }

        public WsusUpdateDetailsWrapper Update { get; }

        public ICommand CloseCommand { get; }
        public ICommand OpenStateDocumentationCommand { get; }
        public ICommand OpenMoreInfoCommand { get; }
        public ICommand OpenSupportCommand { get; }
        public ICommand OpenDigestCommand { get; }

        /// <summary>
        /// The scan site's page of the file: the Base64 digest as lowercase hex (bytes 0, 1, 255 give
        /// "0001ff").
        /// </summary>
        public static string GetDigestScanUrl(string base64Digest)
        {
            var builder = new StringBuilder();
            foreach (byte b in Convert.FromBase64String(base64Digest))
            {
                builder.Append(b.ToString("x2"));
            }

            return string.Format("https://www.virustotal.com/gui/file/{0}/details", builder);
        }

        private void OpenUrl(string url)
        {
            try
            {
                Process.Start(new ProcessStartInfo(url) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                _uiLogger?.LogWarning("Could not open " + url + ": " + ex.Message);
            }
        }
    }
}
