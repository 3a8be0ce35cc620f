/*
 * Sends mail asynchronously, either from explicit sender, recipient, subject and body fields or
 * from one MailSettings object, with an IsConfigured flag alongside.
 */
using AlroRex.Notifications;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    public interface IMailService
    {
        bool IsConfigured { get; }

        /// <summary>
        /// The to and cc arrays allow several recipients in one call; isHtml marks the body format.
        /// </summary>
        Task SendMailAsync(
            string from,
            string[] to,
            string[] cc,
            string subject,
            string body,
            bool isHtml,
            CancellationToken cancellationToken = default);

        Task SendMailAsync(MailSettings mailSettings, CancellationToken cancellationToken = default);
    }
}
