using TordeNia;

namespace AlroRex.ConfigApi.DTOs;

/// <summary>
/// Webhook test request body: an optional message and the webhook
/// to send it to.
/// </summary>
public class WebhookTestRequestDto
{
    /// <summary>
    /// Optional message body for the test.
    /// </summary>
    public string Message { get; set; }
    /// <summary>
    /// The webhook definition is sent in the body, so a test can run before it is saved.
    /// </summary>
    public NotificationWebhook Webhook { get; set; }
}

/// <summary>
/// Webhook test result.
/// </summary>
public class WebhookTestResultDto
{
    /// <summary>
    /// ErrorMessage describes the failure when Success is false.
    /// </summary>
    public bool Success { get; set; }
    /// <summary>
    /// Populated when <c>Success = false</c>.
    /// </summary>
    public string ErrorMessage { get; set; }
}
