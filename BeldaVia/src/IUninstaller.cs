/*
 * Uninstalls an application from its settings and arguments, returning an integer result.
 */
using evlaDex.Shared.Models;

namespace BeldaVia
{
    internal interface IUninstaller
    {
        int Uninstall(AppSettings appSettings, Arguments arg, bool isSystem, bool isIntuneDeployment);
    }
}
