/*
 * Finds, closes and kills processes by executable name. CloseProcesses is the gentle path:
 * SendCloseMainWindowMessages starts one notification helper per session reported by
 * ProcessFactory.GetBlockingSessions, passing it a closemainwindow command with the session and
 * the names. MonitorCloseMainWindowMessages then waits about twenty seconds for those helpers to
 * finish, and KillRemainingProcesses ends any helpers still running. KillProcesses is the forceful
 * path across all sessions: it matches names from ResolveProcessName and caches one username per
 * session for its log lines.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Threading;

namespace BeldaVia
{
    public static class ProcessHelper
    {
        internal static void CloseProcesses(List<string> processList, bool isSystem)
        {
            Logger.Write("Looking if processes need to be closed…", Logger.Severity.Information);
            // This list holds the helper processes that were started, not the target programs, so
            // the next two steps wait on and kill helpers only.
            List<Process> userProcesses = SendCloseMainWindowMessages(processList, isSystem);
            Logger.Write($"{userProcesses.Count} user process launched", Logger.Severity.Information);
            MonitorCloseMainWindowMessages(userProcesses);
            KillRemainingProcesses(userProcesses);
        }

        /// <summary>
        /// Any exception is swallowed so that each remaining helper is still tried.
        /// </summary>
        private static void KillRemainingProcesses(List<Process> processList)
        {
            foreach(Process p in processList)
            {
                try
                {
                    if(!p.HasExited)
                    {
                        p.Kill();
                    }
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// Polls every 500 ms and removes exited processes from the caller's list, so afterwards
        /// the list holds only processes still running. The loop continues while elapsed is at most
        /// 20010 ms: after the 40th pass elapsed is 20000 and it polls again, and after the 41st it
        /// is 20500 and it stops, about 20.5 s at most. An empty list still sleeps once before
        /// returning.
        /// </summary>
        private static void MonitorCloseMainWindowMessages(List<Process> processList)
        {
            double timeElapsedInMilliseconds = 0;
            int processesStillRunning;
            do
            {
                processesStillRunning = 0;

                List<Process> processesExited = new List<Process>();

                foreach (Process p in processList)
                {
                    if (!p.HasExited)
                    {
                        processesStillRunning++;
                    }
                    else
                    {
                        processesExited.Add(p);
                    }
                }

                // Removal happens in a second loop because a List cannot be changed while foreach
                // is enumerating it.
                foreach (Process p in processesExited)
                {
                    processList.Remove(p);
                }

                Thread.Sleep(500);
                timeElapsedInMilliseconds += 500;
            } while (processesStillRunning != 0 && timeElapsedInMilliseconds <= 20010);
        }
        private static List<Process> SendCloseMainWindowMessages(List<string> processList, bool isSystem)
        {
            List<Process> processesList = new List<Process>();
            Dictionary<int, int> userSessionList = ProcessFactory.GetBlockingSessions(processList);
            // Each name is quoted and preceded by a space. For example, ["a.exe", "b.exe"] gives
            // arguments such as closemainwindow 2 "a.exe" "b.exe" for session 2.
            var processesToClose = string.Join(string.Empty, processList.Select(x => $" \"{x}\""));
            foreach (KeyValuePair<int, int> sessionProcessPair in userSessionList) //Loop the user sessions
            {
                try
                {
                    Process uiProcesses = null;
                    string arguments = $"closemainwindow {sessionProcessPair.Key}{processesToClose}";
                    // As system, the helper is launched through ProcessFactory with the dictionary
                    // value cast to uint. Otherwise it is started directly in the current session,
                    // still once per dictionary entry. A failure in one session is logged and the
                    // other sessions continue.
                    if (isSystem)
                    {
                        uiProcesses = ProcessFactory.StartUIProcessAsUser((uint)sessionProcessPair.Value, "RallaTix-UINotification.exe", arguments);
                    }
                    else
                    {
                        uiProcesses = Process.Start(new ProcessStartInfo("RallaTix-UINotification.exe") { Arguments = arguments });
                    }
                    if (uiProcesses == null)
                    {
                        Logger.Write("Cannot create a user process for CloseMainWindow.", Logger.Severity.Errors);
                    }
                    else
                    {
                        processesList.Add(uiProcesses);
                    }
                }
                catch (Exception e)
                {
                    Logger.Write($"An error occurred while creating a user process for CloseMainWindow in session {sessionProcessPair.Key}. {e.Message}", Logger.Severity.Errors);
                }
            }
            return processesList;
        }

        /// <summary>
        /// Identify the sessions with the explorer.exe process ID
        /// </summary>
        /// <returns></returns>
        public static Dictionary<int, int> GetAllUserSessionId()
        {
            // Maps each session ID to the ID of the first explorer process seen in that session.
            // Only sessions that also have a winlogon process are kept, and later explorer
            // processes in the same session are ignored.
            Dictionary<int, int> userSessionList = new Dictionary<int, int>();
            Process[] winLogonProcesses = Process.GetProcessesByName("winlogon");
            Process[] explorerProcesses = Process.GetProcessesByName("explorer");
            try
            {
                foreach (Process explorerProcess in explorerProcesses) //Loop all explorer.exe
                {
                    if (winLogonProcesses.Any(wp => wp.SessionId == explorerProcess.SessionId)) //Check if this explorer.exe session ID also has winlogon in it
                    {
                        if (!userSessionList.ContainsKey(explorerProcess.SessionId) && explorerProcess.Id != 0) //Check if this session is already in the list, and if this is for a valid user
                        {
                            userSessionList.Add(explorerProcess.SessionId, explorerProcess.Id);
                            Logger.Write($"Found session {explorerProcess.SessionId} with explorer process ID {explorerProcess.Id}.", Logger.Severity.Information);
                        }
                    }
                }
                return userSessionList;
            }
            catch (Exception e)
            {
                Logger.WriteException("while getting all user session IDs.", e, Logger.Severity.Errors);
                return new Dictionary<int, int>();
            }
        }

        /// <summary>
        /// Stops at the first process whose resolved name is in the list, compared ignoring case.
        /// Processes that throw while being read are skipped.
        /// </summary>
        public static bool IsProcessPresent(List<string> processList)
        {
            foreach (Process process in Process.GetProcesses())
            {
                try
                {
                    string moduleName = ResolveProcessName(process);
                    if(processList.Contains(moduleName, StringComparer.OrdinalIgnoreCase))
                    {
                        Logger.Write($"Process found: {moduleName}({process.Id}) in session {process.SessionId}", Logger.Severity.Information);
                        return true;
                    }
                }
                catch
                {
                }
            }
            return false;
        }

        /// <summary>
        /// Kill running processes (can kill process even from other users)
        /// </summary>
        /// <param name="processList">List of process to kill separated by commas</param>
        public static int KillProcesses(List<string> processList)
        {
            Logger.Write("Looking if processes need to be killed (including in non-user sessions).", Logger.Severity.Information);
            // The snapshot is taken once, so processes started later are not examined.
            Process[] processes = Process.GetProcesses();

            int processesKilled = 0;
            Dictionary<int, string> usernameSessionDictionary = new Dictionary<int, string>();

            foreach (Process p in processes)
            {
                try
                {
                    string moduleName = ResolveProcessName(p);

                    if (string.IsNullOrEmpty(moduleName))
                    {
                        continue;
                    }

                    // One kill attempt is made for each list entry equal to the name, ignoring
                    // case. The return value counts the attempts that did not throw.
                    IEnumerable<string> processesToKill = processList.FindAll(process => string.Compare(moduleName, process, StringComparison.OrdinalIgnoreCase) == 0);
                    foreach (string processToKill in processesToKill)
                    {
                        // Fills the cache for this session first, so the lookup on the next line
                        // finds a key holding either a resolved name or the placeholder.
                        ResolveUsername(p, moduleName, usernameSessionDictionary);
                        if(KillProcess(p, moduleName, usernameSessionDictionary[p.SessionId]))
                        {
                            processesKilled++;
                        }
                    }
                }
                catch (Exception)
                {
                    // Any exception from this block ends up here and is logged with this message,
                    // and the loop moves on to the next process.
                    Logger.Write($"Unable to get the module name for process {p.Id} in session {p.SessionId}.", Logger.Severity.Warning);
                }
            }
            return processesKilled;
        }

        /// <summary>
        /// Returns false instead of throwing so that KillProcesses can keep counting. The username
        /// appears only in log lines.
        /// </summary>
        private static bool KillProcess(Process process, string moduleName, string username)
        {
            try
            {
                Logger.Write($"Killing process {moduleName}({process.Id}) in session {process.SessionId} [{username}]", Logger.Severity.Information);
                process.Kill();
                return true;
            }
            catch (Exception e)
            {  
                Logger.WriteException($"while killing process {moduleName}({process.Id}) in session {process.SessionId} [{username}].", e, Logger.Severity.Errors);
            }
            return false;
        }

        /// <summary>
        /// Stops a process that outlived its time-out and waits for it to end, so its ExitCode
        /// can be read. A process that ended on its own just before Kill is left as it is.
        /// </summary>
        internal static void StopAfterTimeout(Process process)
        {
            // Kill throws InvalidOperationException when the process has already exited. That case
            // is ignored so the wait below still runs, and without a time-out the wait blocks
            // until the process ends.
            try
            {
                process.Kill();
            }
            catch (InvalidOperationException)
            {
            }
            process.WaitForExit();
        }

        /// <summary>
        /// Always returns lower-case invariant text, so "Setup.EXE" becomes "setup.exe".
        /// </summary>
        internal static string ResolveProcessName(Process process)
        {
            string moduleName;

            try
            {
                //This can fail if the process is owned by another user and is elevated.
                // Initially thought this would count only for administrators.
                // This has been seen though with a standard user.
                moduleName = process.MainModule.ModuleName;
            }
            catch(Exception e)
            {
                // ProcessName has no extension, so ".exe" is appended. A program whose file has
                // another extension will not match this way.
                Logger.WriteException($"while getting the main module name for process {process.ProcessName} in session {process.SessionId}.", e, Logger.Severity.Debug);
                //Will work on most processes, but is also not 100% accurate
                moduleName = process.ProcessName + ".exe";
            }
            return moduleName.ToLower(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Looks up each session's username once per KillProcesses call. On failure, the
        /// placeholder "Unresolved username" is stored so that session is not queried again.
        /// </summary>
        private static void ResolveUsername(Process process, string moduleName, Dictionary<int, string> usernameSessionDictionary)
        {
            try
            {
                if (!usernameSessionDictionary.ContainsKey(process.SessionId))
                {
                    usernameSessionDictionary.Add(process.SessionId, ProcessFactory.GetUsernameBySessionId(process.SessionId));
                }
            }
            catch (Exception e)
            {
                Logger.Write($"Unable to get the username associated with the session {process.SessionId} for process {moduleName}. {e.Message}", Logger.Severity.Warning);
                usernameSessionDictionary.Add(process.SessionId, "Unresolved username");
            }
        }
    }
}
