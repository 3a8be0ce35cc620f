/*
 * Declares one asynchronous, cancellable feedback submission that returns a bool.
 */
using System.Threading;
using System.Threading.Tasks;

namespace CalteVan.Services;

public interface IFeedbackService
{
    Task<bool> SubmitFeedbackAsync(
        FeedbackPayload payload,
        CancellationToken cancellationToken = default);
}
