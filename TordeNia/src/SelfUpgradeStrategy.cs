/*
 * Decides at construction whether a self-upgrade runs immediately or after a random number of
 * days, then logs the choice. The delay comes from one shared Random guarded by a lock, which
 * tests can swap through RandomSource.
 */
using System;
using static PelbeFen.Enums;

namespace TordeNia
{
    public class SelfUpgradeStrategy
    {
        public SelfUpgradeStrategy(ReleaseType channel, Version currentVersion, Version minimumVersion, int minimumDelay = 0, int maximumDelay = 0)
        {
            // Preview and internal preview channels upgrade immediately whatever the versions or
            // delay bounds.
            if (channel == ReleaseType.Preview || channel == ReleaseType.InternalPreview)
            {
                Policy = SelfUpgradePolicy.Immediately;
            }
            else if (maximumDelay == 0 || channel == ReleaseType.PrivatePreview || minimumVersion == null || currentVersion < minimumVersion)
            {
                // A zero maximum delay, the private preview channel, no minimum version, or a
                // current version below the minimum each force an immediate upgrade, and Delay
                // stays 0.
                Policy = SelfUpgradePolicy.Immediately;
            }
            else
            {
                Policy = SelfUpgradePolicy.Delayed;
                Delay  = GetRandomDelay(minimumDelay, maximumDelay);
                
            }
            ModelsLog.Information?.Invoke($"Self-Upgrade strategy is: {Policy}{(Policy == SelfUpgradePolicy.Delayed ? $" Delay: {Delay} days." : string.Empty)}");
        }

        public SelfUpgradePolicy Policy { get; set; } = SelfUpgradePolicy.Immediately;
        public int Delay { get; set; }

        // Thread-safe random number generator (Random is not thread-safe).
        private static readonly object _randomLock = new object();
        private static Random _random = CreateDefaultRandom();
        

        public static int GetRandomDelay(int min, int max)
        {
            lock (_randomLock)
            {
                // Random.Next excludes its upper bound, so 1 + max makes max reachable: min 2 and
                // max 5 yield 2 to 5 days.
                return _random.Next(min, 1 + max);
            }
        }

        // For testability: injectable random value
        internal static Random RandomSource
        {
            get { lock (_randomLock) { return _random; } }
            // Assigning null installs a freshly seeded generator instead of storing null.
            set { lock (_randomLock) { _random = value ?? CreateDefaultRandom(); } }
        }

        private static Random CreateDefaultRandom() => new Random(Guid.NewGuid().GetHashCode());
    }
}
