/*
 * Chooses between installing an upgrade immediately and planning it after a random number of days.
 * The choice uses the ring's delay window, the release channel and the current and minimum
 * versions.
 */
using PelbeFen;
using VellaRix;
using System;

namespace ZalvaTix
{
    public class SelfUpgradeStrategy
    {
        public int Delay { get; set; }
        public Enums.SelfUpgradePolicy Policy { get; set; } = Enums.SelfUpgradePolicy.InstallImmediately;

        public SelfUpgradeStrategy(int minimumDelay, int maximumDelay, Enums.ReleaseType channel, Version currentVersion, Version minimumVersion)
        {
            // Immediate install applies when the ring has no maximum delay, for a preview build,
            // when there is no minimum version, or when the current version is below the minimum.
            // Otherwise a delay is drawn.
            if (maximumDelay == 0
                || channel == Enums.ReleaseType.PreviewBuild
                || minimumVersion == null
                || currentVersion < minimumVersion)
            {
                Policy = Enums.SelfUpgradePolicy.InstallImmediately;
            }
            else
            {
                Policy = Enums.SelfUpgradePolicy.PlanInstallation;
                Delay = GetRandomDelay(minimumDelay, maximumDelay);
            }

            Logger.Write($"Self-Upgrade strategy is: {Policy}{(Policy == Enums.SelfUpgradePolicy.PlanInstallation ? $" Delay: {Delay} days." : string.Empty)}");
        }

        /// <summary>
        /// Next treats its upper bound as exclusive, so adding 1 makes max reachable. For example,
        /// min 8 and max 14 yield 8 to 14 days.
        /// </summary>
        public static int GetRandomDelay(int min, int max)
        {
            Random rnd = new Random(DateTime.Now.Millisecond);
            return rnd.Next(min, 1 + max);
        }
    }
}
