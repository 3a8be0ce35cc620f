using AlroRex.Factories;
using velveren.Logger.Extensions;
using System;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using CalteVan.ViewModel;

namespace CalteVan.Services
{
    /// <summary>
    /// Service for submitting user feedback via Power Automate flow
    /// </summary>
    public class FeedbackService : ViewModelBase, IFeedbackService
    {
        #region Private Fields

        /// <summary>
        /// One static client is shared by every FeedbackService instance, so sockets are reused
        /// across submissions. A timeout surfaces as a cancellation-type exception.
        /// </summary>
        private static readonly HttpClient _httpClient = new HttpClient
        {
            Timeout = TimeSpan.FromSeconds(120) // Allow time for large file uploads
        };

        // Power Automate flow HTTP endpoint URL
        private const string FlowUrl = "https://YOUR_ENVIRONMENT.environment.api.powerplatform.com:443/powerautomate/automations/direct/workflows/YOUR_WORKFLOW_ID/triggers/manual/paths/invoke?api-version=1&sp=%2Ftriggers%2Fmanual%2Frun&sv=1.0&sig=YOUR_FLOW_SIGNATURE";

        #endregion Private Fields

        #region Public Constructors

        /// <summary>
        /// Creates a Feedback Service.
        /// </summary>
        /// <param name="loggerFactory">Optional logger factory. If null, will be retrieved from ApplicationServiceProvider.</param>
        public FeedbackService(AlroRex.Factories.ILoggerFactory? loggerFactory = null) : base(loggerFactory)
        {
        }

        #endregion Public Constructors

        #region Public Methods

        /// <summary>
        /// Submits feedback to the Power Automate flow endpoint
        /// </summary>
        /// <param name="payload">The feedback payload to submit</param>
        /// <param name="cancellationToken">Cancellation token</param>
        /// <returns>True if submission was successful</returns>
        public async Task<bool> SubmitFeedbackAsync(FeedbackPayload payload, CancellationToken cancellationToken = default)
        {
            // Only a null payload throws; every other failure is reported as a false return.
            if (payload == null)
                throw new ArgumentNullException(nameof(payload));

            try
            {
                // Serialize payload to JSON
                var jsonPayload = JsonConvert.SerializeObject(payload);
                // The body is the whole payload serialized as UTF-8 JSON, including any base64
                // screenshot and log archive.
                var content = new StringContent(jsonPayload, Encoding.UTF8, "application/json");

                // Submit to Power Automate flow endpoint
                _uiLogger.LogInformation($"Submitting {payload.FeedbackType} feedback to Power Automate flow");

                // Passes FlowUrl as a constant. The post completes off the UI context because of
                // ConfigureAwait(false).
                var response = await _httpClient.PostAsync(FlowUrl, content, cancellationToken).ConfigureAwait(false);

                // Any 2xx status counts as success. The response body is not read.
                if (response.IsSuccessStatusCode)
                {
                    _uiLogger.LogInformation("Feedback submitted successfully");
                    return true;
                }
                else
                {
                    // A non-success status is logged and returned as false rather than thrown.
                    _uiLogger.LogWarning($"Feedback submission failed with status code {response.StatusCode}");
                    return false;
                }
            }
            catch (OperationCanceledException)
            {
                // Cancellation is rethrown, not turned into false, so callers can tell a cancelled
                // submission from a failed one. A client timeout also lands here.
                _uiLogger.LogInformation("Feedback submission was cancelled");
                throw;
            }
            catch (Exception ex)
            {
                // Serialization and network errors are logged and reported as false.
                _uiLogger.LogException("while submitting feedback to Power Automate flow", ex);
                return false;
            }
        }

        #endregion Public Methods
    }

    /// <summary>
    /// Payload for feedback submission
    /// </summary>
    public class FeedbackPayload
    {
        #region Public Properties

        /// <summary>
        /// Type of feedback (Bug, Enhancement, General)
        /// </summary>
        public string FeedbackType { get; set; }

        /// <summary>
        /// User's feedback message
        /// </summary>
        public string FeedbackText { get; set; }

        /// <summary>
        /// Optional email for response
        /// </summary>
        public string? Email { get; set; }

        /// <summary>
        /// Base64 encoded screenshot PNG data
        /// </summary>
        public string ScreenshotBase64 { get; set; }

        /// <summary>
        /// Screenshot filename
        /// </summary>
        public string ScreenshotFilename { get; set; }

        /// <summary>
        /// Base64 encoded log files (.7z archive)
        /// </summary>
        public string? LogsBase64 { get; set; }

        /// <summary>
        /// Logs filename
        /// </summary>
        public string? LogsFilename { get; set; }

        /// <summary>
        /// Application version
        /// </summary>
        public string AppVersion { get; set; }

        /// <summary>
        /// Machine name submitting feedback
        /// </summary>
        public string MachineName { get; set; }

        /// <summary>
        /// VELVEREN License Key
        /// </summary>
        public string? LicenseKey { get; set; }

        /// <summary>
        /// Licensed company name
        /// </summary>
        public string? CompanyName { get; set; }

        /// <summary>
        /// Indicates if this is a private preview feedback submission
        /// </summary>
        public bool IsPrivatePreview { get; set; } = false;

        /// <summary>
        /// Private preview version identifier (e.g., "3.26.01011.06.PRIVATE_PREVIEW")
        /// </summary>
        public string? PrivatePreviewVersion { get; set; }

        #endregion Public Properties
    }
}
