using System;
using System.Globalization;
using System.IO;
using System.Linq;
using evlaDex.Shared.Enums;
using Xunit;

namespace BeldaVia.Tests
{
    public class RulesTests
    {
        private static readonly string Folder = Path.GetDirectoryName(typeof(Arguments).Assembly.Location);

        [Fact]
        public void ArgumentsMakeTheTransformPathAbsoluteAndKeepQuotedValues()
        {
            var arg = new Arguments(["-AdditionalArg=TRANSFORMS=ÿsub\\a.mstÿ REBOOT=0", "-KillProcessList=A.exe||b.EXE"]);

            Assert.Equal("TRANSFORMS=\"" + Path.Combine(Folder, "sub\\a.mst") + "\" REBOOT=0", arg.AdditionalArg);
            Assert.Equal(["a.exe", "b.exe"], arg.KillProcessList);
        }

        [Fact]
        public void UninstallKeyMatchesNamePatternButNotTheExclusionOrAnotherVersion()
        {
            var key = new UninstallKey("Widget Tool (x64)", "1.2.3");

            Assert.True(UninstallKeyHelper.IsMatch("Widget%", string.Empty, string.Empty, "1.2.%", key));
            Assert.False(UninstallKeyHelper.IsMatch("Widget%", "%(x64)", string.Empty, "%", key));
            Assert.False(UninstallKeyHelper.IsMatch("Widget%", string.Empty, string.Empty, "2.%", key));
        }

        [Fact]
        public void QuotedUninstallPathIsSplitFromItsArguments()
        {
            string path = "\"C:\\Program Files\\Widget\\uninst.exe\" /S", args = "/q";
            AppModifierBase.ParseUninstallString(ref path, ref args);
            Assert.Equal("C:\\Program Files\\Widget\\uninst.exe", path);
            Assert.Equal("/q /S", args);

            path = "\"C:\\Widget\\uninst.exe\"";
            args = string.Empty;
            AppModifierBase.ParseUninstallString(ref path, ref args);
            Assert.Equal("C:\\Widget\\uninst.exe", path);
            Assert.Equal(string.Empty, args);
        }

        private sealed class Runner : IPowerShellScriptRunner
        {
            public string[] RunCommand(string command) => ["Acme_Widget"];
            public int RunScript(string scriptPath, string scriptArguments) => 0;
        }

        // The PSADT prompt's texts sit in single-quoted PowerShell strings: a filled-in value's apostrophe is doubled too.
        [Fact]
        public void PsadtPromptDoublesTheApostrophesOfFilledInValues()
        {
            var file = Path.Combine(Folder, ScriptRunnerEnums.LOCALIZATION_FILENAME);
            var culture = CultureInfo.CurrentUICulture;
            File.WriteAllText(file, "<Languages default=\"en-US\" OrganizationName=\"O'Brien Ltd\"><Language name=\"en-US\">" +
                "<Install><Header>%ProductName%</Header><MainText>%OrganizationName% asks you to close it.</MainText></Install></Language></Languages>");
            try
            {
                CultureInfo.CurrentUICulture = new CultureInfo("en-US");
                var command = new PsadtNotificationDisplayer(new Runner()).GetShowCommand(
                    new Arguments([]) { ApplicationName = "Bob's Tool" }, false, false, ScriptRunnerEnums.EngineMode.AppInstallation);

                Assert.Contains("DialogMessage.Install = 'O''Brien Ltd asks you to close it.'", command);
                Assert.Contains("Subtitle.Install = 'Bob''s Tool'", command);
            }
            finally
            {
                CultureInfo.CurrentUICulture = culture;
                File.Delete(file);
            }
        }

        // Bits in the order the expander reads them, each byte least significant bit first.
        private static string Minify(params object[] fields)
        {
            var bits = fields.SelectMany(f => f switch
            {
                bool b => new[] { b },
                byte v => Enumerable.Range(0, 8).Select(i => (v >> i & 1) == 1).ToArray(),
                int v => new[] { 3, 2, 1, 0 }.SelectMany(i => { var b = BitConverter.GetBytes(v)[i]; return Enumerable.Range(0, 8).Select(j => (b >> j & 1) == 1); }).ToArray(),
                _ => throw new ArgumentException()
            }).ToList();
            while (bits.Count % 8 != 0) bits.Add(false);
            return Convert.ToBase64String(Enumerable.Range(0, bits.Count / 8)
                .Select(i => (byte)Enumerable.Range(0, 8).Sum(j => bits[i * 8 + j] ? 1 << j : 0)).ToArray());
        }

        [Fact]
        public void MinifiedCommandLineExpandsToTheNotifyPolicyWithDeferCount()
        {
            var arg = new Arguments(["-mcl=" + Minify(
                (byte)0, true, false,               // version 0, uninstall
                true,                                // delete shortcuts
                true, true,                          // user notification policy
                true,                                // prevent restart
                false, 120,                          // time-out
                false,                               // interactive
                false, true, false,                  // focus assist: third value
                false, true,                         // default action: defer
                false, false, true, 3,               // deferral count 3
                (byte)0)]);                          // no additional argument

            MinifiedCommandLineExpander.Expand(arg);

            Assert.True(arg.UninstallPackage);
            Assert.Equal(ScriptRunnerEnums.BlockingProcessMgmtPolicy.Notify, arg.BlockingProcessPolicy);
            Assert.True(arg.PreventConflictingProcessRestart);
            Assert.Equal(120, arg.UserNotificationTimeOut);
            Assert.Equal(ScriptRunnerEnums.NotificationPolicy.AllowDefer, arg.NotificationPolicy);
            Assert.Equal(ScriptRunnerEnums.FocusAssistPolicy.ShowIfLastChance, arg.FocusAssistPolicy);
            Assert.Equal(ScriptRunnerEnums.DeferPolicyDefaultAction.Snooze, arg.DeferPolicyDefaultAction);
            Assert.Equal(ScriptRunnerEnums.DeferPolicy.Count, arg.DeferPolicy);
            Assert.Equal(3, arg.DeferCount);
        }
    }
}
