/*
 * Reads a provider name from the service's HKLM registry key, tests the SCCM connection with it
 * through the worker, and stores the outcome there as 1 or 0, clearing the old result first and
 * the provider name after.
 */
using Microsoft.Win32;
using NorviNor;

namespace EvtaLor
{
    static class ConfigMgrConnectionTester
    {
        internal static void TestConnectionAsSystem(Worker worker)
        {
            using (RegistryKey hklm = Registry.LocalMachine)
            {
                using (RegistryKey KeyHive = hklm.OpenSubKey("SOFTWARE\\RallaTix Publishing Service", true))
                {
                    DeleteRegistryValue(KeyHive, "SccmConnectAsSystem");
                    bool connectionResult = worker.TestSccmConnection(KeyHive.GetValue("SmsProviderName").ToString());
                    SetRegistryValue(KeyHive, connectionResult);
                    DeleteRegistryValue(KeyHive, "SmsProviderName");
                    KeyHive.Close();
                }
            }
        }

        private static void DeleteRegistryValue(RegistryKey key, string valueName)
        {
            // The false argument and the empty catch mean a missing value or any deletion error is
            // ignored.
            try { key.DeleteValue(valueName, false); } catch { };
        }

        private static void SetRegistryValue(RegistryKey key, bool result)
        {
            key.SetValue("SccmConnectAsSystem", result ? "1" : "0", RegistryValueKind.DWord);
        }
    }
}
