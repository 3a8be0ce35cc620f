/*
 * Names the two assignment actions, detect and apply, numbered from one.
 */
using System.ComponentModel.DataAnnotations;

namespace TordeNia.ConfigMgr
{
    public enum CMAssignmentAction
    {
        Detect = 1,
        Apply = 2,
    }
}
