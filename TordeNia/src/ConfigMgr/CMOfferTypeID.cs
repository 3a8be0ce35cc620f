/*
 * Offer types coded 0 and 2; no member holds 1.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMOfferTypeID
    {
        Required = 0,
        Available = 2
    }
}
