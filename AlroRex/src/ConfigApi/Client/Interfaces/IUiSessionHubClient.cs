/*
 * Receives UI session notifications: the lock is taken, released or taken over, and settings are
 * applied.
 */
namespace AlroRex.ConfigApi.Client.Interfaces;

using AlroRex.Events;

public interface IUiSessionHubClient
{
    void SessionLocked(UiSessionLockedEvent sessionEvent);
    void SessionReleased(UiSessionReleasedEvent sessionEvent);
    void SessionTakenOver(UiSessionTakenOverEvent sessionEvent);
    void SettingsApplied(UiSettingsAppliedEvent settingsEvent);
}
