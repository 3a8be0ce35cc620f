/*
 * Holds a blocking-process policy, a restart flag and a notification policy. Equality is
 * value-style over part of these, and Clone also copies the nested policy.
 */
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;

namespace TordeNia
{
	public class BlockingProcessManagementPolicy : Model<BlockingProcessManagementPolicy>
	{
		public NotificationPolicy NotificationPolicy { get; set; } = new NotificationPolicy();

		public ScriptRunnerEnums.BlockingProcessMgmtPolicy Policy { get; set; }

		public bool PreventConflictingProcessRestart { get; set; }

		public override BlockingProcessManagementPolicy Clone()
		{
			BlockingProcessManagementPolicy blockingProcessManagementPolicy = (BlockingProcessManagementPolicy)MemberwiseClone();
			// MemberwiseClone copies only the reference, so without this step the copy and the
			// original would share one NotificationPolicy.
			blockingProcessManagementPolicy.NotificationPolicy = NotificationPolicy.Clone();
			return blockingProcessManagementPolicy;
		}

		public override bool Equals(object obj)
		{
			if (obj == null)
			{
				return false;
			}
			if (!(obj is BlockingProcessManagementPolicy))
			{
				return false;
			}
			return this == (BlockingProcessManagementPolicy)obj;
		}

		public override int GetHashCode()
		{
			return base.GetHashCode();
		}

		public static bool operator ==(BlockingProcessManagementPolicy first, BlockingProcessManagementPolicy second)
		{
			// Casting to object compares references and keeps this overloaded operator from
			// calling itself.
			if ((object)first == second)
			{
				return true;
			}
			if ((object)first == null && (object)second == null)
			{
				return true;
			}
			if ((object)first == null || (object)second == null)
			{
				return false;
			}
			// Only DeferPolicy of the notification policy is compared; its other members do not
			// affect equality.
			return first.NotificationPolicy.DeferPolicy == second.NotificationPolicy.DeferPolicy && first.PreventConflictingProcessRestart == second.PreventConflictingProcessRestart && first.Policy == second.Policy;
		}

		public static bool operator !=(BlockingProcessManagementPolicy first, BlockingProcessManagementPolicy second)
		{
			return !(first == second);
		}
	}
}
