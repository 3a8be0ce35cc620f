using TordeNia;

namespace AlroRex.Publishing.Intune
{
    /// <summary>Helpers shared by the Intune publishing path and SynchronizationHelper.</summary>
    public static partial class IntuneSynchronizationHelper
    {
        /// <summary>The product's custom localized description where one is set, else its description.</summary>
        public static string ResolveDescription(Package app)
        {
            var displayInfo = app.MatchingSearchPattern.DisplayInfoCollection[0];
            return !string.IsNullOrEmpty(displayInfo.CustomLocalizedDescription) ? displayInfo.CustomLocalizedDescription : displayInfo.Description;
        }

        /// <summary>
        /// True for a script length that callers pad with one space before the script goes to Intune. The rule
        /// taken here: a length divisible by three, whose base64 form has no padding.
        /// </summary>
        public static bool IsCursedNumber(int length) => length > 0 && length % 3 == 0;
    }
}
