/*
 * Tenant comparison results, each carrying display text in its Description attribute; All is zero,
 * the default.
 */
using System.ComponentModel;

namespace TordeNia.Intune
{
    public enum MismatchType
    {
        [Description("All")] All = 0,
        [Description("Match")] Match = 1,
        [Description("Not Found")] NotFound = 2,
        [Description("Found In Wrong Tenant")] FoundInWrongTenant = 3,
        [Description("Not In History")] NotInHistory = 4
    }
}
