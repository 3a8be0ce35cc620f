using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using TorvaDex;
using TorvaDex.Exceptions;
using Xunit;

namespace TorvaDex.Tests
{
    public class SqlHelperTests
    {
        // No SQL Server runs here: a closed local port makes the connection fail at once.
        private const string ClosedServer = "tcp:127.0.0.1,1";

        [Fact]
        public void Connect_ReturnsFalseAndLogsWhenServerRefuses()
        {
            var errors = new List<string>();
            SqlLog.Error = errors.Add;
            try
            {
                var helper = new SqlHelper(ClosedServer, "SUSDB");
                var watch = Stopwatch.StartNew();

                Assert.False(helper.Connect("sa", "secret"));
                Assert.True(watch.Elapsed.TotalSeconds < 30);
                Assert.NotEqual(ConnectionState.Open, helper.ConnectionState);
                Assert.Equal(new[] { "Failed to connect to the database:" }, errors);
            }
            finally
            {
                SqlLog.Error = null;
            }
        }

        [Fact]
        public void GetThirdPartyCategoryCount_RequiresConnection()
        {
            var helper = new SqlHelper(ClosedServer, "SUSDB");

            var ex = Assert.Throws<SqlHelperException>(() => helper.GetThirdPartyCategoryCount());
            Assert.Equal("You must connect to the SQL server before sending any requests.", ex.Message);
        }
    }
}
