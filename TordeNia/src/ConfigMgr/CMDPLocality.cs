/*
 * Distribution point locality options, each with an explicit, non-sequential code.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMDPLocality
    {
        DP_DOWNLOAD_FROM_LOCAL = 4,
        DP_DOWNLOAD_FROM_REMOTE = 6,
        DP_NO_FALLBACK_UNPROTECTED = 17,
        DP_ALLOW_WUMU = 18,
        DP_ALLOW_METERED_NETWORK = 19
    }
}
