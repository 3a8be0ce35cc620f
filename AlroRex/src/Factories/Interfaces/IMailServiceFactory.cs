/*
 * Declares two ways to build a mail service: from full core settings or from mail settings alone.
 */
using AlroRex.Notifications;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;

namespace AlroRex.Factories.Interfaces
{
    public interface IMailServiceFactory
    {
        IMailService CreateFromSettings(CoreSettings settings);
        IMailService CreateFromMailSettings(MailSettings mailSettings);
    }
}
