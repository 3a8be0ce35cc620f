using Microsoft.Win32;
using NorviNor;

namespace EvtaLor
{
    static class SqlConnectionTester
    {
        /// <summary>
        /// Runs the SQL test in the service process, so it uses the system account's credentials
        /// rather than the caller's. The settings program polls the result in SqlConnectAsSystem (1 or 0).
        /// </summary>
        internal static void TestSQLConnectionAsSystem(Worker worker)
        {
            using (RegistryKey keyHive = Registry.LocalMachine.OpenSubKey("SOFTWARE\\RallaTix Publishing Service", true))
            {
                keyHive.SetValue("SqlConnectAsSystem", worker.TestSqlConnection() ? 1 : 0, RegistryValueKind.DWord);
            }
        }
    }
}
