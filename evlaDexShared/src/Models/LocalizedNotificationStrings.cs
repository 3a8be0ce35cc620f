/*
 * Holds the six texts for one notification intent and two checks over them.
 */
namespace evlaDex.Shared.Models
{
    public class LocalizedNotificationStrings : Model<LocalizedNotificationStrings>
    {
        public string DefaultActionDefer { get; set; } = string.Empty;

        public string DefaultActionProceed { get; set; } = string.Empty;

        public string DeferralPolicyCount { get; set; } = string.Empty;

        public string DeferralPolicyDate { get; set; } = string.Empty;

        public string Header { get; set; } = string.Empty;

        /// <summary>
        /// True only when all six strings are null or empty. A whitespace-only value counts as
        /// content here.
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                var empty = string.IsNullOrEmpty(Header);
                empty &= string.IsNullOrEmpty(MainText);
                empty &= string.IsNullOrEmpty(DeferralPolicyCount);
                empty &= string.IsNullOrEmpty(DeferralPolicyDate);
                empty &= string.IsNullOrEmpty(DefaultActionDefer);
                empty &= string.IsNullOrEmpty(DefaultActionProceed);

                return empty;
            }
        }

        /// <summary>
        /// True only when all six strings contain non-whitespace text. With Header " " and the
        /// other strings empty, both IsEmpty and IsProperlyConfigured are false.
        /// </summary>
        public bool IsProperlyConfigured
        {
            get
            {
                var notNull = !string.IsNullOrWhiteSpace(Header);
                notNull &= !string.IsNullOrWhiteSpace(MainText);
                notNull &= !string.IsNullOrWhiteSpace(DeferralPolicyCount);
                notNull &= !string.IsNullOrWhiteSpace(DeferralPolicyDate);
                notNull &= !string.IsNullOrWhiteSpace(DefaultActionDefer);
                notNull &= !string.IsNullOrWhiteSpace(DefaultActionProceed);

                return notNull;
            }
        }

        public string MainText { get; set; }= string.Empty;
    }
}
