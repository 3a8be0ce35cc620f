/*
 * Looks up a running process by name and asks WMI for its owner, returning the domain and user
 * joined by a backslash. A missing process or a failed owner lookup raises ArgumentException.
 */
using TallaLin.Interfaces;
using System;
using System.Diagnostics;
using System.Management;

namespace TallaLin.Implementations
{
    public class ProcessProvider : IProcessProvider
    {
        public string GetProcessOwnerFQDN(string processName)
        {
            var processes = Process.GetProcessesByName(processName);
            // An empty match list throws here, so processes[0] below always exists.
            if (processes != null && processes.Length == 0)
            {
                throw new ArgumentException("Unable to find a process named: " + processName);
            }

            // Processes sometimes spawn multiple instances; only the first one is used.
            var processId = processes[0].Id;
            return GetProcessOwnerName(processId);
        }

        private static string GetProcessOwnerName(int processId)
        {
            string query = "SELECT * FROM Win32_Process WHERE ProcessId = " + processId;
            ManagementObjectSearcher searcher = new ManagementObjectSearcher(query);
            ManagementObjectCollection objCollection = searcher.Get();
            if (objCollection.Count == 0)
            {
                throw new ArgumentException("Unable to find a process with Id: " + processId);
            }

            foreach (ManagementObject obj in objCollection)
            {
                string[] ownerInfo = new string[2] { string.Empty, string.Empty };
                // GetOwner fills the array with user then domain and returns 0 on success; any
                // other code moves on to the next match.
                if (obj.InvokeMethod("GetOwner", ownerInfo).ToString() == "0")
                {
                    return ownerInfo[1] + "\\" + ownerInfo[0];
                }
            }

            // Reached only when no returned object yields an owner.
            throw new ArgumentException("Unable to get the owner of the process with id: " + processId);
        }
    }
}
