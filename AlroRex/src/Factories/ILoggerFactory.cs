/*
 * Declares a factory that builds a VelverenLogger from one string parameter, and a LogCategory
 * enum that names the logging areas.
 */
using velveren.Logger;

namespace AlroRex.Factories
{
    public interface ILoggerFactory
    {
        VelverenLogger CreateInstance(string param);
    }

    /// <summary>
    /// Every member has an explicit number from 0 to 23, so reordering them keeps their values, and
    /// a new category needs an unused number such as 24.
    /// </summary>
    public enum LogCategory
    {
        Core = 0,
        Intune = 1,
        Sync = 2,
        ConfigMgr = 3,
        WSUS = 4,
        Certificate = 5,
        ConfigApi = 6,
        Cloud = 7,
        SelfUpdate = 8,
        UiSession = 9,
        UI = 10,
        Download = 11,
        Auth = 12,
        Notifications = 13,
        Products = 14,
        License = 15,
        Jobs = 16,
        Resiliency = 17,
        Settings = 18,
        Publishing = 19,
        Diagnostics = 20,
        Migration = 21,
        Audit = 22,
        Libraries = 23
    }
}
