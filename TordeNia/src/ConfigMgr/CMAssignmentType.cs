/*
 * Assignment kinds keyed by fixed codes; values 3, 4, 6 and 7 have no member.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMAssignmentType
    {
        CIA_TYPE_DCM_BASELINE = 0,
        CIA_TYPE_UPDATES = 1,
        CIA_TYPE_APPLICATION = 2,
        CIA_TYPE_UPDATE_GROUP = 5,
        CIA_TYPE_POLICY = 8
    }
}
