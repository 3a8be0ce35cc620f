/*
 * Offer option bits, each a distinct power of two so values can be OR-combined.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMOfferFlags
    {
        PREDEPLOY = 1,
        ONDEMAND = 2,
        ENABLEPROCESSTERMINATION = 4,
        ALLOWUSERSTOREPAIRAPP = 8,
        RELATIVESCHEDULE = 16,
        HIGHIMPACTDEPLOYMENT = 32
    }
}
