/*
 * Holds notification settings, including a nested DeferPolicy, with a Clone that also copies that
 * nested policy and with value equality across all fields.
 */
using evlaDex.Shared.Models;
using evlaDex.Shared.Enums;

namespace TordeNia
{
    public class NotificationPolicy : Model<NotificationPolicy>
    {
        // Need to make sure this new subclass is cloned too
        public override NotificationPolicy Clone()
        {
            // MemberwiseClone copies only the DeferPolicy reference, so the nested policy is
            // cloned separately on the next line; without that, editing the clone's deferral
            // settings would change the original's.
            var cloned = (NotificationPolicy)MemberwiseClone();
            cloned.DeferPolicy = DeferPolicy.Clone() as DeferPolicy;
            return cloned;
        }

        public DeferPolicy DeferPolicy { get; set; } = new DeferPolicy();

        public ScriptRunnerEnums.FocusAssistPolicy FocusAssistPolicy { get; set; }

        public ScriptRunnerEnums.NotificationPolicy Policy { get; set; }

        public int TimeOut { get; set; } = 300;
        public bool TimeOutUseMaxRuntime { get; set; }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            var otherPolicy = obj as NotificationPolicy;
            if (otherPolicy == null)
                return false;

            return this == otherPolicy;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// Fields are compared one by one. DeferPolicy is compared with its own value-based ==, so
        /// two policies holding distinct but equal DeferPolicy objects compare equal, while one
        /// with a null DeferPolicy and one without compare unequal.
        /// </summary>
        public static bool operator ==(NotificationPolicy first, NotificationPolicy second)
        {
            if (ReferenceEquals(first, second))
                return true;

            if (first is null && second is null)
                return true;

            if (first is null || second is null)
                return false;

            return
              first.DeferPolicy == second.DeferPolicy &&
              first.FocusAssistPolicy == second.FocusAssistPolicy &&
              first.Policy == second.Policy &&
              first.TimeOut == second.TimeOut &&
              first.TimeOutUseMaxRuntime == second.TimeOutUseMaxRuntime;
        }

        public static bool operator !=(NotificationPolicy first, NotificationPolicy second)
        {
            return !(first == second);
        }
    }
}
