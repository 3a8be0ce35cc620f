/*
 * Holds a blocking-process policy together with its notification policy. Clone gives the copy its
 * own notification policy. Equality compares Policy and PreventConflictingProcessRestart, and from
 * the notification policies only DeferPolicy.
 */
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

#pragma warning disable CS1591

namespace TordeNia
{
  public class BlockingProcessManagementPolicy : Model<BlockingProcessManagementPolicy>
  {
    public ScriptRunnerEnums.BlockingProcessMgmtPolicy Policy { get; set; }

    public NotificationPolicy NotificationPolicy { get; set; } = new NotificationPolicy();

    public bool PreventConflictingProcessRestart { get; set; }

    public override BlockingProcessManagementPolicy Clone()
    {
      // MemberwiseClone copies references, so the notification policy is cloned separately to keep
      // the copy from sharing it.
      BlockingProcessManagementPolicy clone = (BlockingProcessManagementPolicy) this.MemberwiseClone();
      clone.NotificationPolicy = this.NotificationPolicy.Clone();
      return clone;
    }

    public override bool Equals(object obj)
    {
      if (obj == null || !(obj is BlockingProcessManagementPolicy))
        return false;
      return this == (BlockingProcessManagementPolicy) obj;
    }

    public override int GetHashCode() => base.GetHashCode();

    public static bool operator ==(BlockingProcessManagementPolicy first, BlockingProcessManagementPolicy second)
    {
      // The reference check also handles the case where both sides are null.
      if ((object) first == (object) second)
        return true;
      if ((object) first == null && (object) second == null)
        return true;
      if ((object) first == null || (object) second == null)
        return false;
      // Both NotificationPolicy values must be non-null here, because they are dereferenced.
      return first.NotificationPolicy.DeferPolicy == second.NotificationPolicy.DeferPolicy && first.PreventConflictingProcessRestart == second.PreventConflictingProcessRestart && first.Policy == second.Policy;
    }

    public static bool operator !=(BlockingProcessManagementPolicy first, BlockingProcessManagementPolicy second) => !(first == second);
  }
}
