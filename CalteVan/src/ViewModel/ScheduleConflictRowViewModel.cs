/*
 * Holds one fixed, read-only row about another schedule: its id, name and recurrence, the targets
 * both share, overlap text, expected minutes and overlap count, plus a command that hands that
 * schedule's id back to the caller.
 */
using CalteVan.UIResources;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.Windows.Input;

namespace CalteVan.ViewModel {
    public class ScheduleConflictRowViewModel {
        public ScheduleConflictRowViewModel(Guid otherScheduleId, string otherName,
            SyncScheduleModelWrapper otherRecurrence, IReadOnlyList<string> sharedTargets,
            string nextOverlapText, int expectedMinutes, int overlapCount, Action<Guid> goTo) {
            OtherScheduleId = otherScheduleId;
            OtherName = otherName;
            Recurrence = otherRecurrence;
            // A null list becomes empty, so anything that enumerates SharedTargets never sees
            // null.
            SharedTargets = sharedTargets ?? new List<string>();
            NextOverlapText = nextOverlapText;
            ExpectedMinutes = expectedMinutes;
            OverlapCount = overlapCount;
            // Running the command passes OtherScheduleId to goTo; the second delegate is false
            // when no goTo was given.
            GoToCommand = new DelegateCommand(() => goTo?.Invoke(OtherScheduleId), () => goTo != null);
        }

        public Guid OtherScheduleId { get; }
        public string OtherName { get; }
        public SyncScheduleModelWrapper Recurrence { get; }
        public IReadOnlyList<string> SharedTargets { get; }
        public string NextOverlapText { get; }
        public int ExpectedMinutes { get; }
        public int OverlapCount { get; }
        public ICommand GoToCommand { get; }
    }
}
