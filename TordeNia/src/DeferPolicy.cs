/*
 * Holds a deferral policy's four settings and gives them value equality, which
 * NotificationPolicy's equality relies on for its nested DeferPolicy.
 */
using evlaDex.Shared.Models;
using evlaDex.Shared.Enums;

namespace TordeNia
{
    public class DeferPolicy : Model<DeferPolicy>
    {
        public int Deadline { get; set; } = 5;

        public int DeferCount { get; set; } = 5;

        public ScriptRunnerEnums.DeferPolicyDefaultAction DefaultAction { get; set; }

        public ScriptRunnerEnums.DeferPolicy Policy { get; set; }

        /// <summary>
        /// Equals forwards to the == operator below, so null or any other type gives false.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            var otherPolicy = obj as DeferPolicy;
            if (otherPolicy == null)
                return false;

            return this == otherPolicy;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// ReferenceEquals already covers two nulls and the same instance, so the later checks
        /// settle the single-null case. After that each field is compared, so two new instances
        /// (Deadline 5, DeferCount 5, default enums) are equal even though they are distinct
        /// objects.
        /// </summary>
        public static bool operator ==(DeferPolicy first, DeferPolicy second)
        {
            if (ReferenceEquals(first, second))
                return true;

            if (first is null && second is null)
                return true;

            if (first is null || second is null)
                return false;

            return
              first.Deadline == second.Deadline &&
              first.DeferCount == second.DeferCount &&
              first.Policy == second.Policy &&
              first.DefaultAction == second.DefaultAction;
        }

        public static bool operator !=(DeferPolicy first, DeferPolicy second)
        {
            return !(first == second);
        }
    }
}
