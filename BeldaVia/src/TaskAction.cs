/*
 * Deletes or disables a scheduled task by running schtasks.exe from the System folder in a hidden,
 * windowless process. The string constructor parses an argument such as Delete|\Folder\Task into
 * Operation and TaskName, and Run builds the command line from them. Failures are logged, not
 * thrown.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Management;

namespace BeldaVia
{
    public class TaskAction : SelfUpdaterAction
    {
        public enum TaskOperation
        {
            Delete,
            Disable,
        }

        public TaskAction()
        {

        }

        /// <summary>
        /// A case-insensitive prefix picks the operation and TaskName is everything after the first
        /// '|'; an unknown prefix or a missing '|' throws ArgumentOutOfRangeException.
        /// </summary>
        public TaskAction(string argument)
        {
            if (argument.ToLower().StartsWith("delete"))
            {
                Operation = TaskOperation.Delete;
            }
            else if (argument.ToLower(CultureInfo.InvariantCulture).StartsWith("disable"))
            {
                Operation = TaskOperation.Disable;
            }
            else throw new ArgumentOutOfRangeException(nameof(argument), "Operation must be «Delete» or «Disable»");

            if (argument.Contains("|"))
            {
                TaskName = argument.Substring(argument.IndexOf("|") + 1);
            }
            else
            {
                throw new ArgumentOutOfRangeException(nameof(argument), "Operation and task name must separated by a '|' character");
            }
        }
        /// <summary>
        /// Disable is the default when the parameterless constructor is used.
        /// </summary>
        public TaskOperation Operation { get; set; } = TaskOperation.Disable;
        public string TaskName { get; set; } = string.Empty;


        public override void Run()
        {
            Logger.Write((Operation == TaskOperation.Delete ? "Deleting" : "Disabling") + " task: " + TaskName, Logger.Severity.Information);
            try
            {
                Process p = new Process();
                // Embedded double quotes get a backslash so the name stays one quoted argument: a
                // name a"b is passed as "a\"b".
                string quotedTaskName = (TaskName ?? string.Empty).Replace("\"", "\\\"");
                // On delete, /F suppresses the schtasks confirmation prompt; /Change /DISABLE
                // keeps the task defined but disabled.
                ProcessStartInfo pi = new ProcessStartInfo
                {
                    WindowStyle = ProcessWindowStyle.Hidden,
                    FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + "\\schtasks.exe",
                    Arguments = Operation == TaskOperation.Delete ? "/Delete /TN \"" + quotedTaskName + "\" /F" : "/Change /TN \"" + quotedTaskName + "\" /DISABLE",
                    ErrorDialog = false,
                    CreateNoWindow = true,
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                };

                p.StartInfo = pi;
                p.Start();

                // The process gets three seconds before it is killed.
                if (!p.WaitForExit(3000))
                {
                    p.Kill();
                }

                // On a non-zero exit, the error stream is read after the process has ended and
                // logged with the code.
                if (p.ExitCode == 0)
                {
                    Logger.Write("Successfuly " + (Operation == TaskOperation.Delete ? "deleted" : "disabled") + " task: " + TaskName + " ", Logger.Severity.Information);
                }
                else
                {
                    var errorMessage = p.StandardError.ReadToEnd();
                    Logger.Write($"Unable to {(Operation == TaskOperation.Delete ? "delete" : "disable")} task ({p.ExitCode}): {errorMessage}", Logger.Severity.Errors);
                }
            }
            catch (Exception ex)
            {
                Logger.Write("Error while " + (Operation == TaskOperation.Delete ? "Deleting" : "Disabling") + " task: " + ex.Message, Logger.Severity.Errors);
            }
        }
    }
}
