using System.Text.RegularExpressions;
using Xunit;

namespace AlroRex.Tests
{
    /// <summary>The machine identifier the cloud clients send: a SHA-256 of the hardware ids that WMI gives.</summary>
    public class MachineIdentifierTests
    {
        [Fact]
        public void GetMachineIdentifier_ReturnsTheHexHashOfThisMachine()
        {
            string id = AlroRex.Telemetry.Telemetry.GetMachineIdentifier();

            Assert.Matches(new Regex("^[0-9a-f]{64}$"), id);
        }
    }
}
