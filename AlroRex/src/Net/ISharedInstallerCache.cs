using System;

namespace AlroRex.Net
{
    /// <summary>
    /// The installer cache that several sync runs share: entries are leased by a run's owner id
    /// and verified before reuse (see <see cref="SharedInstallerCache"/>).
    /// </summary>
    public interface ISharedInstallerCache
    {
        string Root { get; }

        bool IsEligible(PayloadFile file);

        string GetEntryPath(PayloadFile file);

        void AcquireLease(Guid owner, string entryPath);

        bool VerifyEntry(PayloadFile file, string entryPath);

        void EndRun(Guid owner);
    }
}
