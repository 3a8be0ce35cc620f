/*
 * Parses a pipe-separated command into a registry operation on HKEY_LOCAL_MACHINE and performs it
 * when Run is called. The string constructor fills the operation, key path, value name and view
 * flag, plus the value type and data for updates. Run then dispatches to the delete or update
 * method. Each of these opens the 32- or 64-bit view, acts, logs the outcome and turns any
 * exception into an error log entry.
 */
using System;
using Microsoft.Win32;
using BeldaVia;

namespace BeldaVia
{
    public class RegistryAction : SelfUpdaterAction
    {
        public string RegistryKey { get; set; } = string.Empty;

        public string RegistryValue { get; set; } = string.Empty;

        public string RegistryData { get; set; } = string.Empty;

        public RegistryAction()
        {
        }

        public RegistryAction(string argument)
        {
            // The operation word is matched by prefix and case-insensitively, so "UPDATE|..."
            // selects Update. Parsing then continues after the first "|".
            if (argument.ToLower().StartsWith("update"))
                Operation = RegistryOperation.Update;
            else if (argument.ToLower().StartsWith("delete"))
                Operation = RegistryOperation.Delete;
            else
                throw new ArgumentOutOfRangeException("argument", "Operation must be «Update» or «Delete»");

            // Fields are cut off one at a time: each step takes the text before the next "|" and
            // then drops it along with the separator. For "update|SOFTWARE\A|Ver|false|dword|5"
            // this gives key SOFTWARE\A, value Ver, flag false, type dword and data 5. A missing
            // separator makes IndexOf return -1, and Substring then throws.
            argument = argument.Substring(argument.IndexOf("|") + 1);

            // strip off RegistryKey
            RegistryKey = argument.Substring(0, argument.IndexOf("|"));
            argument = argument.Substring(argument.IndexOf("|") + 1);

            // strip off RegistryValue
            RegistryValue = argument.Substring(0, argument.IndexOf("|"));
            argument = argument.Substring(argument.IndexOf("|") + 1);

            if (Operation == RegistryOperation.Delete)
            {
                // Delete commands end after the flag, so the whole remainder must parse as true or
                // false, or bool.Parse throws.
                IsWow6432Node = bool.Parse(argument);
            } else
            {
                IsWow6432Node = bool.Parse(argument.Substring(0, argument.IndexOf("|")));
                argument = argument.Substring(argument.IndexOf("|") + 1);

                // Any type text other than dword, compared case-insensitively, falls back to
                // REGSZ.
                if (argument.Substring(0, argument.IndexOf("|")).ToLower() == "dword")
                    RegistryValueType = RegistryValueTypes.DWORD;
                else
                    RegistryValueType = RegistryValueTypes.REGSZ;

                argument = argument.Substring(argument.IndexOf("|") + 1);
                // The data is everything after the type separator, so it may itself contain "|".
                RegistryData = argument;
            }
        }

        public RegistryOperation Operation { get; set; }

        public bool IsWow6432Node { get; set; }

        public RegistryValueTypes RegistryValueType { get; set; }

        public override void Run()
        {
            switch (Operation)
            {
                case RegistryOperation.Update:
                    UpdateRegistryValue();
                    break;
                case RegistryOperation.Delete:
                    DeleteRegistryValue();
                    break;
            }
        }

        public void DeleteRegistryValue()
        {
            RegistryKey registryKey = null;
            try
            {
                Logger.Write(string.Format("Deleting registry value in HKLM: {0}, {1}, {2} ", RegistryKey, RegistryValue, IsWow6432Node));

                // True selects the 32-bit registry view and false the 64-bit one. OpenSubKey with
                // write access returns null when the key is absent.
                registryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, IsWow6432Node ? RegistryView.Registry32 : RegistryView.Registry64).OpenSubKey(RegistryKey, true);

                if (registryKey != null)
                {
                    // Checking first means a missing value is logged as a warning rather than
                    // reaching DeleteValue.
                    if (registryKey.GetValue(RegistryValue) != null)
                    {
                        registryKey.DeleteValue(RegistryValue);
                        Logger.Write("Registry value " + RegistryValue + " successfully deleted");
                    }
                    else
                        Logger.Write("Registry value " + RegistryValue + " doesn't exist", Logger.Severity.Warning);
                }
                else
                    Logger.Write("The registry key doesn't exist", Logger.Severity.Warning);
            }
            catch (Exception ex)
            {
                // The exception is logged and not rethrown, so Run returns normally.
                Logger.Write("Error while deleting registry value: " + ex.Message, Logger.Severity.Errors);
            }
            finally
            {
                if (registryKey != null)
                    registryKey.Dispose();
            }
        }

        public void UpdateRegistryValue()
        {
            RegistryKey registryKey = null;
            try
            {
                Logger.Write(string.Format("Updating registry value in HKLM: {0}, {1}, {2}, {3}, {4}", RegistryKey, RegistryValue, IsWow6432Node, RegistryValueType, RegistryData));

                var reg = Microsoft.Win32.RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, IsWow6432Node ? RegistryView.Registry32 : RegistryView.Registry64);

                // For DWORD the data must parse as an int; a parse failure is caught and logged
                // below.
                object value = RegistryValueType == RegistryValueTypes.REGSZ ? RegistryData : (object)int.Parse(RegistryData);

                // CreateSubKey opens the key if it exists or creates it, so updates also work on
                // new paths.
                registryKey = reg.CreateSubKey(RegistryKey);
                registryKey.SetValue(RegistryValue, value, (RegistryValueKind)RegistryValueType);
                Logger.Write("Registry value " + RegistryValue + " successfully updated");
            }
            catch (Exception ex)
            {
                Logger.Write("Error while updating registry value: " + ex.Message, Logger.Severity.Errors);
            }
            finally
            {
                if (registryKey != null)
                    registryKey.Dispose();
            }
        }

        public enum RegistryOperation
        {
            Update = 0,
            Delete = 1,
        }

        public enum RegistryValueTypes
        {
            DWORD = 0,
            REGSZ = 1
        }
    }
}
