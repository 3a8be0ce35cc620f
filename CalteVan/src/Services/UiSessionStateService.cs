using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;
using AlroRex.ConfigApi.DTOs;
using CalteVan.Services.Interfaces;

namespace CalteVan.Services
{
    /// <summary>
    /// Acquisition and holding of a named single-instance slot backed by a kernel <see cref="Mutex"/>.
    ///
    /// <para>
    /// The mutex is created with an explicit security descriptor that grants the Builtin Users group
    /// Modify and Synchronize access, so every interactive account can open it.
    /// </para>
    ///
    /// <para>
    /// A slot that cannot be checked or created is reported as Unavailable rather than held, so the
    /// caller can proceed instead of failing closed.
    /// </para>
    /// </summary>
    internal static class SingleInstanceGuard
    {
        /// <summary>
        /// The probe and the created object use the same rights, so a slot this code created can
        /// always be opened by the probe.
        /// </summary>
        private const MutexRights ProbeRights = MutexRights.Modify | MutexRights.Synchronize;
        private const MutexRights SharedUserRights = MutexRights.Modify | MutexRights.Synchronize;

        /// <summary>
        /// Acquires the named slot for the calling process.
        /// </summary>
        /// <param name="name">Mutex name, optionally Local\- or Global\-prefixed.</param>
        /// <param name="mutex">Receives the held instance only when the result is Acquired.</param>
        /// <param name="diagnostic">Receives a short failure reason for the log when one exists.</param>
        /// <returns>Acquired, AlreadyHeld, or Unavailable when the name could not be checked or created.</returns>
        internal static SingleInstanceState TryAcquire(string name, out Mutex? mutex, out string? diagnostic)
        {
            if (string.IsNullOrWhiteSpace(name))
                throw new ArgumentException("A single-instance slot needs a name.", nameof(name));

            mutex = null;
            diagnostic = null;

            // Probe with the same rights the shared object is created with.
            try
            {
                // Opening an existing slot only proves it exists; the handle is disposed at once
                // and never waited on.
                using var existing = Mutex.OpenExisting(name, ProbeRights);
                return SingleInstanceState.AlreadyHeld;
            }
            catch (WaitHandleCannotBeOpenedException)
            {
                // No such slot: the common case, and the one that must proceed.
            }
            catch (UnauthorizedAccessException ex)
            {
                // The object exists but cannot be opened, so it is held.
                diagnostic = $"'{name}' exists but cannot be opened: {ex.Message}";
                // A mutex created under another account whose DACL denies access is still treated
                // as held.
                return SingleInstanceState.AlreadyHeld;
            }
            catch (Exception ex)
            {
                diagnostic = $"Could not check '{name}': {ex.Message}";
                return SingleInstanceState.Unavailable;
            }

            try
            {
                var security = BuildSharedSlotSecurity();
                // A second process can create the same name between the probe and this call;
                // createdNew catches that race.
                var created = new Mutex(initiallyOwned: false, name, out var createdNew, security);

                if (!createdNew)
                {
                    // The handle is closed so this process does not keep another owner's slot
                    // alive.
                    created.Dispose();
                    return SingleInstanceState.AlreadyHeld;
                }

                // The mutex is never waited on; holding the handle alone keeps the name in
                // existence until it is disposed.
                mutex = created;
                return SingleInstanceState.Acquired;
            }
            catch (Exception ex)
            {
                diagnostic = $"Could not create '{name}': {ex.Message}";
                return SingleInstanceState.Unavailable;
            }
        }

