using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;

namespace BeldaVia
{
    public interface INotificationDisplayer : IDisposable
    {
        bool AskUserToClose(Dictionary<int, int> blockingSessions, Arguments arg, bool isSystem, bool isUserAdmin, ScriptRunnerEnums.EngineMode workMode);
        void IncreaseDeferCount(Guid applicationID, bool isSystem);
        void NotifyUpdateCompleted(string vendorName, string appName, string appVersion, bool isSuccessful, ScriptRunnerEnums.FocusAssistPolicy focusAssistPolicy, bool isSystem = false);
    }

    /// <summary>
    /// Specify who's DeferHistory to retrieve which can be each users own or Machine wide
    /// </summary>
    public enum DeferHistoryTarget
    {
        User,
        Machine
    }
}
