using evlaDex.Shared.Enums;
using NorviNor;
using Xunit;

namespace NorviNor.Tests
{
    public class CustomActionArgumentsTests
    {
        [Fact]
        public void NotifyPolicyWithCountedDeferralSurvivesTheCommandLine()
        {
            var written = new CustomActionArguments(string.Empty)
            {
                MainFile = "setup.exe",
                BlockingProcessPolicy = ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify,
                NotificationPolicy = ScriptRunnerEnums.NotificationPolicy.AllowDefer,
                DeferPolicy = ScriptRunnerEnums.DeferPolicy.Count,
                DeferCount = 3,
                PreventConflictingProcessRestart = true,
            };

            var read = new CustomActionArguments(written.GetCommandLine());

            Assert.Equal(ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify, read.BlockingProcessPolicy);
            Assert.Equal(ScriptRunnerEnums.DeferPolicy.Count, read.DeferPolicy);
            Assert.Equal(3, read.DeferCount);
            Assert.True(read.PreventConflictingProcessRestart);
            Assert.Equal("setup.exe", read.MainFile);
        }
    }
}