        /// <summary>
        /// A DACL granting the Builtin Users group Modify|Synchronize.
        /// </summary>
        private static MutexSecurity BuildSharedSlotSecurity()
        {
            var builtinUsers = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);
            var security = new MutexSecurity();
            security.AddAccessRule(new MutexAccessRule(
                builtinUsers,
                SharedUserRights,
                AccessControlType.Allow));
            return security;
        }
    }
    /// <summary>
    /// Holds process-wide UI state shared between the main window and its child windows,
    /// including the single-instance slot of the settings window.
    /// </summary>
    public sealed class UiSessionStateService : IUiSessionStateService
    {
        private bool _isReadOnly;

        public bool IsReadOnly => _isReadOnly;

        /// <summary>
        /// True when the selected Publisher service's WSUS administration tooling is known to be missing.
        /// </summary>
        public bool IsWsusPrerequisiteMissing { get; private set; }

        public event System.EventHandler<bool>? ReadOnlyChanged;

        public void SetReadOnly(bool isReadOnly)
        {
            if (_isReadOnly == isReadOnly)
            {
                return;
            }

            _isReadOnly = isReadOnly;
            // The event fires only on a real change and carries the new value.
            ReadOnlyChanged?.Invoke(this, isReadOnly);
        }

        public event System.EventHandler<bool>? WsusPrerequisiteMissingChanged;

        public void SetWsusPrerequisiteMissing(bool isMissing)
        {
            if (IsWsusPrerequisiteMissing == isMissing)
            {
                return;
            }

            IsWsusPrerequisiteMissing = isMissing;
            WsusPrerequisiteMissingChanged?.Invoke(this, isMissing);
        }

        /// <summary>
        /// Identifier of the settings window slot. The current user's SID is appended to it when
        /// available, so the slot is per user.
        /// </summary>
        private const string SettingsWindowSlotId = @"{DB859561-9B74-4F3A-97E4-31FF1CCB746F}";

        private static string BuildSlotName()
        {
            string? sid;
            try
            {
                using var identity = WindowsIdentity.GetCurrent();
                sid = identity?.User?.Value;
            }
            catch
            {
                sid = null;
            }

            // The Local\ prefix limits the name to the current login session; without a SID the
            // slot is shared by every user in that session.
            return string.IsNullOrEmpty(sid)
                ? @"Local\" + SettingsWindowSlotId
                : @"Local\" + SettingsWindowSlotId + "-" + sid;
        }

        /// <summary>
        /// Guards the settings window slot, a mutex held for as long as this process admits
        /// the settings window.
        /// </summary>
        private readonly object _slotLock = new object();
        private Mutex? _settingsWindowSlot;

        public SettingsWindowAdmission TryAdmitSettingsWindow(out string? diagnostic)
        {
            diagnostic = null;
            lock (_slotLock)
            {
                // A second request from the process that already holds the slot is refused without
                // touching the kernel object.
                if (_settingsWindowSlot != null)
                {
                    // This process already holds the slot.
                    return SettingsWindowAdmission.AlreadyOpen;
                }

                // Acquire inside the lock so one process cannot admit two settings windows.
                var state = SingleInstanceGuard.TryAcquire(BuildSlotName(), out var slot, out diagnostic);
                switch (state)
                {
                    case SingleInstanceState.Acquired:
                        _settingsWindowSlot = slot;
                        return SettingsWindowAdmission.Admitted;
                    case SingleInstanceState.AlreadyHeld:
                        return SettingsWindowAdmission.AlreadyOpen;
                    default:
                        // Unavailable maps to Unenforced, so the window can open without
                        // single-instance protection.
                        return SettingsWindowAdmission.Unenforced;
                }
            }
        }

        /// <summary>
        /// Releases the settings window slot held by this process, if any.
        /// </summary>
        public void ReleaseSettingsWindow()
        {
            Mutex? slot;
            lock (_slotLock)
            {
                // The field is cleared under the lock but the dispose happens outside it, so a
                // slow dispose does not block admission.
                slot = _settingsWindowSlot;
                _settingsWindowSlot = null;
            }

            if (slot == null)
            {
                return;
            }

            try
            {
                slot.Dispose();
            }
            catch
            {
                // The in-process slot is already cleared, so a failed dispose must not
                // break the caller.
            }
        }

        /// <summary>
        /// Returns the sessions in the roster that belong to the current user, are not the
        /// current session, and run on another machine.
        /// </summary>
        public IReadOnlyList<UiSessionInfo> FindOwnSessionsElsewhere(
            System.Collections.Generic.IEnumerable<UiSessionInfo>? roster,
            UiSessionInfo? currentSession)
        {
            if (roster == null || currentSession == null)
            {
                return new List<UiSessionInfo>();
            }

            // Session IDs are compared case-insensitively, and null entries are skipped before any
            // member access.
            return roster
                .Where(s => s != null)
                .Where(s => !string.Equals(s!.SessionId, currentSession.SessionId, StringComparison.OrdinalIgnoreCase))
                .Where(s => string.Equals(s!.UserName, currentSession.UserName, StringComparison.OrdinalIgnoreCase))
                .Where(s => !string.Equals(s!.MachineName, currentSession.MachineName, StringComparison.OrdinalIgnoreCase))
                .ToList();
        }
    }
}
