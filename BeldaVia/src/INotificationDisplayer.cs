using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace BeldaVia
{
    /// <summary>
    /// Shows prompts and results to the user and keeps the defer count. AskUserToClose has an
    /// inverted sense: true means the user did not close every blocking process, false means all
    /// were closed. Deferrals are counted per application GUID, and isSystem marks a LocalSystem
    /// run. NotifyUpdateCompleted also takes the focus assist policy. Disposable, so release it
    /// when done.
    /// </summary>
    public interface INotificationDisplayer : IDisposable
    {
        /// <summary>
        /// Displays a notification for an ongoing VELVEREN update
        /// </summary>
        /// <param name="blockingSessions">Dictionary that contains the processes that are blocking the installation and session that owns it</param>
        /// <param name="arg">An <see cref="Arguments"/> object containing the options passed to <see cref="ScriptRunner"/></param>        
        /// <param name="isSystem">A flag to indicate whether the account runnning the app is the Local System Account or any other user account</param>
        /// /// <param name="isUserAdmin">A flag to indicate whether the current user has local admin privileges</param>
        /// <param name="workMode">Operation mode of the <see cref="ScriptRunner"/> program</param>
        /// <returns>True if could not get the user to close the processes. False if the user closed all of them</returns>
        bool AskUserToClose(Dictionary<int, int> blockingSessions, Arguments arg, bool isSystem, bool isUserAdmin, EngineMode workMode);

        /// <summary>
        /// Increases the defer count
        /// </summary>
        /// <param name="applicationID">The unique identifier (GUID) of the application</param>
        /// <param name="isSystem"><see langword="true"/> if executed in the LocalSystem Account, otherwise <see langword="false"/></param>
        void IncreaseDeferCount(Guid applicationID, bool isSystem);

        /// <summary>
        /// Dispalys a notification informing the user about the success or failure of an application installation/update
        /// </summary>
        /// <param name="vendorName">The name of the vendor of the application</param>
        /// <param name="appName">The name of the application</param>
        /// <param name="appVersion">The version of the application</param>
        /// <param name="isSuccessful">Indicates whether the installation/update was successful</param>
        /// <param name="focusAssistPolicy">CheckFocusAssistState policy set in the Registry</param>
        /// <param name="isSystem">A flag to indicate whether the account runnning the app is the Local System Account or any other user account</param>        
        void NotifyUpdateCompleted(string vendorName, string appName, string appVersion, bool isSuccessful, FocusAssistPolicy focusAssistPolicy, bool isSystem);
    }
}
