/*
 * Holds the six texts of one notification intent, each starting as an empty string, with two
 * checks: IsEmpty is true only when all six are null or empty, and IsProperlyConfigured is true
 * only when none is null, empty or whitespace. A Header of " " with the other five empty gives
 * false for both, because whitespace is not empty yet does not count as configured. A new instance
 * is empty, and filling all six with real text makes it properly configured.
 */
using evlaDex.Shared.Models;
namespace TordeNia.Localization {

    public class LocalizedNotificationStrings : Model<LocalizedNotificationStrings> {

        #region Constructors

        public LocalizedNotificationStrings() {
        }

        #endregion

        #region Public Properties

        public string Header { get; set; } = string.Empty;

        public string MainText { get; set; } = string.Empty;

        public string DeferralPolicyCount { get; set; } = string.Empty;

        public string DeferralPolicyDate { get; set; } = string.Empty;

        public string DefaultActionDefer { get; set; } = string.Empty;

        public string DefaultActionProceed { get; set; } = string.Empty;

        public bool IsEmpty {
            get {
                return string.IsNullOrEmpty(Header) &&
                    string.IsNullOrEmpty(MainText) &&
                    string.IsNullOrEmpty(DeferralPolicyCount) &&
                    string.IsNullOrEmpty(DeferralPolicyDate) &&
                    string.IsNullOrEmpty(DefaultActionDefer) &&
                    string.IsNullOrEmpty(DefaultActionProceed);
            }
        }

        public bool IsProperlyConfigured {
            get {
                return !string.IsNullOrWhiteSpace(Header) &&
                    !string.IsNullOrWhiteSpace(MainText) &&
                    !string.IsNullOrWhiteSpace(DeferralPolicyCount) &&
                    !string.IsNullOrWhiteSpace(DeferralPolicyDate) &&
                    !string.IsNullOrWhiteSpace(DefaultActionDefer) &&
                    !string.IsNullOrWhiteSpace(DefaultActionProceed);
            }
        }

        #endregion

    }

}
