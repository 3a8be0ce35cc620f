using NorviNor;

namespace EvtaLor
{
    static class SqlConnectionTester
    {
        /// <summary>
        /// Runs the SQL test in the service process, so it uses the system account's credentials
        /// rather than the caller's.
        /// </summary>
        internal static void TestSQLConnectionAsSystem(Worker worker)
        {
            worker.TestSqlConnection();
        }
    }
}
