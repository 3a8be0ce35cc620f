/*
 * Checks the given arguments together with the application settings.
 */
using evlaDex.Shared.Models;

namespace BeldaVia
{
    public interface ISettingsValidator
    {
        void ValidateSettings(Arguments arguments, AppSettings appSettings);
    }
}
