using SelvoTo;
using Xunit;
using static SelvoTo.ScriptRunnerEnums;

namespace SelvoTo.Tests
{
    public class EnumExtensionsTests
    {
        [Fact]
        public void GetDescription_GivesDescriptionElseTheValueText()
        {
            Assert.Equal(".msi", FileType.MSI.GetDescription());
            Assert.Equal("Kill", BlockingProcessMgmtPolicy.Kill.GetDescription());
            Assert.Equal("42", ((FileType)42).GetDescription());
        }
    }
}
